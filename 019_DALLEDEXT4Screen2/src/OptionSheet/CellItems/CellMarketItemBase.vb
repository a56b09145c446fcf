''' <summary>
''' Namespace contains the sheet cell editors
''' </summary>
''' <remarks></remarks>
Namespace OptionSheet.CellItems

    ''' <summary>
    ''' Cell class with market string
    ''' </summary>
    ''' <remarks></remarks>
    Friend MustInherit Class CellMarketItemBase

        Inherits SheetCellItem
        Implements IDisposable

        ''' <summary>
        ''' Market whose depth, trade and settlement events this cell listens to. Dispose sets it to
        ''' Nothing, so Market returns Nothing afterwards.
        ''' </summary>
        Private moMarket As APIPlus.Market

        Private mbIsDisposed As Boolean = False


        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poMarket As APIPlus.Market, _
                        ByVal piRow As Integer, ByVal piCol As Integer)
            MyBase.New(grid, piRow, piCol)
            ' The exception is not caught here, so a null market stops construction before any
            ' handler is attached.
            If poMarket Is Nothing Then
                Throw New Exception("CellMarketItemBase::New poMarket cannot be nothing")
            End If

            Me.moMarket = poMarket
            ' The market's event delegates hold a reference to this cell, keeping it reachable and
            ' receiving events until Dispose removes all three handlers.
            AddHandler Me.moMarket.MarketDepthUpdate, AddressOf moMarket_MarketDepthUpdate
            AddHandler Me.moMarket.MarketDepthTrade, AddressOf moMarket_MarketDepthTrade
            AddHandler Me.moMarket.MarketSettlement, AddressOf moMarket_MarketSettlement

        End Sub

        ''' <summary>
        ''' Same checks and subscriptions as the first constructor, with a cell style passed on to
        ''' the base.
        ''' </summary>
        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poMarket As APIPlus.Market, _
                        ByVal piRow As Integer, ByVal piCol As Integer, ByVal poStyle As T4Grid.Style)
            MyBase.New(grid, piRow, piCol, poStyle)
            If poMarket Is Nothing Then
                Throw New Exception("CellMarketItem::New poMarket cannot be nothing")
            End If

            Me.moMarket = poMarket
            AddHandler Me.moMarket.MarketDepthUpdate, AddressOf moMarket_MarketDepthUpdate
            AddHandler Me.moMarket.MarketDepthTrade, AddressOf moMarket_MarketDepthTrade
            AddHandler Me.moMarket.MarketSettlement, AddressOf moMarket_MarketSettlement

        End Sub

        Public ReadOnly Property Market() As APIPlus.Market
            Get
                Return Me.moMarket
            End Get
        End Property

#Region "Market depth"
        ''' <summary>
        ''' Each private handler forwards to its overridable hook only while the cell is not
        ''' disposed, so no hook runs after Dispose has set the flag.
        ''' </summary>
        Private Sub moMarket_MarketDepthTrade(ByVal poMarket As APIPlus.Market, ByVal poTrade As APIPlus.MarketTrade)
            If Not mbIsDisposed Then
                MarketDepthTrade(poMarket, poTrade)
            End If
        End Sub

        ''' <summary>
        ''' Empty by default. Derived cells override only the hooks they need.
        ''' </summary>
        Protected Overridable Sub MarketDepthTrade(ByVal poMarket As APIPlus.Market, ByVal poTrade As APIPlus.MarketTrade)

        End Sub


        Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As APIPlus.Market, ByVal poDepth As APIPlus.MarketDepth)
            If Not mbIsDisposed Then
                MarketDepthUpdate(poMarket, poDepth)
            End If
        End Sub

        ''' <summary>
        ''' Receives depth updates forwarded from the market. The base version does nothing.
        ''' </summary>
        Protected Overridable Sub MarketDepthUpdate(ByVal poMarket As APIPlus.Market, ByVal poDepth As APIPlus.MarketDepth)

        End Sub

        Private Sub moMarket_MarketSettlement(ByVal poMarket As APIPlus.Market, ByVal poSettlement As APIPlus.MarketSettlement)
            If Not mbIsDisposed Then
                MarketSettlement(poMarket, poSettlement)
            End If
        End Sub

        ''' <summary>
        ''' Receives settlement updates forwarded from the market. The base version does nothing.
        ''' </summary>
        Protected Overridable Sub MarketSettlement(ByVal poMarket As APIPlus.Market, ByVal poSettlement As APIPlus.MarketSettlement)

        End Sub
#End Region

#Region "IDisposable Support"

        ''' <summary>
        ''' Shadows hides any Dispose inherited from SheetCellItem. An override that does not call
        ''' MyBase.Dispose leaves the three handlers attached to the market.
        ''' </summary>
        Public Overridable Shadows Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                ' The flag is set before the handlers are removed, so the forwarding handlers stop
                ' calling the hooks at once.
                mbIsDisposed = True

                If Me.moMarket IsNot Nothing Then
                    ' RemoveHandler with the same AddressOf targets matches the delegates added in
                    ' the constructor.
                    RemoveHandler Me.moMarket.MarketDepthUpdate, AddressOf moMarket_MarketDepthUpdate
                    RemoveHandler Me.moMarket.MarketDepthTrade, AddressOf moMarket_MarketDepthTrade
                    RemoveHandler Me.moMarket.MarketSettlement, AddressOf moMarket_MarketSettlement
                    Me.moMarket = Nothing
                End If
            End If
        End Sub

#End Region


    End Class
End Namespace
