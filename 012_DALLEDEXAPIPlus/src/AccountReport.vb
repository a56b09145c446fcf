''' <summary>
''' Manages position reports for a designated account
''' </summary>
Public Class AccountReport

    Private moHost As Host

    Public ReadOnly Property Account As Account
        Get
            Return moAccount
        End Get
    End Property

#Region "PositionReport"

    Public Event PositionReportUpdate(ByVal poAccountReport As AccountReport, ByVal poPositionReport As PositionReport)

    ''' <summary>
    ''' (read-only) Position report list for the account
    ''' </summary>
    Public ReadOnly Property PositionReports As PositionReportList
        Get
            Return moPositionReports
        End Get
    End Property
#End Region

#Region "TradeReport"
    Public Event TradeReportUpdate(ByVal poAccountReport As AccountReport, ByVal poPositionReport As PositionReport, ByVal poTradeReport As TradeReport)
#End Region

    ''' <summary>
    ''' Creates the report list before InitReport runs, because InitReport and CreatePositionReport
    ''' both read moPositionReports and moAccount.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poAccount As Account)

        moHost = poHost
        moAccount = poAccount

        moPositionReports = New PositionReportList(moHost)

        InitReport()

    End Sub

    ''' <summary>
    ''' Builds a report for each position the account holds, under the host write lock. The lock is
    ''' released in Finally, so it is freed even if enumeration throws. It runs again when the
    ''' account signals completion; positions that already have a report are skipped, so re-running
    ''' adds only reports for new markets.
    ''' </summary>
    Private Sub InitReport()

        moHost.EnterWriteLock("AccountReport::InitReport", -1)

        Try

            For Each loPosition As Position In moAccount.Positions
                CreatePositionReport(loPosition)
            Next

        Finally
            moHost.ExitLock("AccountReport::InitReport")
        End Try

    End Sub

    ''' <summary>
    ''' Reports are keyed by the position's market, so each market gets at most one report. A
    ''' failure is only traced and never reaches the caller. PositionReportUpdate is raised once,
    ''' for each report it adds.
    ''' </summary>
    Private Sub CreatePositionReport(ByVal poPosition As Position)

        Try
            If Not moPositionReports.Contains(poPosition.Market) Then
                Dim loPosRpt As New PositionReport(moHost, poPosition)
                moPositionReports.Add(loPosRpt)
                RaiseEvent PositionReportUpdate(Me, loPosRpt)
            End If
        Catch loEx As Exception
            Trace.WriteLine("AccountReport::CreatePositionReport Error creating position report: " & loEx.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below pick up completion and position changes
    ''' from the account.
    ''' </summary>
    Private WithEvents moAccount As Account

    Private Sub moAccount_AccountComplete(poAccount As Account) Handles moAccount.AccountComplete
        InitReport()
    End Sub

    ''' <summary>
    ''' Covers positions that appear after construction: a market seen for the first time gets its
    ''' report here.
    ''' </summary>
    Private Sub moAccount_PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position) Handles moAccount.PositionUpdate
        If Not moPositionReports.Contains(poPosition.Market) Then
            CreatePositionReport(poPosition)
        End If
    End Sub

    Private WithEvents moPositionReports As PositionReportList

    ''' <summary>
    ''' The list's events carry no account, so both handlers re-raise them with this AccountReport
    ''' as the first argument.
    ''' </summary>
    Private Sub moPositionReports_PositionReportUpdate(ByVal poPositionReport As PositionReport) Handles moPositionReports.PositionReportUpdate
        RaiseEvent PositionReportUpdate(Me, poPositionReport)
    End Sub

    Private Sub moPositionReports_TradeReportUpdate(ByVal poPositionReport As PositionReport, ByVal poTradeReport As TradeReport) Handles moPositionReports.TradeReportUpdate
        RaiseEvent TradeReportUpdate(Me, poPositionReport, poTradeReport)
    End Sub

End Class
