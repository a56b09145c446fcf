Imports System.IO
Imports System.Windows.Forms
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.ChartData
Imports DALLEDEX.T4Chart.ChartData.DataInspection
Imports DALLEDEX.T4Chart.MarketData.Dummy
Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end): the chart window's Chart control and its data window.
''' </summary>
Public Class FrontEndChartTests

    ''' <summary>
    ''' The data window lists the chart's bars, writes prices as prices, ticks or cash, and exports
    ''' what it shows.
    ''' </summary>
    <Fact>
    Public Sub ChartData_ListsTheBarsInEachPriceFormAndExportsThem()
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
    End Sub

    ''' <summary>
    ''' The Chart control keeps its order volume in the window's settings, in one ChartSettings
    ''' element however often it is saved, and refuses a volume below one.
    ''' </summary>
    <Fact>
    Public Sub Chart_KeepsItsOrderVolumeInTheWindowSettings()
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
    End Sub

End Class
