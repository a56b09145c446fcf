Imports DALLEDEX.OptionsMath.Util
Imports System.Web.UI
