' Runs portfolio reports into a main grid and an exclusions grid. Load binds and empties both
' grids. Each Run method then disposes the current report, creates a new report of one kind,
' initializes it with those grids, the form config and an account, and runs it. Only one report is
' alive at a time, and hit-test lookups and CurrentReport go to it. Dispose releases it once.
Option Strict On

Imports System.ComponentModel
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Portfolio.Config
Imports DALLEDEX.T4Screen2.Portfolio.Reports

Namespace Portfolio

    Friend Class Analysis
        Implements IDisposable

#Region "-- IDisposable Support --"

        ''' <summary>
        ''' The flag is set before disposing, so a second call does nothing, and exceptions are
        ''' traced rather than thrown. A Run method called afterwards still creates and holds a new
        ''' report.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            Try
                If Not mblnIsDisposed Then
                    mblnIsDisposed = True
                    If moReport IsNot Nothing Then
                        moReport.Dispose()
                        moReport = Nothing
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region ' IDisposable Support 

#Region "-- Properties --"
        ''' <summary>
        ''' These grids are stored by Load and passed to every report's Init. They stay Nothing
        ''' until Load assigns them.
        ''' </summary>
        Dim moGrid As T4Grid.T4Grid
        Dim moGridExclusions As T4Grid.T4Grid
        ''' <summary>
        ''' The single live report. It is Nothing before the first Run call and after Dispose.
        ''' </summary>
        Dim moReport As ReportBase
        Dim mblnIsDisposed As Boolean
#End Region ' Properties 

#Region "-- Methods --"
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The null checks sit outside the Try, so a missing grid reaches the caller as an
        ''' exception. Failures while clearing are only traced, which can leave a grid partly
        ''' cleared.
        ''' </summary>
        Public Sub Load(ByVal grid As T4Grid.T4Grid, ByVal gridexclusions As T4Grid.T4Grid, config As AnalyzerFormConfig)
            If grid Is Nothing Then
                Throw New Exception("Analysis::Load Grid cannot be nothing.")
            End If

            If gridexclusions Is Nothing Then
                Throw New Exception("Analysis::Load GridExclusions cannot be nothing.")
            End If

            Try
                moGrid = grid
                ' Both rows and columns are removed, so nothing from an earlier layout remains
                ' before a report fills the grid.
                moGrid.ClearRows()
                moGrid.ClearColumns()

                moGridExclusions = gridexclusions
                moGridExclusions.ClearRows()
                moGridExclusions.ClearColumns()

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' The old report is disposed before the new one is initialized on the same grids.
        ''' Exceptions from Init or Run propagate, and the new report remains current even when Run
        ''' fails.
        ''' </summary>
        Public Sub RunTradeReport(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New TradeReport.TradeReport
            ' The final argument is False in every Run method here.
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub

        Public Sub RunAccountNetReport(ByVal config As AnalyzerFormConfig)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New AccountNetReport.AccountNetReport
            ' This report is given Nothing for the account. Every other Run method forwards the
            ' caller's account.
            moReport.Init(moGrid, moGridExclusions, config, Nothing, False)
            moReport.Run()
        End Sub

        Public Sub RunAccountInventoryReport(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New AccountInventoryReport.AccountInventoryReport
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub

        Public Sub RunVerticalNetGreekReport(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New VerticalGreekNetReport.VerticalGreekNetReport
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub


        Public Sub RunSlideReportMarket(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            ' This method creates a SlideReportMonth.
            moReport = New SlideReportMonth.SlideReportMonth
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub

        Public Sub RunSlideContractMonthReport(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New SlideReportContractMonth.SlideReportContractMonth
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub

        Public Sub RunSlideContractReport(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New SlideReportContract.SlideReportContract
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub
        Public Sub RunSlideNetReport(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New SlideReportNet.SlideReportNet
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub
        Public Sub RunSlideCombinedReport(ByVal config As AnalyzerFormConfig, ByVal poAccount As APIPlus.Account)
            If moReport IsNot Nothing Then
                moReport.Dispose()
                moReport = Nothing
            End If
            moReport = New SlideReportCombined.SlideReportCombined
            moReport.Init(moGrid, moGridExclusions, config, poAccount, False)
            moReport.Run()
        End Sub

        ''' <summary>
        ''' Delegates to the current report. Before any Run call, or after Dispose, moReport is
        ''' Nothing and the call throws NullReferenceException.
        ''' </summary>
        Function TryGetHitTestValues(Of T)(row As T4Grid.GridRow, column As GridColumn, name As String, ByRef value As T) As Boolean
            Return moReport.TryGetHitTestValue(Of T)(row, column, name, value)
        End Function

        ''' <summary>
        ''' Works like TryGetHitTestValues but calls the report's Ex variant, and it needs a current
        ''' report in the same way.
        ''' </summary>
        Function TryGetHitTestValuesEx(Of T)(row As T4Grid.GridRow, column As GridColumn, name As String, ByRef value As T) As Boolean
            Return moReport.TryGetHitTestValueEx(Of T)(row, column, name, value)
        End Function

        ''' <summary>
        ''' The returned object changes on every Run call, so a reference held across runs may point
        ''' to a disposed report.
        ''' </summary>
        ReadOnly Property CurrentReport As ReportBase
            Get
                Return moReport
            End Get
        End Property
#End Region ' Methods 

    End Class 'class Analysis

End Namespace 'Namespace T4.T4Screen2.Portfolio
