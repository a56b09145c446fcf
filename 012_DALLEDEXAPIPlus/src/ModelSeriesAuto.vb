' Keeps an automatically configured model series for one contract, whose volatility profiles are
' fed by contract skew messages instead of stored data. Incoming skew messages are cached per
' expiry in moSkews and applied at once to any profile that already exists. Profiles are created
' on demand by TryGetProfile, which replays the cached skew into the new profile before refreshing
' its calculator. Caching, lookup and creation all run under the base class's moSyncController, so
' they do not interleave. Storage-related members return empty results, so this series reports
' nothing to save or compare beyond its identity.
Imports DALLEDEX.Messages
Imports DALLEDEX.OptionsCalculator
Imports DALLEDEX.OptionsMath.Models

Public Class ModelSeriesAuto
    Inherits ModelSeriesBase

    Private moDataOrigCache As ContractSkewData

    ''' <summary>
    ''' Holds only the most recent skew message per expiry date, because a newer message for the
    ''' same date overwrites the older one. TryCreateProfile reads it to seed profiles created after
    ''' their message arrived.
    ''' </summary>
    Private moSkews As New Dictionary(Of Integer, MsgContractSkew2.Expiry)

    ''' <summary>
    ''' Names and identifies the series from the contract: exchange "E1" and contract "C1" give
    ''' SeriesID "E1_C1_auto". The AttachSeriesConfigEx hook runs last, so it sees these values
    ''' already set.
    ''' </summary>
    Public Sub New(contract As Contract)
        MyBase.New(contract)
        Config.Name = String.Format("auto ({0})", contract.ContractID)
        Config.SeriesID = String.Format("{0}_{1}_auto", contract.ExchangeID, contract.ContractID)
        Config.ModelType = contract.Details.Strike.ModelType
        If Contract.AttachSeriesConfigEx IsNot Nothing Then
            Contract.AttachSeriesConfigEx.Invoke(contract, Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Uses the "autopreviousday" suffix, for example "E1_C1_autopreviousday", so its ID does not
    ''' collide with the ordinary auto series of the same contract.
    ''' </summary>
    Public Sub New(contract As Contract, previoustradedate As Boolean)
        MyBase.New(contract)
        Config.Name = String.Format("auto ({0} - Previous Day)", contract.ContractID, previoustradedate)
        Config.SeriesID = String.Format("{0}_{1}_autopreviousday", contract.ExchangeID, contract.ContractID)
        If Contract.AttachSeriesConfigEx IsNot Nothing Then
            Contract.AttachSeriesConfigEx.Invoke(contract, Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' A message for an expiry with no profile is only cached. SeriesUpdate fires only when an
    ''' existing profile was updated. It runs under the lock TryGetProfile creates profiles
    ''' under: a profile made on another thread as the skew comes gets it after its refresh,
    ''' which would otherwise write back the empty knots it read before the skew.
    ''' </summary>
    Public Overrides Sub ProcessContractSkewExpiry(poMessage As MsgContractSkew2.Expiry)
        If poMessage Is Nothing Then Exit Sub
        Dim data As New ContractSkewData(poMessage)
        Dim profile As VolatilityProfileBase = Nothing
        Dim profileauto As VolatilityProfileAuto = Nothing
        Dim fireupdate As Boolean = False
        moSyncController.EnterLock("ModelSeriesAuto::ProcessContractSkewExpiry")
        Try
            ' The message is cached before the profile check and inside the lock, so a
            ' TryGetProfile that creates this expiry's profile next finds the message and replays
            ' it.
            moSkews(poMessage.ExpiryDate) = poMessage
            If moProfileList.TryGetValue(data.ExpiryDate, profile) Then
                profile.ProcessContractSkewExpiry(poMessage)
                fireupdate = True
            End If
        Finally
            moSyncController.ExitLock("ModelSeriesAuto::ProcessContractSkewExpiry")
        End Try
        ' Raised after the lock is released, so SeriesUpdate handlers, such as linked series
        ' pulling updates, run without this series' lock held.
        If fireupdate Then
            RaiseSeriesUpdate()
        End If
    End Sub

    Public Overrides Function IsAuto() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Lookup and creation share one locked section, so two threads asking for the same missing
    ''' expiry end up with a single profile. GetFirstProfile calls this while already holding the
    ''' same lock, so the code relies on SyncController letting a thread re-enter.
    ''' </summary>
    Public Overrides Function TryGetProfile(expirydate As Integer, ByRef profile As VolatilityProfileBase) As Boolean
        Dim done As Boolean = False
        moSyncController.EnterLock("ModelSeriesAuto::GetProfile")
        Try
            done = moProfileList.TryGetValue(expirydate, profile)
            If Not done Then
                done = TryCreateProfile(expirydate, profile)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ModelSeriesAuto::GetProfile SeriesID={0} Error:{1}", Me.SeriesID, ex.ToString, "Error"))
        Finally
            moSyncController.ExitLock("ModelSeriesAuto::GetProfile")
        End Try
        Return done
    End Function

    ''' <summary>
    ''' Expects moSyncController to be held by the caller, as TryGetProfile does, since it reads and
    ''' writes moProfileList and moSkews. Returns False without creating anything when the contract
    ''' has no expiry for the date.
    ''' </summary>
    Friend Overrides Function TryCreateProfile(expirydate As Integer, ByRef profile As VolatilityProfileBase) As Boolean
        Dim success As Boolean = False
        Try
            Dim expiryobj As ContractExpiry = Contract.Expiries(expirydate)
            If expiryobj IsNot Nothing Then
                profile = New VolatilityProfileAuto(Me, expirydate)
                ' The profile is stored before the skew replay and the profile config hook, so it
                ' is already in the list while they run.
                moProfileList(expirydate) = profile
                Dim lastdata As MsgContractSkew2.Expiry = Nothing
                If moSkews.TryGetValue(expirydate, lastdata) Then
                    profile.ProcessContractSkewExpiry(lastdata)
                End If
                SetDeleted(Deleted)
                If Contract.AttachProfileConfigEx IsNot Nothing Then
                    Contract.AttachProfileConfigEx.Invoke(Me.Contract, profile, Nothing)
                End If
                ' Refreshed last, after the cached skew and the config hook have been applied, so
                ' the calculator is built from the profile's final state.
                profile.RefreshVolatilityCalculator()
                success = True
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ModelSeriesAuto::TryCreateProfile SeriesID={0} Error:{1}", Me.SeriesID, ex.ToString, "Error"))
        End Try
        Return success
    End Function

    Public Overrides Function ToString() As String
        Return Config.Name
    End Function

    ''' <summary>
    ''' The body is empty, so the auto series keeps no deleted state and pushes none to its
    ''' profiles. The base constructor's SetDeleted(Deleted.Active) call also lands here, so Deleted
    ''' keeps its field default.
    ''' </summary>
    Public Overrides Sub SetDeleted(deleted As Deleted)

    End Sub

    Public Overrides Function InUse() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Nothing is stored for an auto series, so no expiries ever need saving.
    ''' </summary>
    Public Overrides Function GetSaveRequiredExpiries(compare As ModelSeriesBase) As HashSet(Of Integer)
        Return New HashSet(Of Integer)
    End Function

    ''' <summary>
    ''' Returns an empty list, so Equals1 in the base compares two auto series on Deleted, Contract,
    ''' Firm and SeriesID alone.
    ''' </summary>
    Public Overrides Function GetExpiryData() As SortedList(Of Integer, MarketData.ExpiryData)
        Return New SortedList(Of Integer, MarketData.ExpiryData)
    End Function

    ''' <summary>
    ''' Always reports no data and leaves expirydata unchanged.
    ''' </summary>
    Public Overrides Function TryGetExpiryData(expirydate As Integer, ByRef expirydata As MarketData.ExpiryData) As Boolean
        Return False
    End Function

    Private Function TryGetBestCurves(profile As VolatilityProfileBase, ByRef curves As Integer) As Boolean
        Dim blarg As Boolean
        Dim hitcount As Boolean = False
        If Not profile.IsEmpty Then
            Dim count As Integer = 0
            Dim avgdist As Double = 0
            Dim over As Integer = 0
            Dim under As Integer = 0
            profile.Config.MaxCurves = 4
            For Each v As VolatilityItem In profile.Config.Knots.Values
                Dim dist As Double = (profile.VolCalc.GetVolatility(v.StrikeCash) - v.Volatility)
                If dist > 0 Then
                    over += 1
                Else
                    under += 1
                End If
                ' Incremental mean of absolute distances. With distances 0.02 and then -0.04,
                ' avgdist becomes 0.02 and then (0.02*1 + 0.04)/2 = 0.03.
                avgdist = ((avgdist * count) + Math.Abs(dist)) / (count + 1)
                count += 1
            Next
            Trace.WriteLine(String.Format("TryGetBestCurves AvgDist={0} Over={1} Under={2} Curves=4", avgdist, over, under))
            count = 0
            avgdist = 0
            over = 0
            under = 0
            profile.Config.MaxCurves = 8
            For Each v As VolatilityItem In profile.Config.Knots.Values
                Dim dist As Double = (profile.VolCalc.GetVolatility(v.StrikeCash) - v.Volatility)
                If dist > 0 Then
                    over += 1
                Else
                    under += 1
                End If
                avgdist = ((avgdist * count) + Math.Abs(dist)) / (count + 1)
                count += 1
            Next
            Trace.WriteLine(String.Format("TryGetBestCurves AvgDist={0} Over={1} Under={2} Curves=8", avgdist, over, under))
            count = 0
            avgdist = 0
            over = 0
            under = 0
            profile.Config.MaxCurves = 16
            For Each v As VolatilityItem In profile.Config.Knots.Values
                Dim dist As Double = (profile.VolCalc.GetVolatility(v.StrikeCash) - v.Volatility)
                If dist > 0 Then
                    over += 1
                Else
                    under += 1
                End If
                avgdist = ((avgdist * count) + Math.Abs(dist)) / (count + 1)
                count += 1
            Next
            Trace.WriteLine(String.Format("TryGetBestCurves AvgDist={0} Over={1} Under={2} Curves=16", avgdist, over, under))
        End If
        Return blarg
    End Function
End Class
