' Shows a borderless, top-most popup list under a parent control, with one themed button per
' visible row and a scroll bar that pages through a DropDownItemList. The constructor records the
' settings, builds at most piDisplayCount buttons, scrolls so the current item sits at the top,
' and fills the buttons. DisplayItems refills those same buttons from the scroll position whenever
' vsHor moves. OnLoad sizes the form to the widest item text and places it next to the parent. A
' button click closes the popup and then selects or unselects through the DropDownItem the button
' carries in its Tag.
Imports gw = System.Drawing
Imports gwf = System.Windows.Forms

Imports System.Drawing
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus

Partial Friend Class frmDropDownTab
    Inherits Form

#Region "Fields"
    Private moDropDownItemList As DropDownItemList
    ''' <summary>
    ''' When True, row 0 is a synthetic "uncheck" entry and every real item shifts down one row.
    ''' </summary>
    Private mblnUncheckItem As Boolean
    Private mstrUncheckItemText As String = "(All)"
    ''' <summary>
    ''' Set only while row 0 is on screen, so OnBBClick can tell the synthetic entry apart by
    ''' reference.
    ''' </summary>
    Private moUncheckItem As DropDownItem
    Private moCurrentDropDownItem As DropDownItem
    Private mbShowImages As Boolean = False
    Private meTextAlign As ContentAlignment

    ''' <summary>
    ''' Total rows, including the uncheck row; miDisplayCount is how many buttons exist.
    ''' </summary>
    Private miItemCount As Integer
    Private miDisplayCount As Integer
    Private moParentLoc As Point
    Private moParentSize As Size
