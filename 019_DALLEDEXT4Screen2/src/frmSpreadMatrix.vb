Imports DALLEDEX.T4Controls.SpreadMatrix
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' The calendar-spread matrix of one contract (T4Controls' SpreadMatrixGridController on a grid), with
''' the selected account's positions. A double click on a market opens its contract window.
''' </summary>
Public Class frmSpreadMatrix

    ''' <summary>
    ''' The same context object is handed to the controller on both save and load, so settings
    ''' written by SaveSettings are read back through the same context for this window's whole life.
    ''' </summary>
    Private ReadOnly moContext As New ConfigContext
    ''' <summary>
    ''' Only the constructor that takes startup parameters creates the controller; with the
    ''' parameterless one it stays Nothing, which is why the closing, account and settings handlers
    ''' test it first.
    ''' </summary>
    Private moController As SpreadMatrixGridController

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.SpreadMatrix, IcoResource.TabDepth)
        InitializeComponent()
        Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Spread Matrix")
        CombineText = True
        ' The controller is built only after InitializeComponent, because grdMatrix must already
        ' exist when it is handed over.
        moController = New SpreadMatrixGridController(grdMatrix)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        SuspendLayout()
        Try
            ' Saved grid settings go to the controller before a contract is displayed.
            LoadSettings(StartupParams.Settings)
            ' A window restored from the workspace finds its contract in its settings.
            Dim loContract As APIPlus.Contract = StartupParams.Contract
            ' A contract passed in the startup parameters wins; otherwise the ExchangeID and
            ' ContractID attributes that SaveSettings wrote are looked up in the market data.
            If loContract Is Nothing AndAlso StartupParams.Settings IsNot Nothing Then
                loContract = GlobalCore.Host.MarketData.GetContract(GetAttribute(StartupParams.Settings, "ExchangeID"), GetAttribute(StartupParams.Settings, "ContractID"))
            End If
            If loContract IsNot Nothing Then
                moController.DisplayContract(loContract)
                Me.CustomText = loContract.Display.Description(True)
            End If
            If GlobalCore IsNot Nothing Then
                ' The current account is shown first; the handler added next keeps it current and
                ' is removed again in OnFormClosed.
                moController.DisplayAccount(GlobalCore.Account)
                AddHandler GlobalCore.AccountChanged, AddressOf GlobalCore_AccountChanged
            End If
        Catch ex As Exception
            ' A failure here is only traced, so layout is still resumed and the form is still
            ' reported as loaded.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        ResumeLayout(False)

        If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ' The handler is removed before the controller is disposed and cleared, so a late account
        ' change cannot reach a disposed controller.
        If GlobalCore IsNot Nothing Then RemoveHandler GlobalCore.AccountChanged, AddressOf GlobalCore_AccountChanged
        If moController IsNot Nothing Then moController.Dispose()
        moController = Nothing
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub GlobalCore_AccountChanged()
        If Me.InvokeRequired Then
            ' AccountChanged can arrive on another thread; the handler re-runs itself on the GUI
            ' thread, and the True argument makes the raising thread wait until the display is
            ' updated.
            GUIInvoke(Me, New MethodInvoker(AddressOf GlobalCore_AccountChanged), Nothing, True)
        ElseIf moController IsNot Nothing Then
            moController.DisplayAccount(GlobalCore.Account)
        End If
    End Sub

    Private Sub grdMatrix_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles grdMatrix.MouseDoubleClick
        Try
            Dim loMarket As APIPlus.Market = moController.GetMarketAtPoint(e.X, e.Y)
            ' A point with no market under it gives Nothing, and no window opens.
            If loMarket IsNot Nothing Then
                GlobalCore.NewContractWindow(Nothing, loMarket.Contract, loMarket.MarketID)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        ' The base settings are written first, then the contract's identity, so that OnLoad can
        ' find the contract again, then the controller's own settings into the same node.
        MyBase.SaveSettings(poNode, pblnMinimum)
        If poNode IsNot Nothing AndAlso moController IsNot Nothing Then
            ' When no contract is displayed, no IDs are written, and a restored window then shows
            ' no contract.
            If moController.Contract IsNot Nothing Then
                SaveAttribute(poNode, "ExchangeID", moController.Contract.ExchangeID)
                SaveAttribute(poNode, "ContractID", moController.Contract.ContractID)
            End If
            moController.SaveSettings(poNode, pblnMinimum, moContext)
        End If
    End Sub

    Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)
        Try
            ' A bad settings node is traced rather than thrown, so OnLoad carries on and still
            ' displays the contract.
            If poNode IsNot Nothing AndAlso moController IsNot Nothing Then moController.LoadSettings(poNode, moContext)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class
