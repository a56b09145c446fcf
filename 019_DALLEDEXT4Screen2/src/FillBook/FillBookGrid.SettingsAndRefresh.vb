' Saves and applies the settings of a fills grid and rebuilds its rows. SaveSettings writes the
' grid layout, the display configuration and the toolbar filter and tool choices as attributes on
' an XML node. OnCoreSettingsChanged shows or hides the filter bar, reapplies fonts and report
' labels, and calls RefreshGrid when the average price calculation mode changes. Tool strip
' choices are sent to export or print by item name. RefreshGrid empties pgFills and refills it
' under the host read lock, building rows per position or per order according to meFillViewType.
Imports System.Xml
Imports system.drawing
Imports System.diagnostics
Imports DALLEDEX.ResourceManager
Imports DALLEDEX.T4Screen2.PerfGrid
Imports T4.MMF
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.OrderDialog
Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus.Settings
Imports DALLEDEX.T4Screen2.Analyze
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Spreader
Imports DALLEDEX.T4Grid.Blocks
Imports System.Resources
Imports DALLEDEX.T4Screen2.Settings.DefaultSettings
Imports DALLEDEX.T4Screen2.GridView

Namespace FillBook
Partial Public Class FillBookGrid
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings
#Region "Variables"
#End Region

#Region " Properties "

#End Region

