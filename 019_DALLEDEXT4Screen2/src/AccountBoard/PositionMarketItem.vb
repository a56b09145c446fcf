' Wraps a position's market and its display text as a list item that can be sorted and compared.
' Equality and ordering both go through MarketComparer.CompareMarkets, and the hash uses MarketID,
' so matching ignores the display text. Empty holds no market and blank text.
Imports DALLEDEX.APIPlus

Namespace AccountBoard
    Public Class PositionMarketItem
        Implements IComparable

        Public Shared Empty As PositionMarketItem = New PositionMarketItem

        Private moMarket As Market
        Private msDisplayText As String
        Sub New(ByVal poPosition As Position)
            moMarket = poPosition.Market
            msDisplayText = poPosition.Display.Market
        End Sub

        Private Sub New()
            moMarket = Nothing
            msDisplayText = ""
        End Sub

        Public ReadOnly Property Market() As Market
            Get
                Return moMarket
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return msDisplayText
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Me.CompareTo(obj) = 0
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Items without a market all hash to 0.
            If Me.moMarket Is Nothing Then Return 0
            Return Me.moMarket.MarketID.GetHashCode
        End Function

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim loOther As PositionMarketItem = TryCast(obj, PositionMarketItem)

            If loOther IsNot Nothing Then
                Return MarketComparer.CompareMarkets(Me.moMarket, loOther.Market)
            End If

            ' An argument that is not a PositionMarketItem is compared as though it held no
            ' market.
            Return MarketComparer.CompareMarkets(Me.moMarket, Nothing)
        End Function
    End Class
End Namespace
