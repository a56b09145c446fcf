Imports DALLEDEX.T4Spreader
Imports DALLEDEX.T4Spreader.Quoting

''' <summary>
''' A strategy's quote snapshot: the implied bid and offer prices its legs make, best first, one
''' pair a line. RefreshSnapshot takes a new snapshot of the same strategy.
''' </summary>
Public Class frmQuoteSnapshotPopup
    Inherits frmTheme

    ''' <summary>
    ''' The snapshot now on show. RefreshSnapshot replaces it, and the Snapshot property returns it.
    ''' </summary>
    Private moSnapshot As QuoteSnapshot
    Friend WithEvents lvPrices As ListView

    Public Sub New(ByVal poSnapshot As QuoteSnapshot)
        MyBase.New()
        moSnapshot = poSnapshot
        lvPrices = New ListView()
        lvPrices.Dock = DockStyle.Fill
        lvPrices.View = View.Details
        lvPrices.FullRowSelect = True
        lvPrices.HeaderStyle = ColumnHeaderStyle.Nonclickable
        ' Two right-aligned columns, each 110 pixels wide: bids on the left, offers on the right.
        lvPrices.Columns.Add(ResourceManager.GetResourceString(Me.GetType(), "Bid"), 110, HorizontalAlignment.Right)
        lvPrices.Columns.Add(ResourceManager.GetResourceString(Me.GetType(), "Offer"), 110, HorizontalAlignment.Right)
        Controls.Add(lvPrices)
        ClientSize = New Size(240, 260)
        ShowInTaskbar = False
        ' The title names the strategy only when the snapshot carries a definition.
        If poSnapshot IsNot Nothing AndAlso poSnapshot.SpreadDefinition IsNot Nothing Then
            Text = String.Format("{0} - {1}", ResourceManager.GetResourceString(Me.GetType(), "Quote Snapshot"), poSnapshot.SpreadDefinition.Description)
        Else
            Text = ResourceManager.GetResourceString(Me.GetType(), "Quote Snapshot")
        End If
        ShowSnapshot()
    End Sub

    Public ReadOnly Property Snapshot As QuoteSnapshot
        Get
            Return moSnapshot
        End Get
    End Property

    ''' <summary>Takes the strategy's snapshot again (same strategy and spreader market) and shows it.</summary>
    Public Sub RefreshSnapshot()
        Try
            If moSnapshot IsNot Nothing AndAlso moSnapshot.SpreadDefinition IsNot Nothing Then
                ' A new snapshot is taken from the same definition.
                Dim loNew As QuoteSnapshot = Spreader.GetStrategySnapshots(moSnapshot.SpreadDefinition, Nothing)
                ' When the spreader returns Nothing, the old snapshot stays and is redrawn.
                If loNew IsNot Nothing Then
                    ' The old snapshot's market and definition are copied onto the new one, so
                    ' later refreshes keep pointing at the same strategy and spreader market.
                    loNew.SpreadMarket = moSnapshot.SpreadMarket
                    loNew.SpreadDefinition = moSnapshot.SpreadDefinition
                    moSnapshot = loNew
                End If
            End If
            ShowSnapshot()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub ShowSnapshot()
        ' EndUpdate sits in Finally, so the list repaints even after the early Exit Sub or an
        ' exception.
        lvPrices.BeginUpdate()
        Try
            lvPrices.Items.Clear()
            ' With no snapshot the list is simply left empty.
            If moSnapshot Is Nothing Then Exit Sub
            Dim loBids As List(Of String) = moSnapshot.Bids
            Dim loOffers As List(Of String) = moSnapshot.Offers
            ' The row count is that of the longer list, and the shorter side is padded with blank
            ' cells. For example, 3 bids and 1 offer give 3 rows, and rows 2 and 3 have empty
            ' offer cells.
            For i As Integer = 0 To Math.Max(loBids.Count, loOffers.Count) - 1
                Dim loItem As New ListViewItem(If(i < loBids.Count, loBids(i), ""))
                loItem.SubItems.Add(If(i < loOffers.Count, loOffers(i), ""))
                lvPrices.Items.Add(loItem)
            Next
        Finally
            lvPrices.EndUpdate()
        End Try
    End Sub
End Class
