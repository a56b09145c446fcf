' Code-behind for a contract ticket control that builds its screen and handles cleanup. The
' constructor runs the designer setup first, then screen text, grids and handlers, and then gives
' the buy and sell track and pull buttons their images inside one suspended layout pass. Dispose
' first deregisters the contract position events, then disposes and clears that position along
' with the designer components. The fields hold six trade volumes and several display flags.
Imports DALLEDEX.APIPlus
Imports System.ComponentModel
Imports T4.AlgoMath
Imports DALLEDEX.T4Grid
Imports T4.T4Message
Imports System.Math


Partial Class ContractTicket
    Inherits ctlCoreBase
    Implements ISettings

#Region "Declarations"
#End Region

#Region "Constructor & Initialization"
    ''' <summary>
    ''' InitializeComponent has to run first because every later step uses controls it creates.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SuspendLayout()

        InitializeScreenText()

        InitializeGrids()

        AddHandlers()
        ' The captions are cleared for both the unchecked and checked states, and each state gets
        ' its own image below.
        bcbBuyTrack.Text = ""
        bcbBuyTrack.TextChecked = ""
        bcbSellTrack.Text = ""
        bcbSellTrack.TextChecked = ""
        bbBuyPull.ImageResource = PngResource.pull
        bbSellPull.ImageResource = PngResource.pull
        bbBuyPull2.ImageResource = PngResource.pull
        bbSellPull2.ImageResource = PngResource.pull
        ' Buy tracking uses the down-track images and sell tracking uses the up-track images.
        bcbBuyTrack.ImageResource = PngResource.down_track_o
        bcbBuyTrack.ImageCheckedResource = PngResource.down_track_o1
        bcbSellTrack.ImageResource = PngResource.up_track_o
        bcbSellTrack.ImageCheckedResource = PngResource.up_track_o1

        npSellPrice.EnableDropDown = False
        npBuyPrice.EnableDropDown = False
        Me.ResumeLayout(False)
    End Sub
#End Region

#Region "Protected Methods"
    '-------------------------------------------------------------------------------
    'Dispose
    '-------------------------------------------------------------------------------
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then

            ' Event handlers are removed before the position is disposed, and the field is then
            ' set to Nothing.
            DeregisterContractPositionEvents()
            If Not moContractPosition Is Nothing Then
                moContractPosition.Dispose()
            End If
            moContractPosition = Nothing

            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)

    End Sub 'Dispose
#End Region

#Region "Members"

    Dim mbContractPositionRegistered As Boolean = False
    Dim mbResetPriceTracking As Boolean = True

    ''' <summary>
    ''' Volumes 1 to 3 start at the literal values 1, 2 and 5, and volumes 4 to 6 start from the
    ''' DEF_ constants.
    ''' </summary>
    Private miTradeVolume1 As Integer = 1
    Private miTradeVolume2 As Integer = 2
    Private miTradeVolume3 As Integer = 5
    Private miTradeVolume4 As Integer = DEF_TRADEVOLUME4
    Private miTradeVolume5 As Integer = DEF_TRADEVOLUME5
    Private miTradeVolume6 As Integer = DEF_TRADEVOLUME6
    Private mbShowWorkingOrders As Boolean = True
    Private mbShowOrderSummary As Boolean = False
    Private mblnShowCaptions As Boolean = False
    Private mblnAdvanced As Boolean = True
#End Region

End Class
