''' <summary>
''' The pad's order-cancels-order bar, shown while the OCO link is on: the contract window's price
''' clicks collect here as the legs of one OCO batch (one line per leg, buy and sell in their
''' colours) instead of going out one by one; Submit sends the batch linked, Clear drops it.
''' The volume of each leg is asked from the pad (CheckVolume).
''' </summary>
Public Class OCOBar
    Inherits ctlCoreBase

    Public Event MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event SuggestedSizeChanged()
    Public Event OrderSubmitted()
    Public Event CheckVolume(ByRef piVolume As Integer)

    Private Const DEF_ROWHEIGHT As Integer = 16
    Private Const DEF_BUTTONHEIGHT As Integer = 22

    Friend WithEvents lstLegs As System.Windows.Forms.ListBox
    Friend WithEvents bbSubmit As System.Windows.Forms.Button
    Friend WithEvents bbClear As System.Windows.Forms.Button

    Private moContractPosition As ContractPosition
    Private moOrderSubmit As APIPlus.OrderSubmit
    Private moBuyOrderText As Color = Color.Empty
    Private moSellOrderText As Color = Color.Empty

    Public Sub New()
        MyBase.New()
        Me.SuspendLayout()
        lstLegs = New System.Windows.Forms.ListBox()
        bbSubmit = New System.Windows.Forms.Button()
        bbClear = New System.Windows.Forms.Button()
        lstLegs.DrawMode = DrawMode.OwnerDrawFixed
        lstLegs.ItemHeight = DEF_ROWHEIGHT
        lstLegs.IntegralHeight = False
        lstLegs.Location = New Point(0, 0)
        lstLegs.Size = New Size(160, DEF_ROWHEIGHT * 2 + 4)
        bbSubmit.Text = ResourceManager.GetResourceString(Me.GetType(), "Submit")
        bbSubmit.FlatStyle = FlatStyle.Flat
        bbSubmit.Enabled = False
        bbClear.Text = ResourceManager.GetResourceString(Me.GetType(), "Clear")
        bbClear.FlatStyle = FlatStyle.Flat
        Me.Controls.Add(lstLegs)
        Me.Controls.Add(bbSubmit)
        Me.Controls.Add(bbClear)
        Me.Name = "OCOBar"
        LayoutBar()
        Me.ResumeLayout(False)
    End Sub

    Public Sub Init(ByVal poContractPosition As ContractPosition)
        moContractPosition = poContractPosition
        Reset()
    End Sub

    ''' <summary>The OCO batch being collected (Nothing while it has no leg).</summary>
    <System.ComponentModel.Browsable(False)>
    Public Property OrderSubmit() As APIPlus.OrderSubmit
        Get
            Return moOrderSubmit
        End Get
        Set(ByVal value As APIPlus.OrderSubmit)
            moOrderSubmit = value
            ShowLegs()
        End Set
    End Property

    ''' <summary>Text colour of buy legs (Empty: the bar's fore colour).</summary>
    Public Property BuyOrderText() As Color
        Get
            Return moBuyOrderText
        End Get
        Set(ByVal value As Color)
            moBuyOrderText = value
            lstLegs.Invalidate()
        End Set
    End Property

    ''' <summary>Text colour of sell legs (Empty: the bar's fore colour).</summary>
    Public Property SellOrderText() As Color
        Get
            Return moSellOrderText
        End Get
        Set(ByVal value As Color)
            moSellOrderText = value
            lstLegs.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Adds a leg to the batch: the position's account and market, the volume the pad gives, a
    ''' limit leg at poLimitPrice or a stop leg at poStopPrice (StopLimit: both). Returns False when
    ''' there is no account, market or volume.
    ''' </summary>
    Public Function AddOrder(ByVal peBuySell As BuySell, ByVal pePriceType As PriceType, ByVal peTimeType As TimeType,
                             ByVal poLimitPrice As Price?, ByVal poStopPrice As Price?) As Boolean
        If moContractPosition Is Nothing OrElse moContractPosition.Account Is Nothing OrElse moContractPosition.Market Is Nothing Then Return False
        Dim liVolume As Integer = 0
        RaiseEvent CheckVolume(liVolume)
        If liVolume <= 0 Then Return False
        If moOrderSubmit Is Nothing Then
            moOrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Screen, OrderSourceMethod.MouseClick)
            moOrderSubmit.OrderLink = OrderLink.OrderCancelsOrder
        End If
        moOrderSubmit.Add(moContractPosition.Account, moContractPosition.Market, peBuySell, pePriceType, peTimeType, liVolume,
                          poLimitPrice, poStopPrice, OpenClose.IsNotApplicable, "", Nothing, Nothing, GlobalCore.IsPrimaryUser)
        ShowLegs()
        Return True
    End Function

    ''' <summary>Drops the collected legs and fits the bar.</summary>
    Public Sub Reset()
        If moOrderSubmit IsNot Nothing Then moOrderSubmit.Dispose()
        moOrderSubmit = Nothing
        ShowLegs()
    End Sub

    ''' <summary>The height that shows two legs and the buttons.</summary>
    Public ReadOnly Property MinHeight() As Integer
        Get
            Return lstLegs.Top + lstLegs.Height + 2 + DEF_BUTTONHEIGHT + Me.Padding.Vertical
        End Get
    End Property

    Private Sub ShowLegs()
        lstLegs.BeginUpdate()
        lstLegs.Items.Clear()
        If moOrderSubmit IsNot Nothing Then
            For liIndex As Integer = 0 To moOrderSubmit.Count - 1
                lstLegs.Items.Add(moOrderSubmit(liIndex))
            Next
        End If
        lstLegs.EndUpdate()
        ' An OCO needs two legs at least.
        bbSubmit.Enabled = moOrderSubmit IsNot Nothing AndAlso moOrderSubmit.Count >= 2
        bbClear.Enabled = moOrderSubmit IsNot Nothing AndAlso moOrderSubmit.Count > 0
        LayoutBar()
    End Sub

    Private Sub LayoutBar()
        Dim liWidth As Integer = Math.Max(lstLegs.Width, 120)
        bbSubmit.SetBounds(0, lstLegs.Bottom + 2, liWidth \ 2, DEF_BUTTONHEIGHT)
        bbClear.SetBounds(liWidth \ 2, lstLegs.Bottom + 2, liWidth - liWidth \ 2, DEF_BUTTONHEIGHT)
        Dim loSize As New Size(liWidth + Me.Padding.Horizontal, MinHeight)
        If Not Me.Size.Equals(loSize) Then
            Me.Size = loSize
            RaiseEvent SuggestedSizeChanged()
        End If
    End Sub

    ''' <summary>One leg a line: side, volume, type and price(s), in the side's colour.</summary>
    Private Sub lstLegs_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles lstLegs.DrawItem
        e.DrawBackground()
        If e.Index < 0 OrElse e.Index >= lstLegs.Items.Count Then Exit Sub
        Dim loLeg As APIPlus.OrderSubmitAction = DirectCast(lstLegs.Items(e.Index), APIPlus.OrderSubmitAction)
        Dim lsText As String = loLeg.BuySell.ToString() & " " & loLeg.Volume.ToString() & " " & loLeg.PriceType.ToString()
        If loLeg.LimitPrice.HasValue Then lsText &= " " & loLeg.LimitPrice.Value.ToDisplay(moContractPosition.Market)
        If loLeg.StopPrice.HasValue Then lsText &= " @" & loLeg.StopPrice.Value.ToDisplay(moContractPosition.Market)
        Dim loColor As Color = If(loLeg.BuySell = BuySell.Buy, moBuyOrderText, moSellOrderText)
        If loColor.IsEmpty Then loColor = e.ForeColor
        TextRenderer.DrawText(e.Graphics, lsText, e.Font, e.Bounds, loColor, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter)
    End Sub

    Private Sub bbSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbSubmit.Click
        If moOrderSubmit Is Nothing OrElse moOrderSubmit.Count < 2 Then Exit Sub
        Try
            GlobalCore.SubmitOrder(Me.ParentForm, moOrderSubmit)
            moOrderSubmit = Nothing
            ShowLegs()
            RaiseEvent OrderSubmitted()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbClear.Click
        Reset()
    End Sub

    Private Sub lstLegs_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lstLegs.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub

End Class
