' Wraps values so lists and grids can show and sort them. MarketItem holds either a Market or a
' fixed display text, shows the market's short description when it has one, and routes both
' equality and ordering through MarketComparer.CompareMarkets on the wrapped market.
' NetChangeGridValue holds an optional price change and orders by it.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports T4.Chart
Imports T4.Grid
Imports DALLEDEX.Plugin

Public Class MarketItem
    Implements IComparable

    Private moMarket As DALLEDEX.APIPlus.Market
    Private msMarketID As String = ""
    Private msDisplayText As String = ""

    Public Sub New(ByVal poMarket As Market)
        moMarket = poMarket
    End Sub

    ''' <summary>
    ''' Leaves moMarket as Nothing, so ToString returns the given text and comparisons pass Nothing
    ''' as this item's market.
    ''' </summary>
    Public Sub New(psMarketID As String, psDisplayText As String)
        msMarketID = psMarketID
        msDisplayText = psDisplayText
    End Sub

    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property

    Public Overrides Function ToString() As String
        If moMarket IsNot Nothing Then
            Return moMarket.Display.ShortDescription(False)
        Else
            Return msDisplayText
        End If
    End Function

    ''' <summary>
    ''' Two items are equal exactly when CompareTo returns 0.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return CompareTo(obj) = 0
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Equality follows the market comparison only, so all items share one hash code.
        Return 0
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim loMarketItem As MarketItem = TryCast(obj, MarketItem)
        If loMarketItem IsNot Nothing Then
            Return MarketComparer.CompareMarkets(moMarket, loMarketItem.Market)
        Else
            ' Any argument that is not a MarketItem is compared as if its market were Nothing.
            Return MarketComparer.CompareMarkets(moMarket, Nothing)
        End If
    End Function
End Class

Public Class NetChangeGridValue
    Implements IComparable

    Public Shared Empty As New NetChangeGridValue(Nothing)

    Public ReadOnly NetChange As Price?

    Public Sub New(poNetChange As Price?)
        NetChange = poNetChange
    End Sub

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim loOther As NetChangeGridValue = TryCast(obj, NetChangeGridValue)
        Dim loOtherNetChange As Price? = Nothing
        If loOther IsNot Nothing Then
            loOtherNetChange = loOther.NetChange
        End If
        ' A missing change on either side, or an argument of another type, compares as Price's
        ' default value.
        Return NetChange.GetValueOrDefault().CompareTo(loOtherNetChange.GetValueOrDefault())
    End Function
End Class
