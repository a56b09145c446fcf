' Partial designer-side part of the option strategy solver form, which builds on frmCore and takes
' part in IConfigHost by exposing its configuration-changed event.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.OptionSheet
Imports DALLEDEX.T4Screen2.OptionStrategies
Imports DALLEDEX.T4Screen2.OptionStrategySolver.Config

Namespace OptionStrategySolver
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Public Class frmOptionStrategySolver
        Inherits frmCore
        Implements IConfigHost

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Private moCContext As ConfigContext

        Private Const conCharactersPerLine As Integer = 35 'this is used to estimate button sizes'

        ''' <summary>
        ''' The Implements clause binds this event to IConfigHost.ConfigurationChanged, so handlers
        ''' attached through the interface receive a ConfigChangedEventArgs.
        ''' </summary>
        Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

    End Class
End Namespace
