' The firm and exchange filter lists the grids fill (one drop-down item per firm or exchange, named
' by its ID as the grids' firm and exchange columns hold it).
Partial Public Module modGlobal

    ''' <summary>Fills a filter drop-down with the user's firms, one item per firm named by its ID (the grids' firm column).</summary>
    Public Sub PopulateFirmList(ByVal poList As DropDownLabelCheckBox)
        poList.Clear()
        For Each loItem As DropDownItem In FirmItems(poList.Name)
            poList.Add(loItem)
        Next
    End Sub

    Public Sub PopulateFirmList(ByVal poList As DropDownCheckBox)
        poList.Clear()
        For Each loItem As DropDownItem In FirmItems(poList.Name)
            poList.Add(loItem)
        Next
    End Sub

    ''' <summary>Fills a filter drop-down with the loaded exchanges, one item per exchange named by its ID (the grids' exchange column).</summary>
    Public Sub PopulateExchangeList(ByVal poList As DropDownLabelCheckBox)
        poList.Clear()
        If GlobalCore Is Nothing Then Exit Sub
        For Each loExchange As Exchange In GlobalCore.Host.MarketData.Exchanges
            poList.Add(New DropDownItem(loExchange.ExchangeID, poList.Name, loExchange.ExchangeID, Nothing, Nothing, loExchange.Description))
        Next
    End Sub

    Private Function FirmItems(ByVal psListName As String) As List(Of DropDownItem)
        Dim loItems As New List(Of DropDownItem)
        If GlobalCore IsNot Nothing AndAlso GlobalCore.FirmsUnsorted IsNot Nothing Then
            For Each loFirm As Firm In GlobalCore.FirmsUnsorted
                loItems.Add(New DropDownItem(loFirm.iu, psListName, loFirm.iu))
            Next
        End If
        Return loItems
    End Function

End Module