#End Region

    Public Sub New(ByVal poParentLoc As Point, _
                   ByVal poParentSize As Size, _
                   ByVal poDropDownItemList As DropDownItemList, _
                   ByVal poCurrentDropDownItem As DropDownItem, _
                   Optional ByVal poTextAlign As ContentAlignment = ContentAlignment.MiddleCenter, _
                   Optional ByVal pblnUncheckItem As Boolean = False, _
                   Optional ByVal pstrUncheckItemText As String = "(All)", _
                   Optional ByVal pbShowImages As Boolean = False, _
                   Optional ByVal piDisplayCount As Integer = 8)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        'set dimensions
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(144, 273)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BetterPopup"
        Me.TopMost = True
        Me.SuspendLayout()
        'start pos and size same as ctrl
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.Text = ""

        moParentLoc = poParentLoc
        moParentSize = poParentSize

        'get count
        miDisplayCount = piDisplayCount

        mblnUncheckItem = pblnUncheckItem
        meTextAlign = poTextAlign
        mstrUncheckItemText = pstrUncheckItemText
        mbShowImages = pbShowImages
        moCurrentDropDownItem = poCurrentDropDownItem

        ' CInt(True) is -1 in VB, so Math.Abs turns the flag into 0 or 1 extra rows.
        miItemCount = poDropDownItemList.Count + Math.Abs(CInt(mblnUncheckItem))

        Dim loBetterLabel As BetterButton2

        With vsHor
            .Minimum = 0
            ' With LargeChange equal to the display count, the highest reachable Value is Maximum
            ' - LargeChange + 1 = miItemCount - miDisplayCount, so the last page fills every
            ' button.
            .LargeChange = miDisplayCount
            .SmallChange = 1
            If miItemCount > miDisplayCount Then
                .Maximum = miItemCount - 1
                .Width = SystemInformation.VerticalScrollBarWidth
            Else
                ' With everything fitting, a zero-width bar hides scrolling and also adds no width
                ' in OnLoad.
                .Maximum = 0
                .Width = 0
            End If
        End With

        If Not poDropDownItemList Is Nothing Then
            moDropDownItemList = poDropDownItemList

            ' Only one page of buttons is made; scrolling reuses them and never adds controls.
            For liIdx As Integer = 0 To Math.Min(miItemCount - 1, miDisplayCount - 1)
                loBetterLabel = New BetterButton2
                With loBetterLabel
                    .Name = liIdx.ToString
                    ' Each row takes the parent control's height, so OnLoad can size the form from
                    ' button count times height.
                    .Height = poParentSize.Height
                    .Dock = DockStyle.Top
                    .TextAlign = poTextAlign
                End With

                AddHandler loBetterLabel.Click, AddressOf OnBBClick
                pnlContainer.Controls.Add(loBetterLabel)
            Next


            'Set current item to top of view list
            Try
                Dim miIdx As Integer = -1
                For liIdx As Integer = 0 To poDropDownItemList.Count - 1
                    If poDropDownItemList(liIdx) Is poCurrentDropDownItem Then
                        miIdx = liIdx
                        Exit For
                    End If
                Next


                ' Clamps the current item's row so the view never runs past the end. Example: 20
                ' items plus the uncheck row, 8 shown, current at index 15 gives min(16, 21 - 8) =
                ' 13, showing rows 13 to 20.
                If miIdx >= 0 Then vsHor.Value = Math.Max(0, Math.Min(miIdx + Math.Abs(CInt(mblnUncheckItem)), poDropDownItemList.Count + Math.Abs(CInt(mblnUncheckItem)) - miDisplayCount))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            DisplayItems()
        End If

        Me.ResumeLayout(False)

    End Sub

    Private Sub DisplayItems()
        ' Cleared first so a stale synthetic item from an earlier page can never match a click.
        moUncheckItem = Nothing

        ' the items are populated in reverse order - close but not quite right for single screen scroll
        Dim loItem As DropDownItem
        Dim loBetterLabel As BetterButton2
        Dim miCount As Integer

        ' Walks the visible window; the upper bound stops at the last row when fewer than a full
        ' page remain.
        For liIdx As Integer = vsHor.Value To Math.Min(vsHor.Value + miDisplayCount, miItemCount) - 1

            If mblnUncheckItem Then
                If liIdx = 0 Then

                    ' Builds a new synthetic item on every refresh, which is why it is matched
                    ' through moUncheckItem, not by comparing to a stored item.
                    loItem = New DropDownItem("", "", mstrUncheckItemText)
                    moUncheckItem = loItem
                Else
                    loItem = moDropDownItemList(liIdx - 1)
                End If
            Else
                loItem = moDropDownItemList(liIdx)
            End If

            ' Docked-top controls are laid out from the end of the collection, so the last one
            ' added sits at the top; counting back from the end maps the first visible row to the
            ' top button.
            loBetterLabel = pnlContainer.Controls(pnlContainer.Controls.Count - 1 - miCount)

            If Not loItem Is Nothing AndAlso Not loBetterLabel Is Nothing Then

                With loBetterLabel
                    .Text = loItem.TextDropdown
                    .TextAlign = meTextAlign
                    .OverrideGlobalFlatStyle = True
                    ' The Tag is the only link from a button back to its item, used by OnBBClick.
                    .Tag = loItem

                    .Enabled = loItem.Enabled
                    .BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                    .ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                    .MouseOverBackcolor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                    .MouseDownBackcolor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                    .BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor

                    If loItem Is moCurrentDropDownItem Then
                        ' The current item gets a shade of the normal display back color so it
                        ' stands out from the other rows.
                        .BackColor = T4Controls.Util.Drawing.GetHighlightBackColor(Theme.Instance.Styles.FlatStyleDisplay.BackColor, 30)
                    End If

                    If mbShowImages Then
                        .ImageResource = loItem.ImageResource
                        .BackgroundImageLayout = loItem.ImageLayout
                        .ImageAlign = ContentAlignment.MiddleLeft
                        .TextImageRelation = TextImageRelation.ImageBeforeText
                    End If

                End With
            End If

            ' Counts buttons filled, independent of liIdx, which starts at the scroll offset.
            miCount += 1
        Next

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        Dim liHeightCtrl As Integer = 5
        Dim liWidthCtrl As Integer = 5
        Dim loDesktopLoc As Point

        If pnlContainer.Controls.Count > 0 Then
            ' Height assumes every button shares the first one's height, as set in the
            ' constructor.
            liHeightCtrl = pnlContainer.Controls.Count * pnlContainer.Controls(0).Height

            Using g As Graphics = Me.CreateGraphics

                If mblnUncheckItem Then liWidthCtrl = Math.Max(liWidthCtrl, CInt(g.MeasureString(mstrUncheckItemText, Me.Font).Width))

                Dim loItem As DropDownItem
                ' Width is measured over all items, not only the visible page, so the popup width
                ' stays fixed while scrolling.
                For liIdx As Integer = 0 To moDropDownItemList.Count - 1
                    loItem = moDropDownItemList(liIdx)
                    If mbShowImages AndAlso Not loItem.GetThemeImage Is Nothing Then
                        liWidthCtrl = Math.Max(liWidthCtrl, loItem.Width + CInt(g.MeasureString(loItem.TextDropdown, Me.Font).Width))
                    Else
                        liWidthCtrl = Math.Max(liWidthCtrl, CInt(g.MeasureString(loItem.TextDropdown, Me.Font).Width))
                    End If
                Next

            End Using

        End If

        liWidthCtrl = liWidthCtrl + vsHor.Width
        ' The added 15 and 2 pixels leave room around the buttons beyond the measured text.
        Me.Size = New System.Drawing.Size(liWidthCtrl + 15, liHeightCtrl + 2)

        'Get blanket coords, correct them for this ctrl then set
        loDesktopLoc = Util.GetPopupDesktopLocation(moParentLoc, moParentSize, Me)
        Me.SetDesktopLocation(loDesktopLoc.X, loDesktopLoc.Y)

    End Sub

#Region " Event procesing "

    Private Sub OnBBClick(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim loCtrl As BetterButton2 = DirectCast(sender, BetterButton2)
        Dim loItem As DropDownItem = CType(loCtrl.Tag, DropDownItem)

        ' The popup closes before the selection runs, so work triggered by SelectItem happens with
        ' the list already gone.
        Me.Close()

        ' The uncheck row clears the current item only when it is parent-checked; otherwise the
        ' clicked item, including the synthetic one, is selected.
        If loItem Is moUncheckItem AndAlso Not moCurrentDropDownItem Is Nothing AndAlso moCurrentDropDownItem.ParentChecked Then
            moCurrentDropDownItem.SelectItem(False)
        Else
            loItem.SelectItem(True)
        End If

    End Sub

#End Region
    Private Sub vsHor_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles vsHor.ValueChanged
        ' Refilling the existing buttons is all scrolling needs, since their count never changes.
        DisplayItems()
    End Sub
End Class
