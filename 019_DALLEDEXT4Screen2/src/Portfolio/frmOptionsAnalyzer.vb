' Declares the private state of the options analyzer form, which inherits frmCore, implements
' IConfigHost and IConfigurable, and carries a Configurable attribute with its settings caption.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.CellControls
Imports DALLEDEX.T4Grid.Controllers.SelectDrag
Imports DALLEDEX.T4Grid.Controllers.MouseHighlight
Imports DALLEDEX.T4Screen2.Portfolio.Config
Imports DALLEDEX.T4Screen2.Portfolio.Controllers
Imports DALLEDEX.T4Screen2.Core
Imports DALLEDEX.APIPlus

Namespace Portfolio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Configurable("Option Analyzer Settings", "User configurable settings.")> _
Partial Public Class frmOptionsAnalyzer
    Inherits frmCore
    Implements IConfigHost, IConfigurable

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

#Region " Member Variables "

    Private moCContext As ConfigContext
    Private moConfig As DALLEDEX.T4Screen2.Portfolio.Config.AnalyzerFormConfig
    Private moViewConfig As ViewConfig

    Private moAnalysis As Analysis
    Private moHitInfo As HitInfo

    Private mdblGridFont As Double
    Private moFontStyle As FontStyle

    ''' <summary>
    ''' Declared WithEvents, so any handlers wired with a Handles clause detach from the old
    ''' controller and attach to the new one whenever this field is reassigned.
    ''' </summary>
    Friend WithEvents moMouseHighlight As MouseHighlightController

    ''' <summary>
    ''' Nullable, so Nothing can mark an unset splitter distance apart from a real distance of zero.
    ''' </summary>
    Private miInitSplitterDist As Integer?

    Private mDefaultButtonValue As Configuration.ButtonValue
    Private mDefaultSaveCopyValue As Configuration.ButtonValue
#End Region

#Region " Event Handling "

    Private mConfigId As Guid

#End Region

End Class
End Namespace
