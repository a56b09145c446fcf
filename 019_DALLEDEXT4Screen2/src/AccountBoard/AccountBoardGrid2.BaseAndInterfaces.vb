Imports System.Threading
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.GridBase
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings
Imports ICSharpCode.TextEditor
Imports ICSharpCode.TextEditor.Gui.CompletionWindow
Imports T4.Connect
Imports T4.AutomationClient
Imports T4.Definitions
Imports System.Collections.Immutable

Namespace AccountBoard
    Partial Class AccountBoardGrid2
        Inherits ctlCoreBase
        Implements DALLEDEX.T4Grid.Configuration.IConfigHost, DALLEDEX.APIPlus.ISettings


#Region "Control Event Handlers"
#End Region


#Region "Background Thread Handlers"
#End Region


#Region "Private Methods"
#End Region


    End Class
End Namespace
