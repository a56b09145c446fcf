Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.StackedGrid
Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end), account windows and tools: account board, firm board, account contract,
''' account activity, account report, alert manager, support, properties, user settings and account
''' groups, opened as the main window opens them, against the stand-in (user trader, accounts A1001
''' and A1002).
''' </summary>
Public Class FrontEndAccountTests

    Private Const ES As String = "XCME_Eq ES (M27)"

    ''' <summary>The ES Jun27 market, loaded.</summary>
    Private Shared Function GetES(ByVal poCore As Core) As Market
        Dim loLoader As MarketLoader = FrontEndSession.OnUi(Function() poCore.Host.MarketData.GetMarket("CME_Eq", "ES", ES, False))
        Assert.True(FrontEndSession.WaitFor(Function() loLoader.Complete AndAlso loLoader.Market IsNot Nothing), "ES not loaded")
        Return loLoader.Market
    End Function

    ''' <summary>Buys one ES Jun27 at the market in the account (the stand-in fills it from its book) and waits for the fill.</summary>
    Private Shared Function BuyOneES(ByVal poCore As Core, ByVal psAccountID As String) As Market
        Dim loMarket As Market = GetES(poCore)
        Dim loAccount As Account = poCore.Host.AccountData.Accounts(psAccountID)
        Dim liBuys As Integer = FrontEndSession.OnUi(Function() If(loAccount.Positions(loMarket) Is Nothing, 0, loAccount.Positions(loMarket).Buys))
        FrontEndSession.OnUi(Sub()
                                 Dim loSubmit As OrderSubmit = poCore.Host.AccountData.OrderSubmit(OrderSource.Unknown)
                                 loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Market, TimeType.Normal, 1)
                                 Assert.Equal(OrderSendResult.Success, loSubmit.Submit())
                             End Sub)
        Assert.True(FrontEndSession.WaitFor(Function() loAccount.Positions(loMarket) IsNot Nothing AndAlso loAccount.Positions(loMarket).Buys > liBuys), "no fill")
        Return loMarket
    End Function

    ''' <summary>The one open window of the class that the call opens (a window already open is closed first).</summary>
    Private Shared Function OpenWindow(ByVal psClassName As String, ByVal poOpen As Action) As Form
        For Each loOld As Form In FrontEndSession.OpenForms(psClassName)
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        FrontEndSession.OnUi(poOpen)
        Dim loForm As Form = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                loForm = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = psClassName AndAlso f.Visible)
                                                Return loForm IsNot Nothing
                                            End Function), psClassName & " not open")
        Return loForm
    End Function

    Private Shared Function Find(Of T As Control)(ByVal poParent As Control, ByVal psName As String) As T
        Return FrontEndSession.OnUi(Function() CType(poParent.Controls.Find(psName, True).First(), T))
    End Function

    ''' <summary>The rows of a stacked grid, every level, by row ID.</summary>
    Private Shared Function Rows(ByVal poGrid As StackedGridView) As Dictionary(Of String, StackedGridViewRow)
        Dim loRows As New Dictionary(Of String, StackedGridViewRow)
        Dim loAdd As Action(Of IEnumerable(Of StackedGridViewRow)) = Nothing
        loAdd = Sub(poRows)
                    For Each loRow As StackedGridViewRow In poRows
                        loRows(CStr(loRow.RowID)) = loRow
                        If loRow.ChildRows IsNot Nothing Then loAdd(loRow.ChildRows)
                    Next
                End Sub
        FrontEndSession.OnUi(Sub() loAdd(poGrid.GetRowSnapshot(False)))
        Return loRows
    End Function

    ''' <summary>
    ''' The account board lists the user's accounts with their balance; a fill in A1001 adds the
    ''' position under the account with its net and the buys.
    ''' </summary>
    <Fact>
    Public Sub AccountBoard_ListsTheAccountsAndTheirPositions()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = OpenWindow("frmAccountBoard2", Sub() loCore.NewAccountBoardWindow(Nothing, AccountBoard.Definitions.AccountViewType.All))
        Dim loGrid As StackedGridView = Find(Of StackedGridView)(loForm, "pgAccounts")
        Assert.True(FrontEndSession.WaitFor(Function() Rows(loGrid).ContainsKey("A1001") AndAlso Rows(loGrid).ContainsKey("A1002")), "accounts not listed")
        Dim loRow As StackedGridViewRow = Rows(loGrid)("A1001")
        Assert.Equal("SI-1001", loRow.RowData(AccountBoardGridDataAdapter.AccountDataIndex.AccountNumber))

        Dim loMarket As Market = BuyOneES(loCore, "A1001")
        Dim lsPosition As String = "A1001|" & loMarket.MarketID
        Dim loPosition As Position = loCore.Host.AccountData.Accounts("A1001").Positions(loMarket)
        Assert.True(FrontEndSession.WaitFor(Function() Rows(loGrid).ContainsKey(lsPosition) AndAlso
                                                CInt(Rows(loGrid)(lsPosition).RowData(AccountBoardGridDataAdapter.PositionDataIndex.PositionBuys)) = loPosition.Buys), "position not shown: " & String.Join(",", Rows(loGrid).Keys) & " " & loPosition.Buys)
        Assert.Equal(loPosition.Net, CInt(Rows(loGrid)(lsPosition).RowData(AccountBoardGridDataAdapter.PositionDataIndex.PositionNet)))
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

End Class
