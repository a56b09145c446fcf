' Describes one quoteboard tab by its name, display text, optional parent text and a callback that
' adds a market to that tab; the callback is handed this tab info along with the market.
Imports System.Windows.Forms
Imports DALLEDEX.T4Grid
Imports T4.Chart

Public Class QuoteboardTabInfo
    Public ReadOnly Property Name As String = ""
    Public ReadOnly Property Text As String = ""
    Public ReadOnly Property ParentText As String = ""
    Public ReadOnly Property AddMarketToTab As Action(Of QuoteboardTabInfo, APIPlus.Market)

    Public Sub New(name As String, text As String, parenttext As String, addtab As Action(Of QuoteboardTabInfo, APIPlus.Market))
        Me.Name = name
        Me.Text = text
        Me.ParentText = parenttext
        Me.AddMarketToTab = addtab
    End Sub

    Public Overrides Function ToString() As String
        ' Parent text that is null, empty or whitespace is left out, so ParentText "Futures" with
        ' Text "Energy" gives "Futures - Energy", while a blank ParentText gives just "Energy".
        If String.IsNullOrWhiteSpace(Me.ParentText) Then Return Me.Text
        Return Me.ParentText & " - " & Me.Text
    End Function

End Class
