' Shows a one-line quote for a single market: its description, last trade price and volume, and
' net change colored by direction. LoadMarket requests the market from the host's market data.
' When the loader delivers it, the market is subscribed to best-only depth and the labels are
' filled by UpdateMarket. Later market detail, depth and settlement events marshal UpdateMarket
' onto the GUI thread, and settings changes refresh it too. Clicks anywhere on the control are
' re-raised as ChildClick, and Offset shifts the content panel while the control's width follows
' it.
Imports DALLEDEX.APIPlus

Public Class Ticker

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        InitializeScreenText()
    End Sub

    ''' <summary>
    ''' Raised for clicks on the control itself or on any of its three labels, with sender being
    ''' whichever was clicked.
    ''' </summary>
    Public Event ChildClick As ChildClickEventHandler

    Public Delegate Sub ChildClickEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to whichever market or loader is currently
    ''' assigned, and detach when the field is replaced or set to Nothing.
    ''' </summary>
    Private WithEvents moMarket As Market
    Private WithEvents moLoader As MarketLoader

    Public Sub SetBackgroundImage(ByVal poImage As System.Drawing.Image)
        If InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If

        pnlOffset.BackgroundImage = poImage

        ' The same image is given to both the panel and the control.
        BackgroundImage = poImage
    End Sub

    Public Sub LoadMarket(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String)

        moLoader = GlobalCore.Host.MarketData.GetMarket(psExchangeID, psContractID, psMarketID, True, Nothing)

        ' When the loader is already complete, the load handler is called directly here; otherwise
        ' the MarketLoaded event runs it later.
        If moLoader.Complete Then
            moLoader_MarketLoaded(moLoader)
        End If
    End Sub

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    Private Sub moMarket_MarketDetails(ByVal poMarket As Market) Handles moMarket.MarketDetails
        ' Market events that arrive before the window handle exists are ignored, so the control
        ' shows nothing from them until its handle is created.
        If IsHandleCreated Then
            GUIInvoke(Me, New MethodInvoker(AddressOf UpdateMarket), Nothing, False)
        End If
    End Sub

    Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth) Handles moMarket.MarketDepthUpdate
        ' Depth changes redraw only when IsDepthBufferSet accepts the configured depth buffer
        ' against the update's change buffer, which keeps unrelated depth traffic from repainting
        ' the labels.
        If moMarket.IsDepthBufferSet(GlobalCore.Settings.ContractSettings.DepthBuffer, poDepth.ChangeBuffer) Then
            If IsHandleCreated Then
                GUIInvoke(Me, New MethodInvoker(AddressOf UpdateMarket), Nothing, False)
            End If
        End If
    End Sub

    Private Sub moMarket_MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement) Handles moMarket.MarketSettlement
        If IsHandleCreated Then
            GUIInvoke(Me, New MethodInvoker(AddressOf UpdateMarket), Nothing, False)
        End If
    End Sub

    Private Sub UpdateMarket()
        If moMarket IsNot Nothing Then
            Try

                ' Any failure while reading the trade or formatting it is traced, and the labels
                ' keep whatever they last showed.
                Dim loTrade As MarketTrade = moMarket.GetTrade

                lblDescription.Text = moMarket.Display.Description(True)
                lblLast.Text = loTrade.DisplayLastTradePriceString & " / " & loTrade.DisplayLastTradeVolume

                Dim net As String = loTrade.DisplayNetChange
                lblNet.Text = net
                lblNet.ForeColor = loTrade.NetChangeColor

                ' The new label texts can change widths, so the panel and control are resized
                ' after each update.
                CheckWidth()

                ' Theme colors are applied only when GlobalCore is set; the label texts are
                ' updated either way.
                If GlobalCore IsNot Nothing Then
                    lblDescription.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                    lblLast.ForeColor = Theme.Instance.Styles.TradeDisplay.AlternateBackColor
                End If
            Catch ex As Exception
                Trace.WriteLine("Ticker::UpdateMarket Error: " & ex.ToString, "Error")
            End Try
        Else
            lblDescription.Text = "<Not found>"
        End If
    End Sub

    Private Sub lblDescription_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDescription.Click
        RaiseEvent ChildClick(sender, e)
    End Sub

    Private Sub lblLast_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLast.Click
        RaiseEvent ChildClick(sender, e)
    End Sub

    Private Sub lblNet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNet.Click
        RaiseEvent ChildClick(sender, e)
    End Sub

    Private Sub Ticker_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        RaiseEvent ChildClick(sender, e)
    End Sub

    Public Property Offset() As Integer
        Get
            Return pnlOffset.Left
        End Get
        Set(ByVal value As Integer)
            If InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If

            pnlOffset.Left = value

            CheckWidth()
        End Set
    End Property

    ''' <summary>
    ''' The panel ends at lblNet's right edge and the control ends at the panel's right edge. For
    ''' example, with lblNet at Left 120 and Width 40 the panel is 160 wide, and an Offset of 10
    ''' makes the control 170 wide. Each size is assigned only when it differs.
    ''' </summary>
    Private Sub CheckWidth()
        If pnlOffset.Width <> lblNet.Left + lblNet.Width Then
            pnlOffset.Width = lblNet.Left + lblNet.Width
        End If

        If Me.Width <> pnlOffset.Left + pnlOffset.Width Then
            Me.Width = pnlOffset.Left + pnlOffset.Width
        End If

        pnlOffset.Height = Me.Height
    End Sub

    Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
        ' Raises the subscription being checked to at least SmartTrade buffering and best-only
        ' levels, so this ticker's needs are kept whenever subscriptions are re-evaluated.
        penDepthBuffer = moMarket.DepthSubscribeAtLeast(DepthBuffer.SmartTrade, penDepthBuffer)
        penDepthLevels = moMarket.DepthSubscribeAtLeast(DepthLevels.BestOnly, penDepthLevels)
    End Sub

    Protected Sub InitializeScreenText()
        ' Resource text fills the labels until a market loads.
        lblNet.Text = ResourceManager.GetResourceString(Me.GetType, "Net")
        lblLast.Text = ResourceManager.GetResourceString(Me.GetType, "Last")
        lblDescription.Text = ResourceManager.GetResourceString(Me.GetType, "Description")
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
        Try
            If moMarket IsNot Nothing Then
                UpdateMarket()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The market is subscribed before updating so that UpdateMarket reads from a subscribed
    ''' market. Setting the loader to Nothing also detaches its WithEvents handlers. Without a
    ''' handle, the labels are filled directly on the calling thread.
    ''' </summary>
    Private Sub moLoader_MarketLoaded(ByVal poMarketLoader As MarketLoader) Handles moLoader.MarketLoaded
        moMarket = moLoader.Market

        ' Must add subs before calling update routine
        moMarket.DepthSubscribe(DepthBuffer.SmartTrade, DepthLevels.BestOnly)
        moLoader = Nothing

        If IsHandleCreated Then
            GUIInvoke(Me, New MethodInvoker(AddressOf UpdateMarket), Nothing, False)
        Else
            UpdateMarket()
        End If
    End Sub

    Private Sub moLoader_MarketLoadFailed(ByVal poMarketLoader As MarketLoader) Handles moLoader.MarketLoadFailed
        ' On failure the loader is released and the labels keep their resource placeholder text.
        moLoader = Nothing
    End Sub
End Class
