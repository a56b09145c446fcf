' Gives read access to one side of a depth message's lines, turning each line into a PriceVolume
' that carries the market and the list's implied flag. The list is held as passed, not copied;
' lookups are by position or by a linear price scan.
Imports DALLEDEX
Imports DALLEDEX.Messages

Public Class MarketDepthList

    ' Variables
    Private ReadOnly moMarket As Market

    Private ReadOnly mbImplied As Boolean
    Private ReadOnly moList As List(Of MsgMarketDepthD.DepthLine)

    ' Constructor
    Friend Sub New(ByVal poMarket As Market,
                                          ByVal poList As List(Of MsgMarketDepthD.DepthLine),
                                          ByVal pbImplied As Boolean)

        moMarket = poMarket
        moList = poList
        mbImplied = pbImplied

    End Sub

    ' Methods
    Public Function GetByIndex(ByVal index As Int32) As PriceVolume
        Dim loLine As MsgMarketDepthD.DepthLine

        ' An index outside the list throws from the List(Of T) indexer; a Nothing entry gives
        ' Nothing instead of a PriceVolume.
        loLine = moList(index)

        If (loLine Is Nothing) Then
            Return Nothing
        Else
            Return New PriceVolume(moMarket, loLine.Price, loLine.Volume, loLine.NumOfOrders, mbImplied)
        End If
    End Function

    ' This method is very inefficient
    <Obsolete("This method is very inefficient.")>
    Public Function GetByPrice(ByVal poPrice As Price) As PriceVolume
        ' Returns the first line whose price equals the one asked for, or Nothing when none
        ' matches after scanning the whole list.
        For Each loLine As MsgMarketDepthD.DepthLine In moList
            If (loLine IsNot Nothing AndAlso loLine.Price.Equals(poPrice)) Then
                Return New PriceVolume(moMarket, loLine.Price, loLine.Volume, loLine.NumOfOrders, mbImplied)
            End If
        Next
        Return Nothing
    End Function

    ' Properties
    Public ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

End Class
