''' <summary>
''' A user control that edits an alert's auto-reset distance as a Price in numDist, tied to the
''' market of a ContractPosition given through Init. Init swaps positions and subscribes to
''' MarketChanged. Each market change passes through GUIInvoke to MarketChanged, which carries the
''' current value over to the new market, sets the range to plus or minus 999 increments and widens
''' the text field to fit. Load and Reset snap the control to MinSize and raise
''' SuggestedSizeChanged, and mouse-ups on the field are re-raised.
''' </summary>
Public Class AlertAutoResetDistanceBar
    Inherits ctlCoreBase


    Private moBidColor As Color
    Private moOfferColor As Color
    Private DEF_Width As Integer = 74
    Private DEF_Height As Integer = 24
    Private Const DEF_AUTORESETDIST As Integer = 0

    Public Event MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event SuggestedSizeChanged()

    Private moContractPosition As ContractPosition
    Private mbContractPositionRegistered As Boolean = False

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.
        InitializeScreenText()
    End Sub

    Private ReadOnly Property IsLoaded() As Boolean
        Get
            ' True only when a position is set and that position reports Complete.
            Return Not moContractPosition Is Nothing AndAlso moContractPosition.Complete
        End Get
    End Property

    Public Overloads Sub Init(ByVal poContractPosition As ContractPosition)

        'Deregister previous contract position and reregister
        DeregisterContractPositionEvents()

        moContractPosition = poContractPosition
        ' Nothing is subscribed while the window handle is not yet created.
        RegisterContractPositionEvents()

    End Sub

    Private Sub UpdateSize()
        Dim loMinSize As Size = MinSize
        Me.SuspendLayout()
        ' For example, if numDist ends at Right 70 and Bottom 21, MinSize is 73 by 24; the event
        ' fires only when the size really changes.
        If Not Me.Size.Equals(loMinSize) Then
            Me.Size = loMinSize
            RaiseEvent SuggestedSizeChanged()
        End If
        Me.ResumeLayout()
    End Sub

    Public Sub Reset()
        UpdateSize()
    End Sub

    Public ReadOnly Property MinSize() As Size
        Get
            Return New Size(numDist.Right + 3, numDist.Bottom + 3)
        End Get
    End Property

    Private Sub numLimit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles numDist.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub

    Private Sub AlertAutoResetDistanceBar_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        UpdateSize()
    End Sub

    Public Function GetAutoResetDistance() As Nullable(Of Price)
        Return numDist.ValueAsPrice
    End Function

    Public Overloads Sub SetAutoResetDistance(ByVal poMarket As Price.IMarketConversion, ByVal poPrice As Nullable(Of Price))
        numDist.Market = poMarket
        numDist.Value = poPrice
    End Sub

    Public Property AutoResetDistance() As Nullable(Of Price)
        Get
            Return numDist.ValueAsPrice
        End Get
        Set(ByVal value As Nullable(Of Price))
            ' Takes the market from the position, when one is set, before assigning the value,
            ' unlike SetAutoResetDistance, which uses the caller's market.
            If Not (moContractPosition Is Nothing) Then
                numDist.Market = moContractPosition.Market
            End If
            numDist.Value = value
        End Set
    End Property

    Private Sub RegisterContractPositionEvents()
        If Me.IsHandleCreated Then
            ' The flag keeps the handler from being added a second time while it is already
            ' attached.
            If Not moContractPosition Is Nothing AndAlso Not mbContractPositionRegistered Then
                AddHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
                mbContractPositionRegistered = True
            End If
        End If
    End Sub

    Private Sub DeregisterContractPositionEvents()
        If Me.IsHandleCreated Then
            If Not moContractPosition Is Nothing Then
                RemoveHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
                mbContractPositionRegistered = False
            End If
        End If
    End Sub

    Private Sub moContractPosition_MarketChanged(ByVal poCenterPrice As System.Nullable(Of DALLEDEX.Price))
        ' Hands the center price to MarketChanged through GUIInvoke rather than updating the
        ' control directly inside the event.
        GUIInvoke(Me, New ContractPosition.MarketChangedEventHandler(AddressOf MarketChanged), New Object() {poCenterPrice}, False)
    End Sub

    Private Sub MarketChanged(ByVal poCenterPrice As System.Nullable(Of DALLEDEX.Price))
        If Not IsDisposed Then
            Try
                Dim liOldLimit As Integer = 0
                ' Reads the old value as a count of increments of the old market; the count stays
                ' 0 when there is no market or no value.
                If Not numDist.Market Is Nothing AndAlso numDist.Value IsNot Nothing Then
                    liOldLimit = CInt(numDist.ValueAsPrice.Value.ToIncrements(numDist.Market))
                End If
                ' Rebuilds the value from that count in the new market, so 5 increments stay 5
                ' increments, and an empty value becomes 0 increments. When there is a value but
                ' no market yet, the value is left as it is.
                If (numDist.Value Is Nothing) OrElse Not numDist.Market Is Nothing Then
                    numDist.Market = moContractPosition.Market
                    numDist.Value = Price.FromIncrements(moContractPosition.Market, liOldLimit)
                End If
                numDist.Maximum = Price.FromIncrements(moContractPosition.Market, 999)
                numDist.Minimum = Price.FromIncrements(moContractPosition.Market, -999)

                ' Sizes the text field to the display text of the maximum, 999 increments, plus
                ' one pixel.
                If Not (moContractPosition.Market Is Nothing) Then
                    Dim loGraphic1 As Graphics = CreateGraphics()
                    Dim loSize As New System.Drawing.SizeF(loGraphic1.MeasureString(Price.ToDisplay(moContractPosition.Market, Price.FromIncrements(moContractPosition.Market, 999)), numDist.Font))
                    loGraphic1.Dispose()
                    'don't think the textbox ever grows with the text so adding an extra pixel for padding
                    Dim liTextFieldWidth As Integer = loSize.Width + 1
                    numDist.TextFieldWidth = liTextFieldWidth
                End If
            Catch ex As Exception
                ' Any failure is traced and swallowed, so the bar keeps whatever part of the
                ' update had already been applied.
                modTrace.TraceException(TraceLevel.Error, ex, Me.CodeFilename(), Me.CodeMethodname())
            End Try
        End If
    End Sub

#Region " Screen Text "
    Protected Sub InitializeScreenText()

    End Sub

#End Region

End Class
