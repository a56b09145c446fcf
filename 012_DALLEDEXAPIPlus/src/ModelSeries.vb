Imports DALLEDEX.OptionsMath.Util

Imports T4.Model.Config
