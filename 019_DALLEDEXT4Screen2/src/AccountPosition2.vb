' A WinForms control that paints an account position as label/value rows and scrolls vertically
' through them. It gets its figures from a ContractPosition passed to Init: every position event,
' a settings change or a new VolumeFormat runs PositionUpdate. PositionUpdate copies the figures
' into fields and invalidates the control, and OnPaint draws from those fields. The Show
' properties add or remove shared AccountPositionItem objects in moAccountPositionItemList, which
' sets which rows are painted and in what order. UpdateScrollbar turns that list into the content
' height that the scrolling overrides report. LoadSettings and SaveSettings keep the row choices
' and the volume format as XML attributes.
Option Explicit On
Option Strict On

Imports DALLEDEX.T4Grid
Imports System.Xml

Partial Public Class AccountPosition2
    Inherits ctlCoreBaseThemeScroll
    Implements DALLEDEX.APIPlus.ISettings

    'attribute names used for the saved settings
    Private Const DEF_APBuys_Name As String = "APBuys"
    ''' <summary>
    ''' Each of these strings is both the attribute LoadSettings matches and the name SaveSettings
    ''' writes, so renaming one orphans settings already saved under the old name.
    ''' </summary>
    Private Const DEF_APNet_Name As String = "APNet"
    Private Const DEF_APPL_Name As String = "APPL"
    Private Const DEF_APRPL_Name As String = "APRPL"
    Private Const DEF_APSells_Name As String = "APSells"
    Private Const DEF_APUPL_Name As String = "APUPL"

    Private Const DEF_FMT As VolumeFormatType = VolumeFormatType.NetOnly

    ''' <summary>
    ''' These are the values last copied by PositionUpdate, either the full figures or the Day
    ''' figures. OnPaint reads only these, so the screen shows nothing new until PositionUpdate runs
    ''' again.
    ''' </summary>
    Private miNet As Integer = 0
    Private msNetFmt As String = "0"
    Private mdblUPL As Double = 0
    Private mdblRPL As Double = 0
    Private mdblPL As Double = 0
    Private miBuys As Integer = 0
    Private miSells As Integer = 0
    Private mstrAvg As String = ""
    Private moAvgColor As Color = Me.BackColor

    ''' <summary>
    ''' These are the fallbacks that LoadSettings passes to GetAttribute. They match the defaults
    ''' that SaveSettings leaves out, so a missing attribute loads the same value it was not saved
    ''' for.
    ''' </summary>
    Private Const DEF_APNet_Value As Boolean = True
    Private Const DEF_APPL_Value As Boolean = False
    Private Const DEF_APRPL_Value As Boolean = False
    Private Const DEF_APSells_Value As Boolean = False
    Private Const DEF_APBuys_Value As Boolean = False
    Private Const DEF_APUPL_Value As Boolean = True
    Private Const DEF_APAvg_Value As Boolean = False

    ''' <summary>
    ''' These only mirror the last value given to each Show setter. The row list below starts empty
    ''' whatever these hold, so no row is painted until a setter runs, as LoadSettings does.
    ''' </summary>
    Private mblnShowNet As Boolean = True
    Private mblnShowBuys As Boolean = False
    Private mblnShowSells As Boolean = False
    Private mblnShowPL As Boolean = False
    Private mblnShowRPL As Boolean = False
    Private mblnShowUPL As Boolean = True
    ''' <summary>
    ''' This is replaced by the shared display price format whenever OnCoreSettingsChanged sees a
    ''' Display change, and LoadSettings always forces that at its end.
    ''' </summary>
    Private mstrPriceFormat As String = "{0:#,###,##0}"


    ''' <summary>
    ''' miSuggestedHeight is rebuilt by UpdateScrollbar as the summed row heights. miSuggestedWidth
    ''' is reset to zero there and never given another value.
    ''' </summary>
    Private miSuggestedHeight As Integer = 0
    Private miSuggestedWidth As Integer = 0
    ''' <summary>
    ''' This is set only when the mouse goes down inside mrectNetClick, so NetVolumeClick needs both
    ''' press and release inside the net value.
    ''' </summary>
    Private mblnNetMouseDown As Boolean = False

    ''' <summary>
    ''' Because of WithEvents, assigning this in Init attaches the Handles methods at the bottom of
    ''' the class to the new object.
    ''' </summary>
    Private WithEvents moContractPosition As ContractPosition
    Private meVolumeFormat As VolumeFormatType = VolumeFormatType.NetOnly
    ''' <summary>
    ''' OnPaint sets this to the bounds of the painted net number. It stays empty until the Net row
    ''' has been painted, and ShowNet resets it to empty when that row is hidden.
    ''' </summary>
    Private mrectNetClick As New RectangleF(0, 0, 0, 0)

    ''' <summary>
    ''' Rows are painted in list order, which is the order their Show setters turned them on.
    ''' Turning a row off and on again moves it to the end, and nothing here sorts the list.
    ''' </summary>
    Private moAccountPositionItemList As New List(Of AccountPositionItem)
    Private moItemNet As New AccountPositionItem(AccountPositionItemType.Net)
    Private moItemAVG As New AccountPositionItem(AccountPositionItemType.AVG)
    Private moItemPL As New AccountPositionItem(AccountPositionItemType.PL)
    Private moItemRPL As New AccountPositionItem(AccountPositionItemType.RPL)
    Private moItemUPL As New AccountPositionItem(AccountPositionItemType.UPL)
    Private moItembuys As New AccountPositionItem(AccountPositionItemType.Buys)
    Private moItemsells As New AccountPositionItem(AccountPositionItemType.Sells)

    ''' <summary>
    ''' The declaration order gives the ordering that AccountPositionItem.CompareTo uses.
    ''' </summary>
    Public Enum AccountPositionItemType
        Net
        PL
        UPL
        RPL
        Buys
        Sells
        AVG
    End Enum

    ''' <summary>
    ''' This is one row of the display: a fixed item type plus a label built from resources. Each
    ''' type has one instance held in a field, so Contains and Remove find it by reference.
    ''' </summary>
    Private Class AccountPositionItem
        Implements IComparable(Of AccountPositionItem)
        Private mstrLabel As String = ""
        Private meType As AccountPositionItemType

        ''' <summary>
        ''' The text comes from a resource lookup keyed by the type, with a colon added. The AVG
        ''' case builds a label even though OnPaint has no AVG case to draw.
        ''' </summary>
        Public Sub New(type As AccountPositionItemType)
            meType = type
            Select Case meType
                Case AccountPositionItemType.Net : mstrLabel = $"{ResourceManager.GetResourceString(Me.GetType(), "Net")}:"
                Case AccountPositionItemType.AVG : mstrLabel = $"{ResourceManager.GetResourceString(Me.GetType(), "Avg")}:"
                Case AccountPositionItemType.Buys : mstrLabel = $"{ResourceManager.GetResourceString(Me.GetType(), "Buys")}:"
                Case AccountPositionItemType.Sells : mstrLabel = $"{ResourceManager.GetResourceString(Me.GetType(), "Sells")}:"
                Case AccountPositionItemType.PL : mstrLabel = $"{ResourceManager.GetResourceString(Me.GetType(), "P&L")}:"
                Case AccountPositionItemType.RPL : mstrLabel = $"{ResourceManager.GetResourceString(Me.GetType(), "RP&L")}:"
                Case AccountPositionItemType.UPL : mstrLabel = $"{ResourceManager.GetResourceString(Me.GetType(), "UP&L")}:"
            End Select
        End Sub

        Public ReadOnly Property Label As String
            Get
                ' The label is rebuilt on every read, so a change of average price display shows
                ' on the next paint without recreating items. AvgOpenFill falls through to the plain
                ' label, and AvgDayFill puts the Day prefix in front.
                If GlobalCore IsNot Nothing Then
                    Select Case GlobalCore.Settings.ContractSettings.AveragePriceDisplay
                        Case Settings.DefaultSettings.AveragePriceDisplay.AvgOpenFill
                        Case Settings.DefaultSettings.AveragePriceDisplay.AvgDayFill
                            Return $"{ResourceManager.GetResourceString(Me.GetType(), "Day")}{mstrLabel}"
                    End Select
                End If
                Return mstrLabel
            End Get
        End Property

        Public ReadOnly Property ItemType As AccountPositionItemType
            Get
                Return meType
            End Get
        End Property

        ''' <summary>
        ''' Items are ordered by enum value. When other is Nothing, liRet keeps its default and 0 is
        ''' returned.
        ''' </summary>
        Public Function CompareTo(other As AccountPositionItem) As Integer Implements IComparable(Of AccountPositionItem).CompareTo
            Dim liRet As Integer
            If other IsNot Nothing Then
                liRet = meType.CompareTo(other.ItemType)
            Else

            End If

            Return liRet
        End Function
    End Class

    ''' <summary>
    ''' The styles are set before InitializeComponent so that all painting goes through the
    ''' double-buffered OnPaint. ResizeRedraw repaints the whole control on every resize.
    ''' </summary>
    Public Sub New()

        'prevent double buffer flickering
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                    ControlStyles.ResizeRedraw Or _
                    ControlStyles.UserPaint Or _
                    ControlStyles.DoubleBuffer, True)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' If the position is already complete, the figures are pulled at once. Otherwise the first
    ''' values come when PositionComplete or Loaded fires. Until Init runs, IsLoaded is False and
    ''' PositionUpdate only invalidates.
    ''' </summary>
    Public Sub Init(poContractPosition As ContractPosition)
        moContractPosition = poContractPosition
        If moContractPosition.Complete Then
            PositionUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Each row adds its measured label height plus 3. For example, three rows with labels 15.6
    ''' high give CInt 16 + 3 = 19 each, so 57, and SuggestedHeight reports 60.
    ''' </summary>
    Protected Sub UpdateScrollbar()
        Try
            Using oCache As New Util.GraphicsCache
                Dim oG As Graphics = CreateGraphics()
                Dim oSF As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)
                oCache.Add(oG)
                oCache.Add(oSF)
                oSF.Trimming = StringTrimming.None
                oSF.LineAlignment = StringAlignment.Center
                oSF.Alignment = StringAlignment.Center

                ' Both totals restart from zero so that removed rows stop counting.
                miSuggestedHeight = 0
                miSuggestedWidth = 0
                Const liLineMargin As Integer = 3
                For Each oItem As AccountPositionItem In moAccountPositionItemList
                    ' Only the label is measured, not the value drawn beside it, and the width of
                    ' 1000 keeps NoWrap text on one line.
                    Dim oLabelSize As SizeF = oG.MeasureString(oItem.Label, Me.Font, 1000, oSF)
                    miSuggestedHeight += CInt(oLabelSize.Height) + liLineMargin
                Next
            End Using
        Catch ex As Exception
            ' On failure the fields keep whatever was summed before the exception.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' This guards every read of the position. It is False before Init, and also while the position
    ''' is not yet complete.
    ''' </summary>
    Private ReadOnly Property IsLoaded As Boolean
        Get
            Return moContractPosition IsNot Nothing AndAlso moContractPosition.Complete
        End Get
    End Property

    Public Property VolumeFormat As VolumeFormatType
        Get
            Return meVolumeFormat
        End Get
        Set(value As VolumeFormatType)
            ' Setting the same format again does nothing. A new format pulls the figures and
            ' invalidates, and OnPaint then uses it in the Net row.
            If value <> meVolumeFormat Then
                meVolumeFormat = value
                PositionUpdate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hiding Net also clears the click rectangle and any pending press, so a stale area cannot
    ''' raise NetVolumeClick.
    ''' </summary>
    Public Property ShowNet As Boolean
        Get
            Return mblnShowNet
        End Get
        Set(value As Boolean)
            mblnShowNet = value

            ' The list is checked before each change, so repeated sets never add a row twice or
            ' fail to remove one. Every set, even to the same value, re-measures and repaints at
            ' once through Refresh.
            If value = False Then
                If moAccountPositionItemList.Contains(moItemNet) Then moAccountPositionItemList.Remove(moItemNet)
                mrectNetClick = RectangleF.Empty
                mblnNetMouseDown = False
            Else
                If moAccountPositionItemList.Contains(moItemNet) = False Then moAccountPositionItemList.Add(moItemNet)
            End If
            UpdateScrollbar()
            Refresh()
        End Set
    End Property

    Public Property ShowBuys As Boolean
        Get
            Return mblnShowBuys
        End Get
        Set(value As Boolean)
            mblnShowBuys = value
            If value = False Then
                If moAccountPositionItemList.Contains(moItembuys) Then moAccountPositionItemList.Remove(moItembuys)
            Else
                If moAccountPositionItemList.Contains(moItembuys) = False Then moAccountPositionItemList.Add(moItembuys)
            End If
            UpdateScrollbar()
            Refresh()
        End Set
    End Property

    Public Property ShowSells As Boolean
        Get
            Return mblnShowSells
        End Get
        Set(value As Boolean)
            mblnShowSells = value
            If value = False Then
                If moAccountPositionItemList.Contains(moItemsells) Then moAccountPositionItemList.Remove(moItemsells)
            Else
                If moAccountPositionItemList.Contains(moItemsells) = False Then moAccountPositionItemList.Add(moItemsells)
            End If
            UpdateScrollbar()
            Refresh()
        End Set
    End Property

    Public Property ShowPL As Boolean
        Get
            Return mblnShowPL
        End Get
        Set(value As Boolean)
            mblnShowPL = value
            If value = False Then
                If moAccountPositionItemList.Contains(moItemPL) Then moAccountPositionItemList.Remove(moItemPL)
            Else
                If moAccountPositionItemList.Contains(moItemPL) = False Then moAccountPositionItemList.Add(moItemPL)
            End If
            UpdateScrollbar()
            Refresh()
        End Set
    End Property

    Public Property ShowUPL As Boolean
        Get
            Return mblnShowUPL
        End Get
        Set(value As Boolean)
            mblnShowUPL = value
            If value = False Then
                If moAccountPositionItemList.Contains(moItemUPL) Then moAccountPositionItemList.Remove(moItemUPL)
            Else
                If moAccountPositionItemList.Contains(moItemUPL) = False Then moAccountPositionItemList.Add(moItemUPL)
            End If
            UpdateScrollbar()
            Refresh()
        End Set
    End Property

    Public Property ShowRPL As Boolean
        Get
            Return mblnShowRPL
        End Get
        Set(value As Boolean)
            mblnShowRPL = value
            If value = False Then
                If moAccountPositionItemList.Contains(moItemRPL) Then moAccountPositionItemList.Remove(moItemRPL)
            Else
                If moAccountPositionItemList.Contains(moItemRPL) = False Then moAccountPositionItemList.Add(moItemRPL)
            End If
            UpdateScrollbar()
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The 3 added here is on top of the per-row margin already summed, so this is the content
    ''' height the scroll overrides report.
    ''' </summary>
    Public ReadOnly Property SuggestedHeight As Integer
        Get
            Return (Me.miSuggestedHeight + 3)
        End Get
    End Property

    ''' <summary>
    ''' This is always zero, so the horizontal content width and page delta are zero too.
    ''' </summary>
    Public ReadOnly Property SuggestedWidth As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Row heights depend on the font, so the content height is measured again before the repaint.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        Try
            UpdateScrollbar()
            Refresh()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' There are two passes. The first measures every label to find one shared value column and a
    ''' row height; the second draws each row. The rows are shifted up by the current vertical
    ''' scroll position.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Try
            Using oCache As New Util.GraphicsCache
                Dim oSF As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)

                oCache.Add(oSF)

                Dim oFontColor As New SolidBrush(APIPlus.Theme.Instance.Styles.FlatStyleDisplay.FontColor)
                oCache.Add(oFontColor)

                oSF.Trimming = StringTrimming.None
                oSF.LineAlignment = StringAlignment.Center
                oSF.Alignment = StringAlignment.Center

                Const liLineMargin As Integer = 3
                Const liLineSpacing As Integer = 3
                ' liY stays at the top spacing. Each row moves down by adding liLineHeight to
                ' liScrollbarOffset instead.
                Dim liY As Integer = liLineSpacing
                Dim liX As Integer = liLineMargin
                Dim liScrollbarOffset As Integer = 0
                Dim liLargestXOffset As Integer = 0
                Dim liLineHeight As Integer = 0

                ' measure the labels to find the value column offset and the line height
                For Each oItem As AccountPositionItem In moAccountPositionItemList
                    Dim oLabelSize As SizeF = e.Graphics.MeasureString(oItem.Label, Me.Font, 1000, oSF)
                    ' The value column starts one pixel past the widest label. For example, widths
                    ' 30.2 and 42.7 give 31 and then CInt(Math.Max(43.7, 31)) = 44, so values are
                    ' drawn at x = 3 + 44 = 47.
                    liLargestXOffset = CInt(Math.Max(oLabelSize.Width + 1, liLargestXOffset))
                    ' This is overwritten on each pass, so the row step is the last label's height
                    ' + 1. It is smaller than the + 3 per row that UpdateScrollbar sums.
                    liLineHeight = CInt(oLabelSize.Height) + 1
                Next

                ' With the scroll position at 20, the first row is drawn at y = 3 - 20 = -17,
                ' partly above the visible area.
                liScrollbarOffset = -VerticalScrollPosition
                ' do the actual painting
                For Each oItem As AccountPositionItem In moAccountPositionItemList
                    Select Case oItem.ItemType
                        Case AccountPositionItemType.Net
                            e.Graphics.DrawString(oItem.Label, Me.Font, oFontColor, New Point(liX, liY + liScrollbarOffset))

                            Dim oColor As Color = GetPNZColor(miNet)
                            Using oBrush As New SolidBrush(oColor)
                                ' The net text is measured without oSF. This size sets both the
                                ' gap to the buy/sell text and the click rectangle.
                                Dim oSizeF As SizeF = e.Graphics.MeasureString(msNetFmt, Me.Font, 1000)
                                Dim oPoint As Point = New Point(liX + liLargestXOffset, liY + liScrollbarOffset)
                                Select Case meVolumeFormat
                                    Case VolumeFormatType.NetOnly
                                        e.Graphics.DrawString(msNetFmt, Font, oBrush, oPoint)
                                    Case VolumeFormatType.NetAndBuySell
                                        e.Graphics.DrawString(msNetFmt, Font, oBrush, oPoint)
                                        ' The buy/sell pair starts 10 pixels past the net number.
                                        ' A net 20 wide puts it at X + 30.
                                        Dim oBSPoint As New Point(oPoint.X + CInt(oSizeF.Width) + 10, oPoint.Y)
                                        e.Graphics.DrawString($"({miBuys}-{miSells})", Font, oFontColor, oBSPoint)
                                    Case VolumeFormatType.BuySellAndNet
                                        Dim buySell As String = $"({miBuys}-{miSells})"
                                        Dim buysellPoint As New Point(oPoint.X, oPoint.Y)
                                        e.Graphics.DrawString(buySell, Font, oFontColor, buysellPoint)
                                        Dim buysellSize = e.Graphics.MeasureString(buySell, Font, 1000)
                                        ' In this format the net number is drawn last, so oPoint
                                        ' is moved past the pair and the click rectangle below
                                        ' follows the net number.
                                        oPoint = New Point(oPoint.X + CInt(buysellSize.Width) + 10, oPoint.Y)
                                        e.Graphics.DrawString(msNetFmt, Font, oBrush, oPoint)
                                End Select
                                ' This runs only when the Net row is painted, so OnMouseDown and
                                ' OnMouseUp test the position from the latest paint.
                                mrectNetClick = New RectangleF(oPoint, oSizeF)
                            End Using

                        ' Buys and Sells are plain counts drawn in the theme's buy and sell order
                        ' colours. Their colour does not depend on the value.
                        Case AccountPositionItemType.Buys
                            e.Graphics.DrawString(oItem.Label, Me.Font, oFontColor, New Point(liX, liY + liScrollbarOffset))
                            Dim oColor As Color = APIPlus.Theme.Instance.Styles.BuyOrderDisplay.FontColor
                            Using oBrush As New SolidBrush(oColor)
                                e.Graphics.DrawString(miBuys.ToString, Font, oBrush, New Point(liX + liLargestXOffset, liY + liScrollbarOffset))
                            End Using
                        Case AccountPositionItemType.Sells
                            e.Graphics.DrawString(oItem.Label, Me.Font, oFontColor, New Point(liX, liY + liScrollbarOffset))
                            Dim oColor As Color = APIPlus.Theme.Instance.Styles.SellOrderDisplay.FontColor
                            Using oBrush As New SolidBrush(oColor)
                                e.Graphics.DrawString(miSells.ToString, Font, oBrush, New Point(liX + liLargestXOffset, liY + liScrollbarOffset))
                            End Using

                        Case AccountPositionItemType.PL
                            e.Graphics.DrawString(oItem.Label, Me.Font, oFontColor, New Point(liX, liY + liScrollbarOffset))
                            ' The three profit rows share one pattern: the colour comes from
                            ' GetPNZColor of the value, and the number is formatted with the
                            ' current price format string.
                            Dim oColor As Color = GetPNZColor(mdblPL)
                            Using oBrush As New SolidBrush(oColor)
                                e.Graphics.DrawString(String.Format(mstrPriceFormat, mdblPL), Me.Font, oBrush, New Point(liX + liLargestXOffset, liY + liScrollbarOffset))
                            End Using

                        Case AccountPositionItemType.RPL
                            e.Graphics.DrawString(oItem.Label, Me.Font, oFontColor, New Point(liX, liY + liScrollbarOffset))
                            Dim oColor As Color = GetPNZColor(mdblRPL)
                            Using oBrush As New SolidBrush(oColor)
                                e.Graphics.DrawString(String.Format(mstrPriceFormat, mdblRPL), Me.Font, oBrush, New Point(liX + liLargestXOffset, liY + liScrollbarOffset))
                            End Using

                        Case AccountPositionItemType.UPL
                            e.Graphics.DrawString(oItem.Label, Me.Font, oFontColor, New Point(liX, liY + liScrollbarOffset))
                            Dim oColor As Color = GetPNZColor(mdblUPL)
                            Using oBrush As New SolidBrush(oColor)
                                e.Graphics.DrawString(String.Format(mstrPriceFormat, mdblUPL), Me.Font, oBrush, New Point(liX + liLargestXOffset, liY + liScrollbarOffset))
                            End Using
                    End Select

                    ' A type with no case here, such as AVG, still takes up a row of blank space.
                    liScrollbarOffset += liLineHeight
                Next

                ' The scrollbars are painted after the rows so that they sit on top of the
                ' content.
                PaintScrollbars(e.Graphics, oCache)
            End Using
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' A press anywhere else clears the flag, so a drag that starts outside the net number cannot
    ''' raise the click.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        Try
            If Me.mrectNetClick.Contains(e.Location) Then
                Me.mblnNetMouseDown = True
            Else
                Me.mblnNetMouseDown = False
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Event NetVolumeClick()

    ''' <summary>
    ''' The event fires only when the release is inside the current net rectangle after a press that
    ''' was also inside it.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        Try
            If Me.mrectNetClick.Contains(e.Location) AndAlso mblnNetMouseDown Then
                RaiseEvent NetVolumeClick()
            End If

            ' The flag is cleared on every release, so each click needs a new press.
            mblnNetMouseDown = False
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' SettingType is treated as bit flags. A Display, Global or Contract_Global bit each leads to
    ''' one PositionUpdate, and any other flag alone leaves the display as it is.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        Dim blnUpdate As Boolean

        ' Only a Display change reloads the price format. It takes effect on the repaint that
        ' PositionUpdate requests.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
            If mstrPriceFormat <> Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString Then
                mstrPriceFormat = Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString
            End If
            blnUpdate = True
        End If
        If (SettingType And Settings.DefaultSettings.SettingType.Global) = Settings.DefaultSettings.SettingType.Global Then
            blnUpdate = True
        End If
        If (SettingType And Settings.DefaultSettings.SettingType.Contract_Global) = Settings.DefaultSettings.SettingType.Contract_Global Then
            blnUpdate = True
        End If
        If blnUpdate Then PositionUpdate()
    End Sub

    ''' <summary>
    ''' Every row is first reset to its default through the setters, and then only attributes
    ''' present on the node override them. A node with no attributes therefore gives Net and UPL, in
    ''' that order.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        Try
            ' The order of these calls sets the initial row order, because the setters append. Net
            ' is appended before UPL, and any attribute below that turns on a row appends it after
            ' those two.
            ShowBuys = False
            ShowSells = False
            ShowNet = True
            ShowPL = False
            ShowUPL = True
            ShowRPL = False
            If poNode IsNot Nothing Then
                If poNode.Attributes IsNot Nothing Then
                    ' Unknown attribute names are ignored. A value CBool cannot convert throws,
                    ' ends the loop and leaves the rows already set in place.
                    For Each attr As XmlAttribute In poNode.Attributes
                        Select Case attr.Name
                            Case DEF_APBuys_Name
                                ShowBuys = CBool(GetAttribute(poNode, DEF_APBuys_Name, CStr(DEF_APBuys_Value)))
                            Case DEF_APNet_Name
                                ShowNet = CBool(GetAttribute(poNode, DEF_APNet_Name, CStr(DEF_APNet_Value)))
                            Case DEF_APPL_Name
                                ShowPL = CBool(GetAttribute(poNode, DEF_APPL_Name, CStr(DEF_APPL_Value)))
                            Case DEF_APRPL_Name
                                ShowRPL = CBool(GetAttribute(poNode, DEF_APRPL_Name, CStr(DEF_APRPL_Value)))
                            Case DEF_APSells_Name
                                ShowSells = CBool(GetAttribute(poNode, DEF_APSells_Name, CStr(DEF_APSells_Value)))
                            Case DEF_APUPL_Name
                                ShowUPL = CBool(GetAttribute(poNode, DEF_APUPL_Name, CStr(DEF_APUPL_Value)))
                        End Select
                    Next
                End If

                ' This writes the field directly, bypassing the VolumeFormat setter and its
                ' refresh. A missing VolFMT falls back to NetOnly.
                meVolumeFormat = CType(CInt(GetAttribute(poNode, "VolFMT", CStr(CInt(VolumeFormatType.NetOnly)))), VolumeFormatType)
            End If
        Catch ex As Exception
            Trace.WriteLine("AccountPosition2::LoadSettings Error: " & ex.ToString, "Error")
        End Try
        ' This sits outside the Try, so it runs even after a failed load. It reloads the price
        ' format and pulls fresh figures.
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)
    End Sub

    ''' <summary>
    ''' Only values that differ from the defaults restored at the start of LoadSettings are written,
    ''' so an absent attribute loads back as its default.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        Try
            ' CStr of a Boolean gives the text that CBool in LoadSettings reads back.
            If ShowNet = False Then SaveAttribute(poNode, DEF_APNet_Name, CStr(ShowNet))
            If ShowPL = True Then SaveAttribute(poNode, DEF_APPL_Name, CStr(ShowPL))
            If ShowUPL = False Then SaveAttribute(poNode, DEF_APUPL_Name, CStr(ShowUPL))
            If ShowRPL = True Then SaveAttribute(poNode, DEF_APRPL_Name, CStr(ShowRPL))
            If ShowBuys = True Then SaveAttribute(poNode, DEF_APBuys_Name, CStr(ShowBuys))
            If ShowSells = True Then SaveAttribute(poNode, DEF_APSells_Name, CStr(ShowSells))
            If VolumeFormat <> VolumeFormatType.NetOnly Then SaveAttribute(poNode, "VolFMT", CStr(CInt(VolumeFormat)))
        Catch ex As Exception
            Trace.WriteLine("AccountPosition2::SaveSettings Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The figures are copied into fields here, so OnPaint never touches the position object. A
    ''' disposed control is skipped entirely.
    ''' </summary>
    Private Sub PositionUpdate()

        If Not IsDisposed Then
            Try
                ' Before Init, or while the position is incomplete, the old field values are kept
                ' but the control is still invalidated.
                If IsLoaded Then
                    Dim oPD As APIPlus.PositionDisplay
                    ' AvgDayFill selects the Day figures, matching the Day prefix that Label adds
                    ' in the same mode. Every other setting uses the full position figures.
                    Select Case GlobalCore.Settings.ContractSettings.AveragePriceDisplay
                        Case Settings.DefaultSettings.AveragePriceDisplay.AvgDayFill
                            oPD = moContractPosition.Position.Display
                            miNet = oPD.DayNet
                            msNetFmt = oPD.DayNetFormatted
                            mdblRPL = oPD.DayRPL
                            mdblPL = oPD.DayPL
                            mdblUPL = oPD.DayUPL
                            miBuys = oPD.DayBuys
                            miSells = oPD.DaySells
                            oPD = Nothing


                        Case Else
                            oPD = moContractPosition.Position.Display
                            miNet = oPD.Net
                            msNetFmt = oPD.NetFormatted
                            mdblRPL = oPD.RPL
                            mdblPL = oPD.PL
                            mdblUPL = oPD.UPL
                            miBuys = oPD.Buys
                            miSells = oPD.Sells
                            oPD = Nothing
                    End Select
                End If
                Invalidate()
            Catch ex As Exception
                Trace.WriteLine("AccountPosition2::PositionUpdate Error: " & ex.ToString, "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each of the five position events below does the same thing: it calls PositionUpdate through
    ''' GUIInvoke.
    ''' </summary>
    Private Sub moContractPosition_PositionUpdate() Handles moContractPosition.PositionUpdate
        GUIInvoke(Me, AddressOf PositionUpdate, Nothing, False)
    End Sub

    Private Sub moContractPosition_AccountChanged() Handles moContractPosition.AccountChanged
        GUIInvoke(Me, AddressOf PositionUpdate, Nothing, False)
    End Sub

    Private Sub moContractPosition_PositionComplete() Handles moContractPosition.PositionComplete
        GUIInvoke(Me, AddressOf PositionUpdate, Nothing, False)
    End Sub

    Private Sub moContractPosition_MarketChanged(poCenterPrice As Nullable(Of Price)) Handles moContractPosition.MarketChanged
        GUIInvoke(Me, AddressOf PositionUpdate, Nothing, False)
    End Sub

    Private Sub moContractPosition_Loaded() Handles moContractPosition.Loaded
        GUIInvoke(Me, AddressOf PositionUpdate, Nothing, False)
    End Sub


    ''' <summary>
    ''' Horizontal scrolling moves one pixel per line and zero per page, because SuggestedWidth is
    ''' zero.
    ''' </summary>
    Protected Overrides Function GetHScrollLineDelta(direction As Scroll.ScrollDirection) As Integer
        Return 1
    End Function

    Protected Overrides Function GetHScrollPageDelta(direction As Scroll.ScrollDirection) As Integer
        Return SuggestedWidth
    End Function

    ''' <summary>
    ''' One line is the height of a single measured "B" in the current font. The lines argument does
    ''' not change the result.
    ''' </summary>
    Protected Overrides Function GetVScrollLineDelta(direction As Scroll.ScrollDirection, lines As Integer) As Integer
        Const Text_Measure As String = "B"
        Using oG As Graphics = CreateGraphics()
            Using oSF As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)
                Using oFontColor As New SolidBrush(APIPlus.Theme.Instance.Styles.FlatStyleDisplay.FontColor)
                    oSF.Trimming = StringTrimming.None
                    oSF.LineAlignment = StringAlignment.Center
                    oSF.Alignment = StringAlignment.Center
                    Dim oLabelSize As SizeF = oG.MeasureString(Text_Measure, Font, 1000, oSF)
                    Return CInt(oLabelSize.Height)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A vertical page is the whole content height, so a page step covers everything the control
    ''' paints.
    ''' </summary>
    Protected Overrides Function GetVScrollPageDelta(direction As Scroll.ScrollDirection) As Integer
        Return SuggestedHeight
    End Function

    ''' <summary>
    ''' OnPaint reads VerticalScrollPosition, so a repaint is enough to show the new position.
    ''' </summary>
    Protected Overrides Sub OnScrollPositionUpdated()
        Invalidate()
    End Sub

    Protected Overrides Sub OnScrollAnimationUpdate()
    End Sub

    ''' <summary>
    ''' The whole client area scrolls, and no region is kept fixed.
    ''' </summary>
    Protected Overrides ReadOnly Property ScrollableRectangle As Rectangle
        Get
            Return ClientRectangle
        End Get
    End Property

    Protected Overrides ReadOnly Property ContentWidth As Integer
        Get
            Return SuggestedWidth
        End Get
    End Property

    ''' <summary>
    ''' This comes from the sum kept by UpdateScrollbar. It stays stale until a Show setter or a
    ''' font change runs UpdateScrollbar again.
    ''' </summary>
    Protected Overrides ReadOnly Property ContentHeight As Integer
        Get
            Return SuggestedHeight
        End Get
    End Property
End Class
