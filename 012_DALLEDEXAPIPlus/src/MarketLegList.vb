' Gives indexed access to a strategy's legs and finds where the legs change group.
' MarketLegListReal builds each MarketLeg on first request from a leg definition in a market
' details message, resolving the leg's market through the host's market data. Built legs are kept
' in a concurrent dictionary keyed by index. A leg whose definition or market is not yet available
' comes back as Nothing and is not cached, so a later request tries again.
Imports System.Collections.Concurrent

Public MustInherit Class MarketLegList
    Friend Sub New(ByVal poHost As Host, ByVal poMarket As APIPlus.Market)
        Me.Host = poHost
        Me.Market = poMarket
    End Sub
    Public MustOverride ReadOnly Property Count As Integer
    Default Public MustOverride ReadOnly Property Item(ByVal index As Integer) As MarketLeg
    Protected ReadOnly Host As Host
    Protected ReadOnly Market As APIPlus.Market

    ''' <summary>
    ''' Scans forward from startindex for the first leg whose Group differs; for example, groups
    ''' 0,0,1 from index 0 give 2. Returns -1 when startindex is past the end, when no change is
    ''' found, or when a Nothing leg is met first.
    ''' </summary>
    Public Function GetNextGroup(ByVal startindex As Integer) As Integer
        If (startindex >= Me.Count) Then
            Return -1
        End If

        Dim loLeg As MarketLeg = Me.Item(startindex)
        If loLeg Is Nothing Then
            Return -1
        End If
        For loop1 As Integer = startindex + 1 To Me.Count - 1
            Dim loNext As MarketLeg = Me.Item(loop1)
            If loNext Is Nothing Then
                Return -1
            End If
            If (loNext.Group <> loLeg.Group) Then
                Return loop1
            End If
        Next loop1
        Return -1
    End Function
End Class
Public Class MarketLegListReal
    Inherits MarketLegList

    Friend Sub New(ByVal poHost As Host, ByVal poMarket As APIPlus.Market, ByVal poLegs As Messages.MsgMarketDetails.LegList)
        MyBase.New(poHost, poMarket)

        moLegs = poLegs
    End Sub

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return moLegs.Count
        End Get
    End Property
    Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As MarketLeg
        Get
            Dim loLeg As MarketLeg = Nothing
            If moDic.TryGetValue(index, loLeg) Then
                'found!
                Return loLeg
            End If

            Dim loItem As DALLEDEX.Messages.MsgMarketDetails.LegItem = moLegs.Item(index)
            If loItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(loItem.MarketID) Then
                Dim loLegMarket As APIPlus.Market = Host.MarketData.Markets(loItem.MarketID)
                If loLegMarket IsNot Nothing Then
                    loLeg = New MarketLeg(loLegMarket, loItem.Volume, loItem.Delta, loItem.Price, loItem.Group)
                    moDic(index) = loLeg
                Else
                    Trace.WriteLine(String.Format("MarketLegListReal::Item [{0}] Market [{1}] not found!", Market.MarketID, loItem.MarketID), "Error")
                End If
            Else
                Trace.WriteLine(String.Format("MarketLegListReal::Item [{0}] leg defintion [{1}] missing! Stack {2}", Market.MarketID, index, Environment.StackTrace), "Error")

            End If
            Return loLeg
        End Get
    End Property
    Private moLegs As Messages.MsgMarketDetails.LegList
    Private moDic As New ConcurrentDictionary(Of Integer, MarketLeg)
End Class