#Region " Settings "
    Public Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements DALLEDEX.APIPlus.ISettings.SaveSettings
        Dim strVersion As String = GetAttribute(poNode, "Version", GlobalCore.Host.Settings.Version)

        pgFills.SaveSettings(poNode, False)

        T4Grid.Configuration.ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode)

        ' Saved only when there is more than one entry and one is selected. The value is
        ' "Name,flag", and CInt of a Boolean gives -1 for True and 0 for False, so a checked item
        ' saves as "Name,-1".
        If ddcbFirms.Count > 1 AndAlso ddcbFirms.DropDownItem IsNot Nothing Then
            SaveAttribute(poNode, "Firm", ddcbFirms.DropDownItem.Name + "," + CInt(ddcbFirms.Checked).ToString())
        End If

        If ddcbExchanges.Count > 1 AndAlso ddcbExchanges.DropDownItem IsNot Nothing Then
            SaveAttribute(poNode, "Exchange", ddcbExchanges.DropDownItem.Name + "," + CInt(ddcbExchanges.Checked).ToString())
        End If


        ' Written only when checked; a missing attribute means unchecked.
        If chkSelectedAccount.Checked Then
            SaveAttribute(poNode, "MyAct", "True")
        End If

        If tscbLock.Checked Then
            SaveAttribute(poNode, "ScrLk", "True")
        End If

        ' Any tool except Print is saved.
        If (tssbTools.Tag IsNot Nothing) Then
            If CStr(tssbTools.Tag) <> "Print" Then
                SaveAttribute(poNode, "Tool", CStr(tssbTools.Tag))
            End If
        End If

        ' Same "Name,flag" format as Firm and Exchange.
        If ddcbChk.Count > 1 AndAlso ddcbChk.DropDownItem IsNot Nothing Then
            SaveAttribute(poNode, "Chk", ddcbChk.DropDownItem.Name + "," + CInt(ddcbChk.Checked).ToString())
        End If

        If ddcbTradeChk.Count > 1 AndAlso ddcbTradeChk.DropDownItem IsNot Nothing Then
            SaveAttribute(poNode, "TradeChk", ddcbTradeChk.DropDownItem.Name + "," + CInt(ddcbTradeChk.Checked).ToString())
        End If
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As DefaultSettings.SettingType)
        ' SettingType is a set of flags, so each group is tested with a bitwise And and more than
        ' one branch can run in a single call.
        If (SettingType And DefaultSettings.SettingType.Fills_Global) = DefaultSettings.SettingType.Fills_Global Then
            ' The bar stays visible while either check dropdown is visible, even when
            ' ShowFilterBar is off.
            If GlobalCore.Settings.FillsSettings.ShowFilterBar OrElse ddcbChk.Visible OrElse ddcbTradeChk.Visible Then
                FlowLayoutPanel1.Visible = True
            Else
                ' Hiding the bar also unchecks the account, firm and exchange filters, so none of
                ' them is left checked while the bar is hidden.
                FlowLayoutPanel1.Visible = False
                If chkSelectedAccount.Checked Then
                    chkSelectedAccount.Checked = False
                End If

                If ddcbFirms.Count > 0 AndAlso ddcbFirms.Checked Then
                    ddcbFirms.Checked = False
                End If

                If ddcbExchanges.Count > 0 AndAlso ddcbExchanges.Checked Then
                    ddcbExchanges.Checked = False
                End If
            End If
        End If

        If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then

            ' Font Settings
            Dim font As New Font(ddTabs.Font.FontFamily, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
            ' All toolbar controls share this one Font instance. It keeps ddTabs' font family and
            ' takes its size and style from the tab display style.
            ddTabs.Font = font
            tssbTools.Font = font
            chkSelectedAccount.Font = font
            ddcbFirms.Font = font
            ddcbExchanges.Font = font
            FlowLayoutPanel1.Font = font
            ddcbChk.Font = font
            ddcbTradeChk.Font = font
            ddcbDay.Font = font

            ' TryCast yields Nothing when the "Reports" item is missing or is another type, and
            ' the label update is then skipped.
            Dim reportMenu As ToolStripBetterMenuItem = TryCast(tssbTools.DropDownItems("Reports"), ToolStripBetterMenuItem)
            If reportMenu IsNot Nothing Then
                reportMenu.Text = GlobalCore.Settings.ReportSettings.ReportViewerDisplay
                reportMenu.ToolTipText = GlobalCore.Settings.ReportSettings.ReportViewerDisplay
            End If
            mnuCreateReport.Text = GlobalCore.Settings.ReportSettings.ReportViewerDisplay

            APIPlus.ThemeController.ApplyThemeToTip(ttTips)
            pgFills.Refresh()
        End If

        ' This check runs for every SettingType. The new mode is cached before RefreshGrid, so the
        ' grid is rebuilt only when the mode has changed since the last call.
        If Not GlobalCore.Host.Settings.AvgPriceCalculation.Equals(meLastAvgPriceCalculation) Then
            meLastAvgPriceCalculation = GlobalCore.Host.Settings.AvgPriceCalculation
            RefreshGrid()
        End If
    End Sub

#End Region

    Protected Overrides Sub OnCoreAccountChanged()
        UpdateFillBook()
    End Sub

#Region " Tool Strip Buttons "

    ''' <summary>
    ''' Runs the action picked from the tools menu. The tab name is left empty when no tab is
    ''' selected. Exceptions are traced, not rethrown.
    ''' </summary>
    Private Sub ddbTools_Click(poDropDownItem As DropDownItem)
        Const METHOD_NAME As String = "ddbTools_Click"
        Try

            Dim strTabName As String = ""
            If ddTabs.DropDownItem IsNot Nothing Then
                strTabName = ddTabs.DropDownItem.TextUnChecked
            End If

            Dim strTabText As String = GetResourceString(Me.GetType(), "Fills")
            Select Case poDropDownItem.Name
                Case "PDF"
                    ' PDF export takes no tab name.
                    GridToPDF(pgFills, ParentForm, strTabText)
                    Return
                Case "Copy"
                    GridToClipboard(pgFills, ParentForm, strTabText, strTabName)
                Case "Excel"
                    OpenXMLUtil.GridToExcel(pgFills, ParentForm, strTabText, strTabName)
                ' The print dialog opens below the button. For bounds at (10,5) with height 20,
                ' the point is (10,25) before PointToScreen.
                Case "Print"
                    ' print
                    pgFills.PrintDialog(ParentForm, PointToScreen(New Point(tssbTools.Bounds.X, tssbTools.Bounds.Y + tssbTools.Bounds.Height)))
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, METHOD_NAME, "")
        End Try
    End Sub

    ''' <summary>
    ''' Choosing an item does the same as clicking it.
    ''' </summary>
    Private Sub ddbTools_ItemSelected(poDropDownItem As DropDownItem)
        ddbTools_Click(poDropDownItem)
    End Sub

#End Region

#Region " Refresh "

#End Region

    ''' <summary>
    ''' Returns without touching the grid when there is no Orderbook. mblnRefreshing is True for the
    ''' whole rebuild.
    ''' </summary>
    Private Sub RefreshGrid()
        Const METHOD_NAME As String = "RefreshGrid"
        Dim oArray As Object()

        If Orderbook Is Nothing Then
            Return
        End If

        mblnRefreshing = True
        pgFills.BeginUpdate()

        ' This name string must match the one passed to ExitLock in the Finally block.
        GlobalCore.Host.EnterReadLock("FillBookGrid::RefreshGrid", -1)
        Try
            ' Existing rows are removed and committed before the batch of new rows starts.
            pgFills.Rows.Clear()
            pgFills.CommitChanges()
            pgFills.BeginBatchUpdate()


            Dim alarr As List(Of Object())
            Select Case meFillViewType
                Case FillViewType.FillsByPriceGrpByPosition, FillViewType.FillsAndLegFillsByPriceGrpByPosition
                    ' Position views walk every account. moAccountSpecific limits the rows to one
                    ' account, and chkSelectedAccount limits them to the current account; both
                    ' filters apply together.
                    For Each oAccount As DALLEDEX.APIPlus.Account In GlobalCore.Accounts
                        If moAccountSpecific Is Nothing OrElse moAccountSpecific Is oAccount Then
                            If Not chkSelectedAccount.Checked OrElse oAccount Is GlobalCore.Account Then
                                For Each oPos As DALLEDEX.APIPlus.Position In oAccount.Positions
                                    ' The Boolean selects the view that includes leg fills.
                                    alarr = GetArraysByPriceFromPosition(oPos, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition)
                                    For Each oArray In alarr
                                        pgFills.AddRow(oArray)
                                    Next
                                Next
                            End If
                        End If
                    Next
                ' Order views walk Orderbook directly, so the account filters above do not apply
                ' here.
                Case FillViewType.FillsByPriceGrpByOrder, FillViewType.FillsAndLegFillsByPriceGrpByOrder
                    For Each oOrder As DALLEDEX.APIPlus.Order In Orderbook
                        alarr = GetArraysByPriceFromOrder(oOrder, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByOrder)
                        For Each oArray In alarr
                            pgFills.AddRow(oArray)
                        Next
                    Next
                ' Any other view type gets one row list per order.
                Case Else
                    For Each oOrder As DALLEDEX.APIPlus.Order In Orderbook
                        alarr = GetArraysFromOrder(oOrder)
                        For Each oArray In alarr
                            pgFills.AddRow(oArray)
                        Next
                    Next
            End Select
            pgFills.EndBatchUpdate()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, METHOD_NAME, "")
        Finally
            ' The Finally block releases the lock, ends the update and clears the flag, even when
            ' adding rows throws.
            GlobalCore.Host.ExitLock("FillBookGrid::RefreshGrid")
            pgFills.EndUpdate()
            mblnRefreshing = False
        End Try
    End Sub

End Class
End Namespace
