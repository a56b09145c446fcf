' Holds the state for one part of a designer-generated partial grid control that inherits
' ctlCoreBase and implements ISettings. That state covers a grid controller whose events the class
' can handle, layout and disposal flags, caption text, and helpers for contract expiry, flow-panel
' sizing and month tabs.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.ComponentModel

Imports DALLEDEX.APIPlus
Imports T4.CollectionsPlus
Imports DALLEDEX.T4Screen2.ControllerSpreaderPlus
Imports DALLEDEX.T4Screen2.OptionSheet.VolatilityUnderlyingPairExtensions
Imports DALLEDEX.T4Screen2.OptionSheetGridControllerExtensions
Imports T4.UserDefinedVolatilityFunctionsPlus


Namespace OptionSheet
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class OptionSheetGrid
        Inherits ctlCoreBase
        Implements APIPlus.ISettings

#Region " Windows Form Designer generated code "

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

#End Region
        Private Const CharactersPerLine As Integer = 35
        Private Const DefaultSeriesDisplay As String = "Configure"

#Region "Events"

#End Region


        ''' <summary>
        ''' Browsable(False) keeps the controller out of the designer's property grid. WithEvents
        ''' lets methods of this class subscribe to its events through Handles clauses.
        ''' </summary>
        <Browsable(False)>
        Friend WithEvents moGridController As OptionSheetGridController

        Private mbIsDisposed As Boolean
        Private strCruxVolatilityFormat As String
        ''' <summary>
        ''' Because this is a public field rather than a property, any caller can read or change it
        ''' directly, with no code run on assignment.
        ''' </summary>
        Public mblnLayoutChangeIsFinished As Boolean
        Private moContractExpiry As DALLEDEX.APIPlus.ContractExpiry
        Private mstrDefaultModelManagementDisplay As String

        Private moFlowPanelSizer As DALLEDEX.APIPlus.FlowPanelSizer

        Private moTabMonthsController As TabMonthsController

        Private msCaption As String

        Private msShortDescription As String


        Private mbFitAndCenterComplete As Boolean
    End Class
End Namespace
