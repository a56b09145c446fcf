''' <summary>
''' The pad's stop-limit bar: how far the limit price of a stop-limit order lies from its stop
''' price, in the market's price units (a buy's limit above the stop, a sell's below). Shown by the
''' volume pad while the stop-limit order type is on.
''' </summary>
Public Class StopLimitBar
    Inherits ctlCoreBase

    Public Event MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event SuggestedSizeChanged()

    Friend WithEvents lblLimit As System.Windows.Forms.Label
    Friend WithEvents numLimit As NumPicker2

    Private moContractPosition As ContractPosition

    Public Sub New()
        MyBase.New()
        Me.SuspendLayout()
        lblLimit = New System.Windows.Forms.Label()
        numLimit = New NumPicker2()
        lblLimit.Location = New Point(0, 0)
        lblLimit.Size = New Size(24, 18)
        lblLimit.Text = ResourceManager.GetResourceString(Me.GetType(), "SL:")
        lblLimit.TextAlign = ContentAlignment.MiddleLeft
        numLimit.Location = New Point(27, 0)
        numLimit.Size = New Size(83, 19)
        numLimit.Minimum = 0
        numLimit.Maximum = 99999
        numLimit.Value = 0
        numLimit.TextAlign = HorizontalAlignment.Right
        numLimit.TabStop = False
        Me.Controls.Add(numLimit)
        Me.Controls.Add(lblLimit)
        Me.Name = "StopLimitBar"
        Me.Size = New Size(112, 22)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>The bar prices its distance in the position's market (its decimals and tick).</summary>
    Public Sub Init(ByVal poContractPosition As ContractPosition)
        moContractPosition = poContractPosition
        If moContractPosition IsNot Nothing AndAlso moContractPosition.Market IsNot Nothing Then
            numLimit.Market = moContractPosition.Market
        End If
    End Sub

    ''' <summary>The limit's distance from the stop; Nothing while the box is empty.</summary>
    Public Property LimitDistance() As Price?
        Get
            Return numLimit.ValueAsPrice
        End Get
        Set(ByVal value As Price?)
            numLimit.ValueAsPrice = value
        End Set
    End Property

    ''' <summary>Takes the market of a position that has loaded since Init and resizes to fit.</summary>
    Public Sub Reset()
        If moContractPosition IsNot Nothing AndAlso moContractPosition.Market IsNot Nothing AndAlso numLimit.Market Is Nothing Then
            numLimit.Market = moContractPosition.Market
        End If
        UpdateSize()
    End Sub

    Public ReadOnly Property MinSize() As Size
        Get
            Return New Size(numLimit.Right + 3, numLimit.Bottom + 3)
        End Get
    End Property

    Private Sub UpdateSize()
        Dim loSize As Size = Me.MinSize
        If Not Me.Size.Equals(loSize) Then
            Me.Size = loSize
            RaiseEvent SuggestedSizeChanged()
        End If
    End Sub

    Private Sub StopLimitBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateSize()
    End Sub

    Private Sub numLimit_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles numLimit.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub

End Class
