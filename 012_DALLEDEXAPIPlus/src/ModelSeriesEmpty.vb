''' <summary>
''' Stands in for a contract that has no stored series data. It builds a config named after the
''' contract and reports itself as empty and always in use. It creates blank profiles on request
''' without keeping them. GetProfileOrFirst checks the shared profile list under the sync lock and
''' otherwise makes a new VolatilityProfileEmpty for the requested expiry. The save and expiry-data
''' queries return empty results, so nothing from this series produces records to store.
''' </summary>
Public Class ModelSeriesEmpty
  Inherits ModelSeriesBase


  Public Sub New(contract As Contract)
    ' The config is built with a callback that calls UpdateModel, and the constructor calls
    ' UpdateModel again at the end once the contract is set.
    moConfig = New SeriesConfig(Sub(config As SeriesConfig) UpdateModel())
    Config.Name = $"empty ({contract.ContractID})"
    ' The ID joins the exchange ID, the contract ID and "_Empty", so exchange X with contract C
    ' gives "X_C_Empty".
    Config.SeriesID = $"{contract.ExchangeID}_{contract.ContractID}_Empty"
    moContract = contract

    SetDeleted(Deleted.DeletedNone)

    UpdateModel()
  End Sub

  Friend Overrides Function TryCreateProfile(expirydate As Integer, ByRef profile As VolatilityProfileBase) As Boolean
    ' The new profile is not added to moProfileList, so each call returns a fresh instance.
    profile = New VolatilityProfileEmpty(Me, expirydate)
    Return True
  End Function

  Public Overloads Overrides Function GetProfileOrFirst(expirydate As Integer) As VolatilityProfileBase
    Dim oProfile As VolatilityProfileBase = Nothing

    moSyncController.EnterLock("ModelSeriesEmpty::GetProfileOrFirst")
    Try
      ' On a miss, a new empty profile is created each time, so repeated calls for the same expiry
      ' give different objects.
      If Not moProfileList.TryGetValue(expirydate, oProfile) Then Call TryCreateProfile(expirydate, oProfile)
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesEmpty::GetProfile SeriesID={SeriesID} Error:{ex.ToString}", "Error")
    Finally
      ' The lock is released in Finally, so an exception only gets logged and Nothing is returned.
      moSyncController.ExitLock("ModelSeriesEmpty::GetProfileOrFirst")
    End Try
    Return oProfile
  End Function

  Public Overloads Overrides Function GetFirstProfile() As VolatilityProfileBase
    Dim oProfile As VolatilityProfileBase = Nothing
    moSyncController.EnterLock("ModelSeriesEmpty::GetFirstProfile")

    Try
      ' Looks up expiry 0 through TryGetProfile and returns whatever that lookup sets.
      Call TryGetProfile(0, oProfile)
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesEmpty::GetFirstProfile SeriesID={SeriesID} Error:{ex.ToString}", "Error")
    Finally
      moSyncController.ExitLock("ModelSeriesEmpty::GetFirstProfile")
    End Try
    Return oProfile
  End Function

  Public Overrides Function IsEmpty() As Boolean
    Return True
  End Function

  Public Overrides Function ToString() As String
    Return Config.Name
  End Function

  Public Overrides Sub SetDeleted(deleted As Deleted)

  End Sub

  Public Overrides Function InUse() As Boolean
    Return True
  End Function

  Public Overrides Function GetSaveRequiredExpiries(compare As ModelSeriesBase) As HashSet(Of Integer)
    Return New HashSet(Of Integer)
  End Function

  Public Overrides Function GetExpiryData() As SortedList(Of Integer, MarketData.ExpiryData)
    Return New SortedList(Of Integer, MarketData.ExpiryData)
  End Function

  Public Overrides Function TryGetExpiryData(expirydate As Integer, ByRef expirydata As MarketData.ExpiryData) As Boolean
    Return False
  End Function
End Class
