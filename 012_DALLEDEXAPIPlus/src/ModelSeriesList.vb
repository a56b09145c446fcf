''' <summary>
''' Holds a contract's model series keyed by SeriesID in a concurrent dictionary. It re-raises each
''' stored series' SeriesUpdate as its own SeriesUpdate, adding the owning contract. UpdateSeries
''' and RemoveSeries keep the event wiring in step with the dictionary. A series that is replaced or
''' removed is unhooked, so it no longer raises events through this list. Lookups for unknown IDs
''' return False or Nothing rather than throwing. Enumeration yields the stored series.
''' </summary>
Public Class ModelSeriesList
  Implements IEnumerable(Of ModelSeriesBase)

  Private moSeriesList As New System.Collections.Concurrent.ConcurrentDictionary(Of String, ModelSeriesBase)
  Private moContract As Contract

  Public Event SeriesUpdate(contract As Contract, series As ModelSeriesBase)
  Public Sub New(contract As Contract)
    moContract = contract
  End Sub

  Public Function RemoveSeries(seriesid As String) As Boolean
    Dim ret = False
    Dim oSeries As ModelSeriesBase = Nothing
    If moSeriesList.TryRemove(seriesid, oSeries) Then
      ret = True
      ' The handler is unhooked only when the removal actually happened, so a second remove of the
      ' same ID does nothing.
      RemoveHandler oSeries.SeriesUpdate, AddressOf SeriesUpdateHandler
    End If
    Return ret
  End Function

  Public ReadOnly Property Count As Integer
    Get
      Return moSeriesList.Count
    End Get
  End Property

  Private Sub SeriesUpdateHandler(series As ModelSeriesBase)
    ' Adds the contract this list was built for, so subscribers know which contract the series
    ' belongs to.
    RaiseEvent SeriesUpdate(moContract, series)
  End Sub

  Public Function UpdateSeries(series As ModelSeriesBase) As ModelSeriesBase
    Dim oSeries As ModelSeriesBase = Nothing
    ' Passing the instance that is already stored unhooks it here and hooks it again below,
    ' leaving exactly one subscription.
    If moSeriesList.TryGetValue(series.SeriesID, oSeries) Then
      'remove event to old series
      RemoveHandler oSeries.SeriesUpdate, AddressOf SeriesUpdateHandler
    End If

    ' The indexer assignment adds a new entry or overwrites the existing one for that SeriesID.
    moSeriesList.Item(series.SeriesID) = series
    'assign event to series 
    AddHandler series.SeriesUpdate, AddressOf SeriesUpdateHandler

    Return series
  End Function

  Public Function TryGetSeries(seriesid As String, ByRef series As ModelSeriesBase) As Boolean
    Return moSeriesList.TryGetValue(seriesid, series)
  End Function

  Public Function TryGetProfile(seriesid As String, expirydate As Integer, ByRef profile As VolatilityProfileBase) As Boolean
    Dim ret As Boolean = False
    Dim oSeries As ModelSeriesBase = Nothing
    If TryGetSeries(seriesid, oSeries) Then
      ' Returns False, leaving profile unassigned, when the series ID is unknown.
      ret = oSeries.TryGetProfile(expirydate, profile)
    End If
    Return ret
  End Function


  Public Function HasSeries(seriesid As String) As Boolean
    Return moSeriesList.ContainsKey(seriesid)
  End Function

  Default Public ReadOnly Property Item(seriesid As String) As ModelSeriesBase
    Get
      Dim oSeries As ModelSeriesBase = Nothing
      ' An unknown ID yields Nothing instead of raising an exception.
      moSeriesList.TryGetValue(seriesid, oSeries)
      Return oSeries
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ModelSeriesBase) Implements System.Collections.Generic.IEnumerable(Of ModelSeriesBase).GetEnumerator
    ' ConcurrentDictionary.Values is a snapshot, so adds and removes during enumeration do not
    ' affect the loop.
    Return moSeriesList.Values.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moSeriesList.Values.GetEnumerator()
  End Function
End Class
