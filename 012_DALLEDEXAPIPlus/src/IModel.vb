Imports T4.Model, DALLEDEX.Util
Imports System.Web.UI
Imports T4.Series
