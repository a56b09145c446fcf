' Keeps a market-depth book for each security id, filled from snapshot and incremental entries
' whose fields all arrive as strings. Each DepthBook holds four sides: bid, offer, implied bid and
' implied offer. Each side is stored three ways: a dictionary keyed by price, a list indexed by
' level with level 1 at index 0, and a sorted price list. The sorted price list runs highest first
' for the two bid sides and lowest first for the two offer sides. A security must first be
' registered through the id constructor or Add, because SetSnapshotEntry and SetIncrementalEntry
' silently drop entries for unknown ids, unknown types or blank required fields. Readers fetch a
' book through the default indexer and read its collections directly.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.Generic

''' <summary>
''' Owns the map from security id to DepthBook, and every public member ignores a null, empty or
''' whitespace id instead of throwing.
''' </summary>
Public Class FixDepthBook

    ''' <summary>
    ''' Holds one security's book and computes nothing itself. Its read-only properties hand out the
    ''' collection instances created by the field initializers, and those instances are never
    ''' replaced. The outer class writes straight into them, so a reference a caller holds keeps
    ''' showing later updates.
    ''' </summary>
    Public Class DepthBook

        ''' <summary>
        ''' One price or level entry. The outer class always creates these with Action set to
        ''' Nothing, Type set to the entry type 0 to 3, and Level set to the one-based level from
        ''' the feed.
        ''' </summary>
        Public Class AggregateBook

            ''' <summary>
            ''' Leaves Level and Type at their default of 0, so a book built here has no level or
            ''' side recorded.
            ''' </summary>
            Public Sub New(pdblPrice As Double, _
                           piVolume As Integer, _
                           psAction As String)
                mdblPrice = pdblPrice
                miVolume = piVolume
                msAction = psAction
            End Sub

            Public Sub New(pdblPrice As Double, _
                           piVolume As Integer, _
                           psAction As String, _
                           piLevel As Integer, _
                           piType As Integer)
                mdblPrice = pdblPrice
                miVolume = piVolume
                msAction = psAction
                miLevel = piLevel
                miType = piType
            End Sub

            Public Property Level As Integer
                Get
                    Return miLevel
                End Get
                Set(value As Integer)
                    miLevel = value
                End Set
            End Property

            Public Property Type As Integer
                Get
                    Return miType
                End Get
                Set(value As Integer)
                    miType = value
                End Set
            End Property

            Public Property Price As Double
                Get
                    Return mdblPrice
                End Get
                Set(value As Double)
                    mdblPrice = value
                End Set
            End Property

            Public Property Volume As Integer
                Get
                    Return miVolume
                End Get
                Set(value As Integer)
                    miVolume = value
                End Set
            End Property

            Public Property Action As String
                Get
                    Return msAction
                End Get
                Set(value As String)
                    msAction = value
                End Set
            End Property

            Private mdblPrice As Double
            Private miVolume As Integer
            Private miLevel As Integer
            Private miType As Integer
            Private msAction As String
        End Class

        Public Property Note As String
            Get
                Return msNote
            End Get
            Set(value As String)
                msNote = value
            End Set
        End Property

        ''' <summary>
        ''' Initialised to Nothing, which for a Date is Date.MinValue. The setters in the outer
        ''' class never change it.
        ''' </summary>
        Public Property BookTimeStart As Date
            Get
                Return mdtDateTimeStart
            End Get
            Set(value As Date)
                mdtDateTimeStart = value
            End Set
        End Property

        Public Property BookTimeEnd As Date
            Get
                Return mdtDateTimeEnd
            End Get
            Set(value As Date)
                mdtDateTimeEnd = value
            End Set
        End Property

        ''' <summary>
        ''' Keyed by the parsed Double price, so "100.5" and "100.50" land on the same entry. Prices
        ''' that parse to slightly different doubles become separate keys.
        ''' </summary>
        Public ReadOnly Property AggregateBidBooks As Dictionary(Of Double, AggregateBook)
            Get
                Return mdBidAggregateBooks
            End Get
        End Property

        Public ReadOnly Property AggregateOfferBooks As Dictionary(Of Double, AggregateBook)
            Get
                Return mdOfferAggregateBooks
            End Get
        End Property

        Public ReadOnly Property AggregateImpliedBidBooks As Dictionary(Of Double, AggregateBook)
            Get
                Return mdImpliedBidAggregateBooks
            End Get
        End Property

        Public ReadOnly Property AggregateImpliedOfferBooks As Dictionary(Of Double, AggregateBook)
            Get
                Return mdImpliedOfferAggregateBooks
            End Get
        End Property

        ''' <summary>
        ''' Position n holds the entry for feed level n + 1. The setters replace an entry in place
        ''' when the index exists and append otherwise, so the list has no gaps.
        ''' </summary>
        Public ReadOnly Property AggregateBidLevelBooks As List(Of AggregateBook)
            Get
                Return mdBidLevelAggregateBooks
            End Get
        End Property

        Public ReadOnly Property AggregateOfferLevelBooks As List(Of AggregateBook)
            Get
                Return mdOfferLevelAggregateBooks
            End Get
        End Property

        Public ReadOnly Property AggregateImpliedBidLevelBooks As List(Of AggregateBook)
            Get
                Return mdImpliedBidLevelAggregateBooks
            End Get
        End Property

        Public ReadOnly Property AggregateImpliedOfferLevelBooks As List(Of AggregateBook)
            Get
                Return mdImpliedOfferLevelAggregateBooks
            End Get
        End Property

        ''' <summary>
        ''' Re-sorted after every insert: ascending for the offer sides and descending for the bid
        ''' sides. Index 0 is therefore the lowest offer or the highest bid. SetIncrementalEntry's
        ''' Edit and Delete read it by level index.
        ''' </summary>
        Public ReadOnly Property AggregateOfferBooksList As List(Of Double)
            Get
                Return mlAggregateOfferBooks
            End Get
        End Property

        Public ReadOnly Property AggregateBidBooksList As List(Of Double)
            Get
                Return mlAggregateBidBooks
            End Get
        End Property

        Public ReadOnly Property AggregateImpliedOfferBooksList As List(Of Double)
            Get
                Return mlAggregateImpliedOfferBooks
            End Get
        End Property

        Public ReadOnly Property AggregateImpliedBidBooksList As List(Of Double)
            Get
                Return mlAggregateImpliedBidBooks
            End Get
        End Property

        Private msNote As String
        Private mdtDateTimeStart As Date = Nothing
        Private mdtDateTimeEnd As Date = Nothing
        ''' <summary>
        ''' Every collection is created here once per DepthBook and never reassigned, which is what
        ''' keeps the references returned above valid.
        ''' </summary>
        Private mlAggregateOfferBooks As New List(Of Double)
        Private mlAggregateBidBooks As New List(Of Double)
        Private mlAggregateImpliedOfferBooks As New List(Of Double)
        Private mlAggregateImpliedBidBooks As New List(Of Double)
        Private mdBidAggregateBooks As New Dictionary(Of Double, AggregateBook)
        Private mdOfferAggregateBooks As New Dictionary(Of Double, AggregateBook)
        Private mdImpliedBidAggregateBooks As New Dictionary(Of Double, AggregateBook)
        Private mdImpliedOfferAggregateBooks As New Dictionary(Of Double, AggregateBook)
        Private mdBidLevelAggregateBooks As New List(Of AggregateBook)
        Private mdOfferLevelAggregateBooks As New List(Of AggregateBook)
        Private mdImpliedBidLevelAggregateBooks As New List(Of AggregateBook)
        Private mdImpliedOfferLevelAggregateBooks As New List(Of AggregateBook)

    End Class


    ''' <summary>
    ''' Starts with no securities. Setters ignore every entry until Add registers an id.
    ''' </summary>
    Public Sub New()
        mdManagedMarkets = New Dictionary(Of String, DepthBook)
    End Sub

    ''' <summary>
    ''' Registers the id only when it is not blank, so a blank id gives an empty manager like the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal psSecurityID As String)
        mdManagedMarkets = New Dictionary(Of String, DepthBook)
        If Not String.IsNullOrWhiteSpace(psSecurityID) Then
            If Not mdManagedMarkets.ContainsKey(psSecurityID) Then
                mdManagedMarkets(psSecurityID) = New DepthBook()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calling this again for an id already present keeps the existing book and its data.
    ''' </summary>
    Public Sub Add(ByVal psSecurityID As String)
        If Not String.IsNullOrWhiteSpace(psSecurityID) Then
            If Not mdManagedMarkets.ContainsKey(psSecurityID) Then
                mdManagedMarkets(psSecurityID) = New DepthBook
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any existing book for the id is discarded and an empty DepthBook is stored under the same
    ''' id, so the id stays registered. RemoveManagedMarket is the member that drops the id
    ''' entirely.
    ''' </summary>
    Public Sub Remove(ByVal psSecurityID As String)
        If Not String.IsNullOrWhiteSpace(psSecurityID) Then
            If mdManagedMarkets.ContainsKey(psSecurityID) Then
                mdManagedMarkets.Remove(psSecurityID)
            End If
            mdManagedMarkets(psSecurityID) = New DepthBook
        End If
    End Sub

    ''' <summary>
    ''' Drops every id, so all following entries are ignored until the ids are added again.
    ''' </summary>
    Public Sub Clear()
        mdManagedMarkets.Clear()
    End Sub

    ''' <summary>
    ''' Upserts one snapshot row into all three stores of the chosen side. Only the id and type are
    ''' checked; level, size and price must parse through Convert. Example for a bid side: level 1
    ''' "100.25" size 5, then level 2 "100.00" size 3. The dictionary then has two keys, the level
    ''' list is [100.25, 100.00], and the price list sorts to [100.00, 100.25] and is reversed to
    ''' [100.25, 100.00].
    ''' </summary>
    Public Sub SetSnapshotEntry(ByVal psSecurityID As String, _
                                ByVal psEntryType As String, _
                                ByVal psEntryLevel As String, _
                                ByVal psEntryPx As String, _
                                ByVal psEntrySize As String)
        If Not String.IsNullOrWhiteSpace(psSecurityID) Then
            If Not String.IsNullOrWhiteSpace(psEntryType) AndAlso IsNumeric(psEntryType) Then
                If mdManagedMarkets.ContainsKey(psSecurityID) Then
                    Dim mdStandardMarket As Dictionary(Of Double, DepthBook.AggregateBook) = Nothing
                    Dim mdLevelBasedMarket As List(Of DepthBook.AggregateBook) = Nothing
                    Dim mlMarketList As List(Of Double) = Nothing
                    Dim iType As Integer = Convert.ToInt32(psEntryType)
                    ' The entry type picks the side's three collections. Any value other than 0 to
                    ' 3 leaves mdStandardMarket as Nothing, and the row is dropped by the check
                    ' below.
                    Select Case iType
                        Case 0 'Bid
                            mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateBidBooks
                            mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateBidLevelBooks
                            mlMarketList = mdManagedMarkets(psSecurityID).AggregateBidBooksList
                        Case 1 'Offer
                            mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateOfferBooks
                            mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateOfferLevelBooks
                            mlMarketList = mdManagedMarkets(psSecurityID).AggregateOfferBooksList
                        Case 2 'Implied Bid
                            mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateImpliedBidBooks
                            mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateImpliedBidLevelBooks
                            mlMarketList = mdManagedMarkets(psSecurityID).AggregateImpliedBidBooksList
                        Case 3 'Implied Offer
                            mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateImpliedOfferBooks
                            mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateImpliedOfferLevelBooks
                            mlMarketList = mdManagedMarkets(psSecurityID).AggregateImpliedOfferBooksList
                    End Select
                    If mdStandardMarket IsNot Nothing Then
                        If Not String.IsNullOrWhiteSpace(psEntryPx) Then
                            Dim dblPrice As Double = Convert.ToDouble(psEntryPx)
                            ' An existing price is updated in place, so a reference a reader
                            ' already holds sees the new volume and level, and its Action is left
                            ' untouched.
                            If mdStandardMarket.ContainsKey(dblPrice) Then
                                Dim mdAggregateBook As DepthBook.AggregateBook = mdStandardMarket(dblPrice)
                                mdAggregateBook.Type = Convert.ToInt32(psEntryType)
                                mdAggregateBook.Level = Convert.ToInt32(psEntryLevel)
                                mdAggregateBook.Volume = Convert.ToInt32(psEntrySize)
                                mdAggregateBook.Price = Convert.ToDouble(psEntryPx)
                            Else
                                mdStandardMarket(dblPrice) = New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, Convert.ToInt32(psEntryLevel), iType)
                            End If
                            ' Level 1 maps to index 0. A level past the end is appended at the
                            ' next free index rather than at its own position. With one entry,
                            ' level 4 lands at index 1.
                            If Convert.ToInt32(psEntryLevel) - 1 >= mdLevelBasedMarket.Count Then
                                mdLevelBasedMarket.Add(New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, Convert.ToInt32(psEntryLevel), iType))
                            Else
                                mdLevelBasedMarket(Convert.ToInt32(psEntryLevel) - 1) = New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, Convert.ToInt32(psEntryLevel), iType)
                            End If
                            ' Removing any earlier copy before the add keeps each price in the
                            ' list once. The full sort then fixes the order whatever order the
                            ' rows arrived in.
                            If mlMarketList.Contains(dblPrice) Then
                                mlMarketList.RemoveAt(mlMarketList.IndexOf(dblPrice))
                            End If
                            mlMarketList.Add(dblPrice)
                            mlMarketList.Sort()
                            ' List.Sort is ascending, so reversing gives descending order for bid
                            ' and implied-bid prices only.
                            If iType = 0 OrElse iType = 2 Then
                                mlMarketList.Reverse()
                            End If

                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies one incremental row. Type, level and action must be numeric; the size, and the price
    ''' for New, Edit and Overlay, are converted without a check. iLevel is the zero-based index, so
    ''' feed level 1 is index 0. Action codes 0 to 5 select New, Edit, Delete, Delete To, Delete
    ''' From and Overlay. Any other action changes nothing.
    ''' </summary>
    Public Sub SetIncrementalEntry(ByVal psSecurityID As String, _
                                   ByVal psEntryType As String, _
                                   ByVal psEntryLevel As String, _
                                   ByVal psEntryPx As String, _
                                   ByVal psEntrySize As String, _
                                   ByVal psEntryAction As String)
        If Not String.IsNullOrWhiteSpace(psSecurityID) Then
            If Not String.IsNullOrWhiteSpace(psEntryType) AndAlso IsNumeric(psEntryType) Then
                If Not String.IsNullOrWhiteSpace(psEntryLevel) AndAlso IsNumeric(psEntryLevel) Then
                    If Not String.IsNullOrWhiteSpace(psEntryAction) AndAlso IsNumeric(psEntryAction) Then
                        If mdManagedMarkets.ContainsKey(psSecurityID) Then
                            Dim mdStandardMarket As Dictionary(Of Double, DepthBook.AggregateBook) = Nothing
                            Dim mdLevelBasedMarket As List(Of DepthBook.AggregateBook) = Nothing
                            Dim mlMarketList As List(Of Double) = Nothing
                            Dim iType As Integer = Convert.ToInt32(psEntryType)
                            Dim iLevel As Integer = Convert.ToInt32(psEntryLevel) - 1
                            Dim iAction As Integer = Convert.ToInt32(psEntryAction)
                            Select Case iType
                                Case 0 'Bid
                                    mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateBidBooks
                                    mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateBidLevelBooks
                                    mlMarketList = mdManagedMarkets(psSecurityID).AggregateBidBooksList
                                Case 1 'Offer
                                    mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateOfferBooks
                                    mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateOfferLevelBooks
                                    mlMarketList = mdManagedMarkets(psSecurityID).AggregateOfferBooksList
                                Case 2 'Implied Bid
                                    mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateImpliedBidBooks
                                    mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateImpliedBidLevelBooks
                                    mlMarketList = mdManagedMarkets(psSecurityID).AggregateImpliedBidBooksList
                                Case 3 'Implied Offer
                                    mdStandardMarket = mdManagedMarkets(psSecurityID).AggregateImpliedOfferBooks
                                    mdLevelBasedMarket = mdManagedMarkets(psSecurityID).AggregateImpliedOfferLevelBooks
                                    mlMarketList = mdManagedMarkets(psSecurityID).AggregateImpliedOfferBooksList
                            End Select
                            If mdStandardMarket IsNot Nothing Then
                                Select Case iAction
                                    Case 0 'New
                                        If Not String.IsNullOrWhiteSpace(psEntryPx) Then
                                            Dim dblPrice As Double = Convert.ToDouble(psEntryPx)
                                            ' New replaces any dictionary entry at that price with
                                            ' a fresh AggregateBook object, so references to the
                                            ' old object stop tracking the book.
                                            mdStandardMarket(dblPrice) = New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, iLevel + 1, iType)

                                            ' The level-list entry at iLevel is overwritten rather
                                            ' than shifted down, so the level list keeps its
                                            ' length unless the level is past the end.
                                            If iLevel >= mdLevelBasedMarket.Count Then
                                                mdLevelBasedMarket.Add(New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, iLevel + 1, iType))
                                            Else
                                                mdLevelBasedMarket(iLevel) = New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, iLevel + 1, iType)
                                            End If
                                            ' The Insert position is overridden by the sort that
                                            ' follows. For offers [100.5, 101.0], New 100.75 at
                                            ' level 2 inserts at index 1 and sorts to [100.5,
                                            ' 100.75, 101.0]. A price already listed is not
                                            ' inserted again.
                                            If Not mlMarketList.Contains(dblPrice) Then
                                                If iLevel >= mlMarketList.Count Then
                                                    mlMarketList.Add(dblPrice)
                                                Else
                                                    mlMarketList.Insert(iLevel, dblPrice)
                                                End If
                                                mlMarketList.Sort()
                                                If iType = 0 OrElse iType = 2 Then
                                                    mlMarketList.Reverse()
                                                End If

                                            End If
                                        End If
                                    Case 1 'Edit
                                        'There is no guaranty of re-ordering
                                        Dim dblPrice As Double = Convert.ToDouble(psEntryPx)
                                        ' Edit finds the dictionary entry by the price at sorted
                                        ' position iLevel, not by psEntryPx. With bids [100.25,
                                        ' 100.00], an Edit at level 2 with size 7 sets the 100.00
                                        ' entry's volume to 7, whatever price the row carries.
                                        ' That entry's Level and Price fields are left as they
                                        ' were.
                                        If iLevel < mlMarketList.Count Then
                                            mdStandardMarket(mlMarketList(iLevel)).Volume = Convert.ToInt32(psEntrySize)
                                        End If

                                        ' The level list, by contrast, gets a new entry built from
                                        ' the row's own price and size.
                                        If iLevel >= mdLevelBasedMarket.Count Then
                                            mdLevelBasedMarket.Add(New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, iLevel + 1, iType))
                                        Else
                                            mdLevelBasedMarket(iLevel) = New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, iLevel + 1, iType)
                                        End If
                                    Case 2 'Delete
                                        ' The dictionary and price-list entry go only when the
                                        ' price at that sorted position still records this level.
                                        ' The price-list entry is removed only if the dictionary
                                        ' removal succeeded, so the two stay matched.
                                        If iLevel < mlMarketList.Count Then
                                            If mdStandardMarket(mlMarketList(iLevel)).Level = iLevel + 1 Then
                                                If mdStandardMarket.Remove(mlMarketList(iLevel)) Then
                                                    mlMarketList.RemoveAt(iLevel)
                                                End If
                                            End If
                                        End If
                                        ' The level-list entry is removed whatever happened above,
                                        ' and later entries move up one index. From [a, b, c],
                                        ' deleting level 2 leaves [a, c], with c at index 1 while
                                        ' its Level field still says 3.
                                        If iLevel < mdLevelBasedMarket.Count Then
                                            mdLevelBasedMarket.RemoveAt(iLevel)
                                        End If
                                    ' Removes indexes from the end down to iLevel, keeping the
                                    ' first iLevel entries. With five entries, level 3 removes
                                    ' indexes 4, 3 and 2 and leaves two, and level 1 empties the
                                    ' list. A level past the end removes nothing. The dictionary
                                    ' and price list are not changed.
                                    Case 3 'Delete To
                                        'There is no guaranty of re-ordering
                                        For counter As Integer = mdLevelBasedMarket.Count - 1 To iLevel Step -1
                                            mdLevelBasedMarket.RemoveAt(counter)
                                        Next
                                    Case 4 'Delete From
                                        ' Delete From removes indexes iLevel down to 0, which is
                                        ' the top iLevel + 1 levels. Level 3 removes indexes 2, 1
                                        ' and 0, and the rest move up to start at 0. A level past
                                        ' the end of the list removes every entry. The dictionary and
                                        ' price list are not changed.
                                        For counter As Integer = Math.Min(iLevel, mdLevelBasedMarket.Count - 1) To 0 Step -1
                                            mdLevelBasedMarket.RemoveAt(counter)
                                        Next
                                    ' Overlay writes only to the level list, replacing the entry
                                    ' at that level or appending past the end. The dictionary and
                                    ' sorted price list keep their old values for this level.
                                    Case 5 'Overlay 
                                        Dim dblPrice As Double = Convert.ToDouble(psEntryPx)
                                        If iLevel >= mdLevelBasedMarket.Count Then
                                            mdLevelBasedMarket.Add(New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, iLevel + 1, iType))
                                        Else
                                            mdLevelBasedMarket(iLevel) = New DepthBook.AggregateBook(dblPrice, Convert.ToInt32(psEntrySize), Nothing, iLevel + 1, iType)
                                        End If

                                End Select
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike Remove, this drops the id entirely, so later entries for it are ignored. It returns
    ''' True only when the id was present.
    ''' </summary>
    Public Function RemoveManagedMarket(ByVal psSecurityID As String) As Boolean
        If Not String.IsNullOrWhiteSpace(psSecurityID) Then
            If mdManagedMarkets.ContainsKey(psSecurityID) Then
                mdManagedMarkets.Remove(psSecurityID)
                Return True
            End If
        End If
        Return False
    End Function

    Public KeyByLevel As Boolean = False

    ''' <summary>
    ''' Returns Nothing for a blank or unregistered id instead of throwing, so callers must test the
    ''' result before reading its collections.
    ''' </summary>
    Default Public ReadOnly Property ManagedMarket(ByVal psSecurityID As String) As DepthBook
        Get
            Dim mdtradeBook As DepthBook = Nothing
            If Not String.IsNullOrWhiteSpace(psSecurityID) Then
                If mdManagedMarkets.ContainsKey(psSecurityID) Then
                    mdtradeBook = mdManagedMarkets(psSecurityID)
                End If
            End If
            Return mdtradeBook
        End Get
    End Property

    ''' <summary>
    ''' Returns the live dictionary, so changes made through it bypass the blank-id checks the other
    ''' members apply.
    ''' </summary>
    Public ReadOnly Property ManagedMarkets As Dictionary(Of String, DepthBook)
        Get
            Return mdManagedMarkets
        End Get
    End Property

    ''' <summary>
    ''' Assigned in both constructors before any other member can run.
    ''' </summary>
    Private mdManagedMarkets As Dictionary(Of String, DepthBook)

End Class
