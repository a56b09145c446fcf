#Region " Imports "

Imports System
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.ComponentModel.ByteConverter

Imports System.Windows.Forms

Imports DALLEDEX.APIPlus
Imports T4.Grid2

Imports AUTO = T4.AutomationClient
Imports DEF = T4.Definitions
Imports MSG = T4.Message

#End Region ' Imports

Partial Public Class OCOOrderTicket
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

End Class
