' Keeps an index of orders keyed by UniqueID and re-raises order, fill, performance and position
' events to its own listeners. Subclasses feed it through the protected helpers. Those that carry
' orders add them to the index before raising the event, so a handler can already find them
' through Item. The persistence region saves and restores the two check states of orders, trades
' and trade legs. It uses a comma-separated text file chosen in a dialog, and restores by matching
' lines back to orders by UniqueID and to trades by trade ID. The host's read lock guards the
' save.
Imports System.Windows.Forms
Imports System.IO

Public MustInherit Class Orderbook

    ''' <summary>
    ''' Only subclasses can construct a book. The host is stored as given. LoadChecked and
    ''' SaveChecked do nothing at all if it is Nothing, and SaveChecked uses it for locking.
    ''' </summary>
    Protected Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    Public Event OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)

    Public Event OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
    Public Event OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)

    Public Event OrderPerformance(ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)
    Public Event PositionUpdate(ByVal poPosition As Position, ByVal pbPNLUpdate As Boolean)

    Public MustOverride ReadOnly Property Account() As Account
    Public MustOverride ReadOnly Property Market() As Market


    Public ReadOnly Property Host() As Host
        Get
            Host = moHost
        End Get
    End Property

    ''' <summary>
    ''' Looks up an order in the index by its UniqueID. LoadChecked tests the result for Nothing
    ''' before touching it, so lines naming orders not in this book are skipped.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal UniqueID As String) As Order
        Get
            Item = CType(moHA(UniqueID), Order)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = moHA.Count
        End Get
    End Property

    ''' <summary>
    ''' Lets a For Each over an Orderbook walk the indexed orders, as SaveChecked does with "For
    ''' Each loOrder In Me".
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        Return moHA.GetEnumerator()
    End Function

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer)
        moHA.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            IsSynchronized = moHA.IsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' Indexes the orders of every position in the account. Because each add is guarded by
    ''' Contains, calling this again indexes only orders not seen before.
    ''' </summary>
    Protected Sub AddAccountOrders(ByVal poAccount As Account)
        Dim loPos As Position
        For Each loPos In poAccount.Positions
            AddPositionOrders(loPos)
        Next
    End Sub

    Protected Sub AddPositionOrders(ByVal poPosition As Position)
        Dim loOrd As Order
        For Each loOrd In poPosition.Orders
            ' The Contains guard keeps each UniqueID to one entry when positions are rescanned.
            If Not moHA.Contains(loOrd.UniqueID) Then moHA.Add(loOrd, loOrd.UniqueID)
        Next

    End Sub

    ''' <summary>
    ''' Indexes any orders not already present, then raises OrderAdded with the full incoming list.
    ''' Orders that were already indexed are not replaced, but they are still part of the list the
    ''' listeners receive.
    ''' </summary>
    Protected Sub AddOrders(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        Dim loOrder As Order
        Dim lnCount As Integer


        For lnCount = 0 To poOrders.Count - 1
            loOrder = poOrders.Item(lnCount)

            If Not moHA.Contains(loOrder.UniqueID) Then
                moHA.Add(loOrder, loOrder.UniqueID)
            End If

        Next

        RaiseEvent OrderAdded(poPosition, poOrders)
    End Sub

    ''' <summary>
    ''' Drops each listed UniqueID from the index before raising OrderRemoved, so handlers no longer
    ''' find those orders through Item.
    ''' </summary>
    Protected Sub RemoveOrders(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        Dim loOrder As Order
        Dim lnCount As Integer
        For lnCount = 0 To poOrders.Count - 1
            loOrder = poOrders.Item(lnCount)
            moHA.Remove(loOrder.UniqueID)
        Next
        RaiseEvent OrderRemoved(poPosition, poOrders)
    End Sub

    ''' <summary>
    ''' An update may mention orders this book has not indexed yet, so they are added first. The
    ''' event is re-raised with this book as the sender, whatever sender came in.
    ''' </summary>
    Protected Sub UpdateOrders(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
        Dim loOrder As Order
        Dim lnCount As Integer
        For lnCount = 0 To e.UpdateList.Count - 1
            loOrder = e.UpdateList.Item(lnCount)

            If Not moHA.Contains(loOrder.UniqueID) Then moHA.Add(loOrder, loOrder.UniqueID)
        Next
        RaiseEvent OrderUpdate(Me, e)
    End Sub

    ''' <summary>
    ''' A fill can arrive for an order the book has not seen, so it is indexed before OrderFill is
    ''' raised.
    ''' </summary>
    Protected Sub AddOrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
        If Not moHA.Contains(poOrder.UniqueID) Then moHA.Add(poOrder, poOrder.UniqueID)
        RaiseEvent OrderFill(poPosition, poOrder, poTrade)
    End Sub

    ''' <summary>
    ''' These three wrappers carry no new orders and leave the index alone. They exist because VB
    ''' only lets the declaring class raise its events, so subclasses re-raise through them.
    ''' </summary>
    Protected Sub RaiseOrderPerformance(ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)
        RaiseEvent OrderPerformance(poOrders, penResponse)
    End Sub

    Protected Sub RaiseOrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
        RaiseEvent OrderFillLeg(poPosition, poOrder, poTradeLeg)
    End Sub

    Protected Sub RaisePositionUpdate(ByVal poPosition As Position, ByVal pblnPNLUpdate As Boolean)
        RaiseEvent PositionUpdate(poPosition, pblnPNLUpdate)
    End Sub


#Region " Persistence "

    ''' <summary>
    ''' Restores check states from a file written by SaveChecked. A line with three fields is an
    ''' order line: UniqueID, Checked1, Checked2. A line with five fields is a trade line: UniqueID,
    ''' TradeID, Checked1, Checked2 and type "T" or "TL". Lines with any other field count are
    ''' ignored. For example, "A1,1,0" sets order A1's Checked1 to Checked (1) and its Checked2 to
    ''' Unchecked (0).
    ''' </summary>
    Public Sub LoadChecked(ByVal owner As Control, ByVal opendialog As OpenFileDialog)

        Dim loCursor As Cursor = Nothing
        Dim loFile As StreamReader = Nothing
        Dim loOrder As Order
        Dim lsLine As String
        Dim laFields() As String
        Dim lsUniqueId As String
        Dim lsTradeID As String
        Dim leChecked1 As CheckState
        Dim leChecked2 As CheckState
        Dim lsType As String

        Try
            ' If the host, owner or dialog is missing, nothing happens. The cursor is captured
            ' only inside this guard, so the outer Finally restores it only when it was changed.
            If Not (moHost Is Nothing) AndAlso Not (owner Is Nothing) AndAlso Not (opendialog Is Nothing) Then
                loCursor = owner.Cursor
                owner.Cursor = Cursors.WaitCursor

                opendialog.Filter = "Text File (*.txt)|*.txt"
                If opendialog.ShowDialog(owner) = DialogResult.OK Then
                    If opendialog.FileName <> "" Then
                        Try
                            loFile = File.OpenText(opendialog.FileName)
                            ' Reads until ReadLine returns Nothing at the end of the stream. A
                            ' failure on any line goes to the inner Catch and ends the load,
                            ' leaving the lines already applied in place.
                            Do
                                lsLine = loFile.ReadLine
                                If Not (lsLine Is Nothing) Then
                                    laFields = Split(lsLine, ",")
                                    If laFields.Length = 3 Then
                                        lsUniqueId = laFields(0)
                                        ' CInt throws on a field that is not numeric, which aborts
                                        ' the rest of the file through the inner Catch.
                                        leChecked1 = CInt(laFields(1))
                                        leChecked2 = CInt(laFields(2))
                                        loOrder = Me.Item(lsUniqueId)
                                        If Not (loOrder Is Nothing) Then
                                            loOrder.Checked1 = leChecked1
                                            loOrder.Checked2 = leChecked2
                                        End If
                                    ElseIf laFields.Length = 5 Then
                                        lsUniqueId = laFields(0)
                                        lsTradeID = laFields(1)
                                        leChecked1 = CInt(laFields(2))
                                        leChecked2 = CInt(laFields(3))
                                        lsType = laFields(4)
                                        loOrder = Me.Item(lsUniqueId)
                                        If Not (loOrder Is Nothing) Then
                                            ' "T" is searched among the order's trades and "TL"
                                            ' among its trade legs, and the first matching TradeID
                                            ' wins. Any other type code, or a TradeID not found,
                                            ' changes nothing. Each check state is assigned only
                                            ' when it differs, so setters are not invoked for
                                            ' unchanged values.
                                            If lsType = "T" Then

                                                Dim loTrade As Trade
                                                For Each loTrade In loOrder.Trades.Trades
                                                    If loTrade.TradeID = lsTradeID Then
                                                        If Not loTrade.Checked1.Equals(leChecked1) Then loTrade.Checked1 = leChecked1
                                                        If Not loTrade.Checked2.Equals(leChecked2) Then loTrade.Checked2 = leChecked2
                                                        Exit For
                                                    End If
                                                Next
                                            ElseIf lsType = "TL" Then

                                                Dim loTrade As TradeLeg
                                                For Each loTrade In loOrder.Trades.TradeLegs
                                                    If loTrade.TradeID = lsTradeID Then
                                                        If Not loTrade.Checked1.Equals(leChecked1) Then loTrade.Checked1 = leChecked1
                                                        If Not loTrade.Checked2.Equals(leChecked2) Then loTrade.Checked2 = leChecked2
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            Loop Until lsLine Is Nothing
                            loFile.Close()
                        Catch ex As Exception
                            TraceException(TraceLevel.Error, ex, "", "")
                        Finally
                            ' Runs on both the normal and the error path, so the file is released
                            ' even when a read or a parse fails.
                            If Not loFile Is Nothing Then loFile.Close()
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            If Not loCursor Is Nothing Then owner.Cursor = loCursor
        End Try

    End Sub

    ''' <summary>
    ''' Writes a line only for items with at least one check state that is not Unchecked. The lines
    ''' use the three- and five-field formats that LoadChecked reads. For example, trade T9 on order
    ''' A1 with Checked1 Checked and Checked2 Indeterminate gives "A1,T9,1,2,T".
    ''' </summary>
    Public Sub SaveChecked(ByVal owner As Control, ByVal savedialog As SaveFileDialog)

        Dim loCursor As Cursor = Nothing
        Dim loFile As StreamWriter
        Dim loOrder As Order

        Try

            If Not (moHost Is Nothing) AndAlso Not (owner Is Nothing) AndAlso Not (savedialog Is Nothing) Then
                loCursor = owner.Cursor
                owner.Cursor = Cursors.WaitCursor

                savedialog.Filter = "Text File (*.txt)|*.txt"
                ' The suggested name stamps the current time as day, abbreviated month, year and
                ' HHmmss. The time has no colons, so it stays usable as a file name.
                savedialog.FileName = "Checked " & Format(HighResolutionDateTime.Now, "d MMM yyyy HHmmss")
                If savedialog.ShowDialog(owner) = DialogResult.OK Then
                    If savedialog.FileName <> "" Then
                        loFile = File.CreateText(savedialog.FileName)
                        ' The read lock is held for the whole walk, so the index and the trade
                        ' lists are not changed by other code holding the host lock while lines
                        ' are written. ExitLock sits in Finally so the lock is released even if a
                        ' write throws.
                        moHost.EnterReadLock("Orderbook::SaveChecked", -1)
                        Try
                            For Each loOrder In Me
                                ' The order line is decided on its own. An order with no checks
                                ' can still have checked trades or legs written below it.
                                If loOrder.Checked1 <> CheckState.Unchecked OrElse loOrder.Checked2 <> CheckState.Unchecked Then
                                    loFile.WriteLine(String.Format("{0},{1},{2}", loOrder.UniqueID, CInt(loOrder.Checked1), CInt(loOrder.Checked2)))
                                End If
                                Dim loTrade As Trade
                                For Each loTrade In loOrder.Trades.Trades
                                    If loTrade.Checked1 <> CheckState.Unchecked OrElse loTrade.Checked2 <> CheckState.Unchecked Then
                                        loFile.WriteLine(String.Format("{0},{1},{2},{3},T", loOrder.UniqueID, loTrade.TradeID, CInt(loTrade.Checked1), CInt(loTrade.Checked2)))
                                    End If
                                Next
                                Dim loTradeLeg As TradeLeg
                                For Each loTradeLeg In loOrder.Trades.TradeLegs
                                    If loTradeLeg.Checked1 <> CheckState.Unchecked OrElse loTradeLeg.Checked2 <> CheckState.Unchecked Then
                                        loFile.WriteLine(String.Format("{0},{1},{2},{3},TL", loOrder.UniqueID, loTradeLeg.TradeID, CInt(loTradeLeg.Checked1), CInt(loTradeLeg.Checked2)))
                                    End If
                                Next
                            Next
                        Finally
                            moHost.ExitLock("Orderbook::SaveChecked")
                        End Try
                        ' The writer is closed only after the lock has been released.
                        loFile.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            If Not loCursor Is Nothing Then owner.Cursor = loCursor
        End Try

    End Sub

#End Region


    ''' <summary>
    ''' The host passed at construction, used for locking during the save.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' The index keyed by UniqueID. It backs Item, Count, enumeration and CopyTo, and it is changed
    ''' only by the protected add and remove helpers.
    ''' </summary>
    Private moHA As New HashArrayList


End Class
