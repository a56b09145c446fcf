' Draws a one-row strip of four text cells (market description, best bid, last trade and best
' offer) from left to right, each centred on one line. Every property setter and Clear store the
' new text, call ResizeControl to remeasure the cells, then call Invalidate to repaint, so
' ResizeControl runs before the paint that uses its rectangles. ResizeControl derives the cell
' rectangles and the minimum size from the current Font and Padding, and OnPaint only reads those
' rectangles and the stored strings. The initial field values are label text shown until real
' values are assigned.
Namespace OptionBoard2
    Partial Public Class OBSummary

        Private mstrLastTradePrice As String = "LTP"
        Private mstrLastTradeVol As String = "LTV"
        Private mstrBestBidPrice As String = "Best Bid"
        Private mstrBestOfferPrice As String = "Best Offer"
        Private mstrMarketDescription As String = "Market Desc"
        Private moMktRect As RectangleF
        Private moBBRect As RectangleF
        Private moLTRect As RectangleF
        Private moBORect As RectangleF
        ''' <summary>
        ''' Widest last-trade cell width seen so far. ResizeControl only ever raises it and only
        ''' Clear sets it back to zero, so the last-trade cell does not shrink as price and volume
        ''' change between clears.
        ''' </summary>
        Private miLTMinWidth As Integer
        ''' <summary>
        ''' Shared by measuring and drawing so the measured sizes match the drawn text; the
        ''' constructor centres it both ways.
        ''' </summary>
        Private moSF As StringFormat = New StringFormat(StringFormatFlags.NoWrap)

        Public Sub New()
            MyBase.New()
            Me.InitializeComponent()
            Me.SuspendLayout()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                     ControlStyles.ResizeRedraw Or _
                     ControlStyles.UserPaint, True)
            ' Alignment is set before ResizeControl below measures with moSF, so the first layout
            ' uses the same format as painting.
            moSF.Alignment = StringAlignment.Center
            moSF.LineAlignment = StringAlignment.Center
            Me.ResizeControl()
            Me.Invalidate()
            Me.ResumeLayout(False)
        End Sub

        Public Property LastTradePrice() As String
            Get
                Return mstrLastTradePrice
            End Get

            Set(ByVal pstrLastTradePrice As String)
                ' Assigning an equal value returns early and skips the remeasure and repaint; the
                ' other setters follow the same pattern.
                If ((pstrLastTradePrice.Equals(mstrLastTradePrice)) = False) Then
                    mstrLastTradePrice = pstrLastTradePrice
                    Me.ResizeControl()
                    Me.Invalidate()
                End If
            End Set
        End Property
        Public Property LastTradeVolume() As String
            Get
                Return mstrLastTradeVol
            End Get

            Set(ByVal pstrLastTradeVol As String)
                If ((pstrLastTradeVol.Equals(mstrLastTradeVol)) = False) Then
                    mstrLastTradeVol = pstrLastTradeVol
                    Me.ResizeControl()
                    Me.Invalidate()
                End If
            End Set
        End Property
        Public Property BestBidPrice() As String
            Get
                Return mstrBestBidPrice
            End Get
            Set(ByVal pstrBestBidPrice As String)
                If ((pstrBestBidPrice.Equals(mstrBestBidPrice)) = False) Then
                    mstrBestBidPrice = pstrBestBidPrice
                    Me.ResizeControl()
                    Me.Invalidate()
                End If
            End Set
        End Property
        Public Property BestOfferPrice() As String
            Get
                Return mstrBestOfferPrice
            End Get
            Set(ByVal pstrBestOfferPrice As String)
                If ((pstrBestOfferPrice.Equals(mstrBestOfferPrice)) = False) Then
                    mstrBestOfferPrice = pstrBestOfferPrice
                    Me.ResizeControl()
                    Me.Invalidate()
                End If
            End Set
        End Property

        Public Property MarketDescription() As String
            Get
                Return mstrMarketDescription
            End Get
            Set(ByVal pstrMarketDescription As String)
                If ((pstrMarketDescription.Equals(mstrMarketDescription)) = False) Then
                    mstrMarketDescription = pstrMarketDescription
                    Me.ResizeControl()
                    Me.Invalidate()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Empties every cell and resets the last-trade width floor. With the description now
        ''' blank, ResizeControl collapses the control to zero height.
        ''' </summary>
        Public Sub Clear()
            mstrMarketDescription = ""
            mstrBestBidPrice = ""
            mstrBestOfferPrice = ""
            mstrLastTradePrice = ""
            mstrLastTradeVol = ""
            miLTMinWidth = 0
            Me.ResizeControl()
            Me.Invalidate()
        End Sub
        ''' <summary>
        ''' Left empty so the background is not erased in a separate step; OnPaint fills the whole
        ''' client area itself, which together with AllPaintingInWmPaint keeps painting in one pass.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        End Sub
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)

            ' Saved here and restored in Finally so state changes made while drawing do not
            ' outlast this call, even when drawing throws.
            Dim oState As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save
            Try
                Dim oBidColor As Color = Color.Blue
                Dim oOfferColor As Color = Color.Red
                Dim oTradeColor As Color = Color.Green
                Using oBackFill As New SolidBrush(Me.BackColor)
                    e.Graphics.FillRectangle(oBackFill, Me.ClientRectangle)
                End Using
                ' At run time the cell colours come from the theme's alternate back colours. In
                ' the designer the fixed blue, red and green are kept and a dashed outline marks
                ' the control's bounds.
                If DesignMode = False Then
                    oBidColor = DALLEDEX.APIPlus.Theme.Instance.Styles.BidDisplay.AlternateBackColor
                    oOfferColor = DALLEDEX.APIPlus.Theme.Instance.Styles.OfferDisplay.AlternateBackColor
                    oTradeColor = DALLEDEX.APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor
                Else
                    Using dashPen As New Pen(Brushes.DarkGray, 1)
                        dashPen.DashStyle = Drawing2D.DashStyle.Dash
                        ' Width and height are reduced by one because a 1-pixel pen drawn at the
                        ' full client size would put the right and bottom edges just outside the
                        ' visible area.
                        Dim oRect As New Rectangle(0, 0, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1)
                        e.Graphics.DrawRectangle(dashPen, oRect)
                    End Using
                End If

                Using oTextBr As New SolidBrush(Me.ForeColor)
                    Using oBidBr As New SolidBrush(oBidColor), oOfferBr As New SolidBrush(oOfferColor), oTradeBr As New SolidBrush(oTradeColor)
                        e.Graphics.DrawString(mstrMarketDescription, Me.Font, oTextBr, moMktRect, moSF)
                        e.Graphics.DrawString(mstrBestBidPrice, Me.Font, oBidBr, moBBRect, moSF)
                        ' Uses LastTradeDisplay rather than the raw fields, so this cell is empty
                        ' unless both price and volume are set.
                        e.Graphics.DrawString(Me.LastTradeDisplay, Me.Font, oTradeBr, moLTRect, moSF)
                        e.Graphics.DrawString(mstrBestOfferPrice, Me.Font, oOfferBr, moBORect, moSF)
                    End Using
                End Using
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                e.Graphics.Restore(oState)
            End Try
        End Sub
        Private Sub ResizeControl()
            Try
                ' A blank description hides the strip. The minimum height becomes zero, the
                ' current width is kept, and the cell rectangles keep their previous values.
                If String.IsNullOrWhiteSpace(mstrMarketDescription) = True Then
                    Me.MinimumSize = New Size(Me.Size.Width, 0)
                    Me.Size = Me.MinimumSize
                Else
                    ' Horizontal and vertical padding totals, added to every measured cell; for
                    ' example, Padding left 3 and right 3 gives each cell 6 extra pixels of width.
                    Dim oMargins As New Size(Me.Padding.Left + Me.Padding.Right, Me.Padding.Top + Me.Padding.Bottom)
                    Using oGr As Graphics = Me.CreateGraphics()
                        ' 2000 is the layout width passed to MeasureString; with NoWrap the text
                        ' is measured on a single line.
                        Dim oMktSz As SizeF = oGr.MeasureString(mstrMarketDescription, Me.Font, 2000, moSF)
                        oMktSz = SizeF.Add(oMktSz, oMargins)

                        Dim oLTSz As SizeF = oGr.MeasureString(Me.LastTradeDisplay, Me.Font, 2000, moSF)
                        oLTSz = SizeF.Add(oLTSz, oMargins)
                        ' The floor works as a ratchet. If the floor is 80 and the text measures
                        ' 70 with padding, the cell stays 80 wide; if it measures 95, the floor
                        ' rises to 95. CInt rounds the float width.
                        oLTSz.Width = Math.Max(miLTMinWidth, oLTSz.Width)
                        Dim iLTMin As Integer = CInt(oLTSz.Width)
                        miLTMinWidth = iLTMin

                        Dim oBBSz As SizeF = oGr.MeasureString(mstrBestBidPrice, Me.Font, 2000, moSF)
                        oBBSz = SizeF.Add(oBBSz, oMargins)

                        Dim oBOSz As SizeF = oGr.MeasureString(mstrBestOfferPrice, Me.Font, 2000, moSF)
                        oBOSz = SizeF.Add(oBOSz, oMargins)

                        ' Width is the four cell widths plus 11, and height is the description
                        ' height plus 1, so only the description decides the row height. For
                        ' example, cells of 100, 40, 80 and 40 give a minimum width of 271.
                        Dim oSize As New Size(CInt(oMktSz.Width + oLTSz.Width + oBBSz.Width + oBOSz.Width + 11), CInt(oMktSz.Height + 1))
                        ' Raising MinimumSize above the current Size makes WinForms enlarge the
                        ' control to fit; a smaller value leaves the current size as it is.
                        Me.MinimumSize = New Size(oSize.Width, oSize.Height)

                        ' Cells are placed edge to edge from x 0 in the order description, bid,
                        ' last trade, offer, each starting at the previous one's Right. OnPaint
                        ' draws into exactly these rectangles.
                        moMktRect = New RectangleF(New PointF(0, 0), oMktSz)
                        moBBRect = New RectangleF(New PointF(moMktRect.Right, 0), oBBSz)
                        moLTRect = New RectangleF(New PointF(moBBRect.Right, 0), oLTSz)
                        moBORect = New RectangleF(New PointF(moLTRect.Right, 0), oBOSz)
                    End Using
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Joins price and volume as "price / volume", so "12.5" and "10" give "12.5 / 10". If
        ''' either is null or empty, the result is empty.
        ''' </summary>
        Public ReadOnly Property LastTradeDisplay() As String
            Get
                If Not String.IsNullOrEmpty(mstrLastTradePrice) AndAlso Not String.IsNullOrEmpty(mstrLastTradeVol) Then
                    Return String.Format("{0} / {1}", mstrLastTradePrice, mstrLastTradeVol)
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' A new font changes every measured size, so the cells are remeasured before the repaint.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            Me.ResizeControl()
            Me.Invalidate()
        End Sub

    End Class
End Namespace
