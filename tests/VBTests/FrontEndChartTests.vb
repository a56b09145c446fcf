Imports System.IO
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.ChartData
Imports DALLEDEX.T4Chart.ChartData.DataInspection
Imports DALLEDEX.T4Chart.MarketData.Dummy
Imports DALLEDEX.T4Chart.Scripting
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end): the chart window's Chart control and its data window.
''' </summary>
Public Class FrontEndChartTests

    Private Const ES As String = "XCME_Eq ES (M27)"

    ''' <summary>
    ''' The data window lists the chart's bars, writes prices as prices, ticks or cash, and exports
    ''' what it shows.
    ''' </summary>
    <Fact>
    Public Sub ChartData_ListsTheBarsInEachPriceFormAndExportsThem()
        ' On the session's UI thread: a second thread drawing text beside it can corrupt libgdiplus's heap.
        FrontEndSession.OnUi(Sub()
                                 Dim loMarket As New DummyMarket("XCME_DI", "Dummy Mar26", New DALLEDEX.Price(0.25D), 100, 50D)
                                 Using loForm As New Form With {.Width = 800, .Height = 500}
                                     Dim loChart As New TradeChart With {.Dock = DockStyle.Fill}
                                     loForm.Controls.Add(loChart)
                                     loForm.Show()
                                     loChart.BarInterval = New BarInterval(ChartType.Bar, ChartInterval.Minute, 30, 0D)
                                     loChart.LoadChart(loMarket)

                                     Dim loGrid As New DALLEDEX.T4Grid.T4Grid
                                     Dim loController As DataInspectionGridController = loChart.GetDataInspectionGridController(loGrid)
                                     ' The dummy market's history arrives on a pool thread and reaches the chart on its timer.
                                     Dim ldUntil As DateTime = DateTime.Now.AddSeconds(20)
                                     Do While DateTime.Now < ldUntil AndAlso loGrid.RowCount < 10
                                         Application.DoEvents()
                                         Threading.Thread.Sleep(50)
                                         loController.Refresh()
                                     Loop
                                     Assert.True(loGrid.RowCount >= 10, "rows: " & loGrid.RowCount)
                                     Assert.Equal(New String() {"Time", "Open", "High", "Low", "Close", "Volume"}, loGrid.Columns.Select(Function(c) c.Caption).ToArray())

                                     Dim lsClose As String = loGrid.Rows(0).GetCellDisplayValue("Close")
                                     Dim ldPrice As Double = loMarket.DisplayToPrice(lsClose)
                                     ' (The dummy market shows whole prices and values a point at one dollar.)
                                     loController.PriceFormat = DataGridPriceDisplayType.Ticks
                                     Assert.Equal(loMarket.PriceFromPrice(ldPrice).Increments, CInt(loGrid.Rows(0).GetCellDisplayValue("Close")))
                                     loController.PriceFormat = DataGridPriceDisplayType.Cash
                                     Dim lsCash As String = loGrid.Rows(0).GetCellDisplayValue("Close")
                                     Assert.NotEqual(lsClose, lsCash)
                                     Assert.Equal(loMarket.PriceToCash(ldPrice), Double.Parse(lsCash, Globalization.CultureInfo.InvariantCulture), 2)

                                     ' A .csv file is comma-separated with a header line; with no row selected, only the header.
                                     Dim lsFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
                                     Try
                                         loController.ExportToFile(lsFile, False)
                                         Dim lsLines() As String = File.ReadAllLines(lsFile)
                                         Assert.Equal("Time,Open,High,Low,Close,Volume", lsLines(0))
                                         Assert.Equal(loGrid.RowCount + 1, lsLines.Length)
                                         Assert.Equal(6, lsLines(1).Split(","c).Length)
                                         loController.ExportToFile(lsFile, True)
                                         Assert.Single(File.ReadAllLines(lsFile))
                                     Finally
                                         File.Delete(lsFile)
                                     End Try
                                     loForm.Close()
                                 End Using
                             End Sub)
    End Sub

    ''' <summary>
    ''' The Chart control keeps its order volume in the window's settings, in one ChartSettings
    ''' element however often it is saved, and refuses a volume below one.
    ''' </summary>
    <Fact>
    Public Sub Chart_KeepsItsOrderVolumeInTheWindowSettings()
        ' On the session's UI thread, as the program makes its controls: a second thread measuring text beside it can corrupt libgdiplus's heap.
        FrontEndSession.OnUi(Sub()
                                 Dim loDoc As New Xml.XmlDocument
                                 loDoc.AppendChild(loDoc.CreateElement("Window"))
                                 Using loChart As New ChartControls.Chart
                                     loChart.OrderVolume = 5
                                     loChart.OrderVolume = 0
                                     loChart.SaveSettings(loDoc.DocumentElement)
                                     loChart.SaveSettings(loDoc.DocumentElement)
                                 End Using
                                 Assert.Equal(1, loDoc.DocumentElement.SelectNodes("ChartSettings").Count)

                                 Using loRestored As New ChartControls.Chart
                                     loRestored.LoadSettings(loDoc.DocumentElement)
                                     Assert.Equal(5, loRestored.OrderVolume)
                                 End Using
                             End Sub)
    End Sub

    ''' <summary>
    ''' The chart window's menu puts the studies of its study list on the chart, an overlay over the bars and an
    ''' oscillator in a panel of its own, drawn on a scale of its own (RSI: 0 to 100 within its panel), and picks a
    ''' drawing tool that the next drag in the plot draws.
    ''' </summary>
    <Fact>
    Public Sub ChartWindow_MenuPutsStudiesAndDrawingToolsOnTheChart()
        Dim loChart As TradeChart = Nothing
        Dim loForm As Form = OpenChartWindow(loChart)
        Try
            OnUi(Sub()
                     MenuItem(loChart, "Add Study", "Overlay", "Simple Moving Average (SMA)").PerformClick()
                     MenuItem(loChart, "Add Study", "Oscillator", "Relative Strength Index (RSI)").PerformClick()
                     MenuItem(loChart, "Drawing Tools", "TrendLine").PerformClick()
                     Assert.Equal(ChartTool.TrendLine, loChart.ChartTool)
                     loChart.GetImage().Dispose()
                     Dim loMain As Object = Member(loChart, "mMainPanel")
                     Assert.Same(loMain, Member(StudyOf(loChart, "SMAStudy"), "Panel"))
                     Dim loPanel As Object = Member(StudyOf(loChart, "RSIStudy"), "Panel")
                     Assert.NotSame(loMain, loPanel)
                     Assert.True(loPanel.PlotRectangle.Top >= loMain.BoundingRectangle.Bottom, CStr(loPanel.PlotRectangle.ToString()))
                     For Each ldValue As Double In {0, 100}
                         Assert.InRange(CSng(loPanel.ValueScale.ValuePosition(ldValue)), CSng(loPanel.PlotRectangle.Top), CSng(loPanel.PlotRectangle.Bottom))
                     Next
                     DrawLine(loChart, loMain)
                     Assert.Equal("TrendLine", CType(loMain.GetUserObjects(), IEnumerable).Cast(Of Object).Single().GetType().Name)
                     Assert.Equal(ChartTool.Pointer, loChart.ChartTool)
                 End Sub)
        Finally
            OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' A chart window's studies, drawing and custom study come back with the window (as the workspace brings it back):
    ''' the moving average is computed at once (its restore, made before the market's bars were asked for, threw), follows
    ''' the new bars, and the trend line stays when the chart turns to Renko bars (it threw while they loaded) and when
    ''' the Renko chart comes back (the bars' type threw as it was put back).
    ''' </summary>
    <Fact>
    Public Sub ChartWindow_StudiesDrawingsAndCustomStudiesComeBackAndFollowTheBars()
        Dim loScript As Studies.Definitions.ScriptedStudyDefinition = ScriptRegistry.Instance.CreateScript(StudyType.Indicator, "Restored Study", "RS", "", "M = CLOSE - CLOSE[-1];", StudyCategory.Other)
        Dim loChart As TradeChart = Nothing
        Dim loForm As Form = OpenChartWindow(loChart)
        Dim loNode As Xml.XmlElement = New Xml.XmlDocument().CreateElement("Chart")
        Dim loErrors As New ErrorLines
        Try
            OnUi(Sub()
                     loChart.BarInterval = New BarInterval(ChartType.Bar, ChartInterval.Second, 1, 0D)
                     CallByName(Member(loChart.AddStudy("SMA"), "Study"), "Periods", CallType.Let, 2)
                     loChart.AddStudy("RSI")
                     loChart.AddStudy(loScript)
                     loChart.GetImage().Dispose()
                     loChart.ChartTool = ChartTool.TrendLine
                     DrawLine(loChart, Member(loChart, "mMainPanel"))
                     CType(loForm, frmCore).SaveSettings(loNode)
                     loForm.Close()
                 End Sub)

            Trace.Listeners.Add(loErrors)
            loForm = OpenWindow("frmChart", Sub() FrontEndSession.Core.NewChartWindow(loNode, Nothing, ""))
            loChart = OpenChart(loForm)
            Dim loSma As Object = OnUi(Function() StudyOf(loChart, "SMAStudy"))
            Assert.Equal(2, OnUi(Function() CInt(CallByName(loSma, "Periods", CallType.Get))))
            Assert.Equal(loScript.StudyID, OnUi(Function() CStr(CallByName(StudyOf(loChart, "CustomIndicator"), "ScriptID", CallType.Get))))
            OnUi(Function() StudyOf(loChart, "RSIStudy"))
            Dim liCount As Integer
            Assert.True(WaitFor(Function()
                                    liCount = CInt(loSma.Data.Count)
                                    Return liCount > 0
                                End Function, 30000), "no moving average")
            Assert.True(WaitFor(Function() CInt(loSma.Data.Count) > liCount, 30000), "the moving average did not follow the bars")

            OnUi(Sub()
                     CallByName(Member(loChart, "mPrimaryBars"), "BarType", CallType.Let, BarChartType.Renko)
                     loChart.GetImage().Dispose()
                     loNode.RemoveAll()
                     CType(loForm, frmCore).SaveSettings(loNode)
                     loForm.Close()
                 End Sub)
            ' (and the Renko chart comes back too)
            loForm = OpenWindow("frmChart", Sub() FrontEndSession.Core.NewChartWindow(loNode, Nothing, ""))
            loChart = OpenChart(loForm)
            OnUi(Sub() Assert.Equal("TrendLine", CType(Member(loChart, "mMainPanel").GetUserObjects(), IEnumerable).Cast(Of Object).Single().GetType().Name))
            Assert.Equal(ChartInterval.Renko, OnUi(Function() loChart.BarInterval.Interval))
            Assert.Empty(loErrors.Lines)
        Finally
            Trace.Listeners.Remove(loErrors)
            OnUi(Sub() loForm.Close())
            ScriptRegistry.Instance.RemoveScript(loScript)
        End Try
    End Sub

    ''' <summary>The chart library's errors traced while it listens.</summary>
    Private Class ErrorLines
        Inherits TraceListener

        Public ReadOnly Lines As New Concurrent.ConcurrentQueue(Of String)

        Public Overrides Sub Write(ByVal message As String)
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
            If category = "Error" AndAlso message.Contains("T4Chart") Then Lines.Enqueue(message)
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String)
        End Sub
    End Class

    ''' <summary>
    ''' A custom study typed in the script editor that the chart window's menu opens: a syntax error is reported there
    ''' and selected; a good script is drawn as a study of its own and kept with the shared settings, and the menu opens
    ''' the one editor of the saved script again, whose change the chart's study follows.
    ''' </summary>
    <Fact>
    Public Sub ChartWindow_CustomStudyFromTheScriptEditorIsDrawnAndKept()
        Dim loChart As TradeChart = Nothing
        Dim loForm As Form = OpenChartWindow(loChart)
        Dim loScript As Studies.Definitions.ScriptedStudyDefinition = Nothing
        ' (the shared settings bring back the scripts an earlier run kept: this test's script is the one the editor adds)
        Dim lasKept As String() = ScriptRegistry.Instance.AllScripts.Select(Function(d) d.StudyID).ToArray()
        Try
            Dim loEditor As Form = OpenWindow("ScriptEditor", Sub() MenuItem(loChart, "Custom Studies", "New Custom Study...").PerformClick())
            Dim loText As TextBox = Find(Of TextBox)(loEditor, "txtScript")
            Dim loErrors As ListBox = Find(Of ListBox)(loEditor, "lstErrors")
            OnUi(Sub()
                     Find(Of TextBox)(loEditor, "txtName").Text = "Editor Study"
                     loText.Text = "M = CLOSE - (CLOSE[-1] + ;"
                     Find(Of Button)(loEditor, "btnOK").PerformClick()
                     Assert.NotEmpty(loErrors.Items)
                     Assert.Equal(loText.Text.IndexOf(";"c), loText.SelectionStart)
                     Assert.False(loEditor.IsDisposed)
                     Assert.Equal(1, loChart.Studies.Count)

                     loText.Text = "M = CLOSE - CLOSE[-1];" & vbCrLf & "PLOT_LINE(M);"
                     Find(Of Button)(loEditor, "btnOK").PerformClick()
                     Assert.Empty(loErrors.Items)
                     Assert.True(loEditor.IsDisposed)
                 End Sub)
            loScript = ScriptRegistry.Instance.AllScripts.Single(Function(d) Not lasKept.Contains(d.StudyID))
            Assert.StartsWith("Editor Study", loScript.StudyName)
            Dim loStudy As Object = OnUi(Function() StudyOf(loChart, "CustomIndicator"))
            Assert.True(WaitFor(Function() CInt(loStudy.Data.Count) > 0, 30000), "the custom study computed nothing")
            Dim loShared As Xml.XmlDocument = OnUi(Function() CType(CType(Member(FrontEndSession.Core, "CreateSharedUserSettings"), Reflection.MethodInfo).Invoke(FrontEndSession.Core, Nothing), Xml.XmlDocument))
            Assert.Contains("CLOSE[-1]", loShared.SelectSingleNode("//ChartScripts/Script[@id='" & loScript.StudyID & "']").InnerText)

            loEditor = OpenWindow("ScriptEditor", Sub() MenuItem(loChart, "Custom Studies", loScript.StudyName).PerformClick())
            Assert.Equal(loScript.Script, OnUi(Function() Find(Of TextBox)(loEditor, "txtScript").Text))
            OnUi(Sub()
                     MenuItem(loChart, "Custom Studies", loScript.StudyName).PerformClick()
                     Assert.Single(Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "ScriptEditor"))
                     ' a changed script is kept under a new id: the study on the chart follows it, another is added
                     Find(Of TextBox)(loEditor, "txtScript").Text = "M = CLOSE - CLOSE[-2];"
                     Find(Of Button)(loEditor, "btnOK").PerformClick()
                 End Sub)
            loScript = ScriptRegistry.Instance.AllScripts.Single(Function(d) Not lasKept.Contains(d.StudyID))
            Dim lfIDs As Func(Of String()) = Function() OnUi(Function() loChart.Studies.Cast(Of MarketStudy).Select(Function(m) Member(m, "Study")).
                                                                  Where(Function(t) t.GetType().Name = "CustomIndicator").Select(Function(t) CStr(t.ScriptID)).ToArray())
            ' The study on the chart takes the new script as the registry tells it of the change.
            WaitFor(Function() lfIDs().All(Function(i) i = loScript.StudyID))
            Assert.Equal({loScript.StudyID, loScript.StudyID}, lfIDs())
        Finally
            OnUi(Sub() loForm.Close())
            If loScript IsNot Nothing Then ScriptRegistry.Instance.RemoveScript(loScript)
        End Try
    End Sub

    ''' <summary>
    ''' The chart window's tools offer Print and Copy to Clipboard, and Copy reaches the window's copy of the chart's
    ''' picture (Print is not clicked: it asks for a printer).
    ''' </summary>
    <Fact>
    Public Sub ChartWindow_ToolsOfferPrintAndCopy()
        Dim loChart As TradeChart = Nothing
        Dim loForm As Form = OpenChartWindow(loChart)
        Try
            Dim loCopied As Boolean
            OnUi(Sub()
                     Dim loTab As ContractTab = Find(Of ContractTab)(loForm, "CT")
                     Dim loTools As ToolStripDropDownButton = CType(Member(loTab, "ddTools"), ToolStripDropDownButton)
                     Assert.True(loTools.Visible)
                     Dim loItems = loTools.DropDownItems.Cast(Of ToolStripItem).ToDictionary(Function(i) i.Text)
                     Assert.Contains("Print...", loItems.Keys)
                     AddHandler loTab.CopyToClipboard, Sub() loCopied = True
                     loItems("Copy to Clipboard").PerformClick()
                 End Sub)
            Assert.True(loCopied)
        Finally
            OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>A chart window opened on ES as the main window opens it, and its chart once that shows the market.</summary>
    Private Shared Function OpenChartWindow(ByRef poChart As TradeChart) As Form
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmChart", Sub() loCore.NewChartWindow(Nothing, loMarket.Contract, ES))
        poChart = OpenChart(loForm)
        Return loForm
    End Function

    ''' <summary>The chart of a chart window, once it shows its market.</summary>
    Private Shared Function OpenChart(ByVal poForm As Form) As TradeChart
        Dim loChart As TradeChart = Find(Of ChartControls.Chart)(poForm, "Chart").ChartControl
        Assert.True(WaitFor(Function() loChart.PrimaryMarket IsNot Nothing), "no market")
        Return loChart
    End Function

    ''' <summary>The item of the chart's menu at the path of texts, the menu filled as it is when it opens.</summary>
    Private Shared Function MenuItem(ByVal poChart As TradeChart, ByVal ParamArray pasPath() As String) As ToolStripMenuItem
        Raise(poChart.ContextMenuStrip, "OnOpening", New System.ComponentModel.CancelEventArgs)
        Dim loItems As ToolStripItemCollection = poChart.ContextMenuStrip.Items
        Dim loItem As ToolStripMenuItem = Nothing
        For Each lsText As String In pasPath
            loItem = loItems.OfType(Of ToolStripMenuItem).Single(Function(i) i.Text = lsText)
            loItems = loItem.DropDownItems
        Next
        Return loItem
    End Function

    ''' <summary>The chart's study of the class (most study classes are internal to the chart library).</summary>
    Private Shared Function StudyOf(ByVal poChart As TradeChart, ByVal psClass As String) As Object
        Return poChart.Studies.Cast(Of MarketStudy).Select(Function(s) Member(s, "Study")).Single(Function(s) s.GetType().Name = psClass)
    End Function

    ''' <summary>Drags the mouse across the panel's plot, as the user draws the chart's drawing tool.</summary>
    Private Shared Sub DrawLine(ByVal poChart As TradeChart, ByVal poPanel As Object)
        Dim loPlot As Drawing.RectangleF = CType(poPanel.PlotRectangle, Drawing.RectangleF)
        For Each loStep In {("OnMouseDown", 0.2F), ("OnMouseMove", 0.5F), ("OnMouseMove", 0.8F), ("OnMouseUp", 0.8F)}
            Dim loArgs As New MouseEventArgs(MouseButtons.Left, 1, CInt(loPlot.Left + loPlot.Width * loStep.Item2), CInt(loPlot.Top + loPlot.Height * loStep.Item2), 0)
            Raise(poChart, loStep.Item1, loArgs)
        Next
    End Sub

End Class
