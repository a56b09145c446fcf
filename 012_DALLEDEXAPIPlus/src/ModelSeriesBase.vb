' Provides the shared machinery of a model series: a set of volatility profiles for one contract,
' keyed and sorted by integer expiry date, plus the option-pricing model built from the series
' configuration. Profiles are looked up or created on demand through TryGetProfile and the
' overridable TryCreateProfile, and moSyncController serializes access to the profile list. A
' SeriesConfig callback rebuilds the model through UpdateModel, which then refreshes the
' calculator of each listed profile. Changes are announced through SeriesUpdate, which a series
' linked by LinkParent listens to so it can pull updates from its parent.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Management
Imports System.Xml

Imports DALLEDEX.Messages
Imports DALLEDEX.OptionsCalculator
Imports DALLEDEX.OptionsMath.Models

Public MustInherit Class ModelSeriesBase
    Implements IEnumerable(Of VolatilityProfileBase)
    Implements IEquatable(Of ModelSeriesBase)

    ''' <summary>
    ''' Keeps the loader referenced while LinkParent's callback is pending; the callback sets it
    ''' back to Nothing when it finishes.
    ''' </summary>
    Private moLinkParentContractLoader As ContractMarketsLoader

    ''' <summary>
    ''' Raised only through RaiseSeriesUpdate. LinkParent subscribes child series to their parent's
    ''' event.
    ''' </summary>
    Public Event SeriesUpdate(series As ModelSeriesBase)

    Public MustOverride Function GetSaveRequiredExpiries(compare As ModelSeriesBase) As HashSet(Of Integer)
    Public MustOverride Function GetExpiryData() As SortedList(Of Integer, MarketData.ExpiryData)
    Public MustOverride Function TryGetExpiryData(expirydate As Integer, ByRef expirydata As MarketData.ExpiryData) As Boolean

    ''' <summary>
    ''' Sorted ascending by expiry date. Creation paths guard it with moSyncController, but Count,
    ''' ContainsProfile and both enumerators read it without taking the lock.
    ''' </summary>
    Protected moProfileList As New SortedList(Of Integer, VolatilityProfileBase)
    Friend ReadOnly Property ProfileList As SortedList(Of Integer, VolatilityProfileBase)
        Get
            Return moProfileList
        End Get
    End Property
    Public Overridable Sub ProcessContractSkewExpiry(poMessage As MsgContractSkew2.Expiry)
    End Sub

    ''' <summary>
    ''' When SuppressUpdateEvent is True, the event is dropped; this method does not queue it for
    ''' later.
    ''' </summary>
    Protected Friend Sub RaiseSeriesUpdate()
        If Not SuppressUpdateEvent Then
            RaiseEvent SeriesUpdate(Me)
        End If
    End Sub

    Public Function ContainsProfile(expiry As Integer) As Boolean
        Return moProfileList.ContainsKey(expiry)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return moProfileList.Count
        End Get
    End Property

    ''' <summary>
    ''' Both enumerators walk the profiles in ascending expiry order. SetDeleted relies on them
    ''' through For Each over Me.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moProfileList.Values.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As IEnumerator(Of VolatilityProfileBase) Implements IEnumerable(Of VolatilityProfileBase).GetEnumerator
        Return moProfileList.Values.GetEnumerator()
    End Function

    ''' <summary>
    ''' Finds an existing profile or asks TryCreateProfile to build one, both under the lock. An
    ''' exception is logged and the method returns whatever done held at that point, normally False.
    ''' </summary>
    Public Overridable Function TryGetProfile(expirydate As Integer, ByRef profile As VolatilityProfileBase) As Boolean
        Dim done As Boolean = False
        moSyncController.EnterLock("ModelSeriesBase::GetProfile")
        Try
            done = moProfileList.TryGetValue(expirydate, profile)
            If Not done Then
                done = TryCreateProfile(expirydate, profile)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ModelSeriesBase::GetProfile SeriesID={0} Error:{1}", Me.SeriesID, ex.ToString, "Error"))
        Finally
            moSyncController.ExitLock("ModelSeriesBase::GetProfile")
        End Try
        Return done
    End Function

    ''' <summary>
    ''' Falls back to the contract's first expiry when expirydate is unknown. If the contract has no
    ''' expiries, expiry stays Nothing, the dereference below throws, the exception is logged, and
    ''' the method returns Nothing.
    ''' </summary>
    Public Overridable Function GetProfileOrFirst(expirydate As Integer) As VolatilityProfileBase
        Dim profile As VolatilityProfileBase = Nothing
        moSyncController.EnterLock("ModelSeriesBase::GetProfileOrFirst")
        Try
            Dim expiry As ContractExpiry = moContract.Expiries(expirydate)
            If expiry Is Nothing Then
                moContract.Expiries.TryGetFirstExpiry(expiry)
            End If
            ' Calls TryCreateProfile directly because this method already holds the lock that
            ' TryGetProfile would take.
            If Not moProfileList.TryGetValue(expiry.ExpiryDate, profile) Then
                TryCreateProfile(expiry.ExpiryDate, profile)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ModelSeriesBase::GetProfile SeriesID={0} Error:{1}", Me.SeriesID, ex.ToString, "Error"))
        Finally
            moSyncController.ExitLock("ModelSeriesBase::GetProfileOrFirst")
        End Try
        Return profile
    End Function

    ''' <summary>
    ''' The Throw below is caught by this method's own Catch, so a contract without expiries yields
    ''' Nothing and a trace line, not an exception to the caller.
    ''' </summary>
    Public Overridable Function GetFirstProfile() As VolatilityProfileBase
        Dim profile As VolatilityProfileBase = Nothing
        moSyncController.EnterLock("ModelSeriesBase::GetFirstProfile")
        Try
            Dim expiry As ContractExpiry = Nothing
            If moContract.Expiries.TryGetFirstExpiry(expiry) Then
                TryGetProfile(expiry.ExpiryDate, profile)
            Else
                Throw New Exception("ModelSeriesBase::GetFirstProfile Error:  A Series requires a contract with at least one expiry.")
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ModelSeriesBase::GetFirstProfile SeriesID={0} Error:{1}", Me.SeriesID, ex.ToString, "Error"))
        Finally
            moSyncController.ExitLock("ModelSeriesBase::GetFirstProfile")
        End Try
        Return profile
    End Function

    ''' <summary>
    ''' The base creates nothing; subclasses that build profiles override this and are called with
    ''' the lock held.
    ''' </summary>
    Friend Overridable Function TryCreateProfile(expirydate As Integer, ByRef profile As VolatilityProfileBase) As Boolean
        Return False
    End Function

    Friend Overridable Function TryCreateProfile(node As XmlNode, ByRef profile As VolatilityProfileBase) As Boolean
        Return False
    End Function

    Public Overridable Sub RemoveProfile(expirydate As Integer)
    End Sub

    Public Overridable Function TryCopySeries(ByRef destination As ModelSeriesBase) As Boolean
        Return False
    End Function

    Public Overridable Function UpdateFromSeries(ByRef source As ModelSeriesBase) As Boolean
        Return False
    End Function

    Protected Overridable Sub UpdateFromLinkedSeries(ByRef source As ModelSeriesBase, suppresssave As Boolean)
    End Sub

    Friend Property SuppressUpdateEvent As Boolean = False

    ''' <summary>
    ''' One lock per series. It guards moProfileList in the lookup, create and snapshot paths.
    ''' </summary>
    Protected moSyncController As New SyncController("ModelSeriesBase.Monitor_Settings")
    Friend ReadOnly Property SyncController As SyncController
        Get
            Return moSyncController
        End Get
    End Property

    Private moModel As ModelBase = Nothing
    Public ReadOnly Property Model As ModelBase
        Get
            Return moModel
        End Get
    End Property
    ''' <summary>
    ''' Disposes the previous model before building the replacement, so Model never keeps a disposed
    ''' instance once construction succeeds. The constructors call it, and the SeriesConfig callback
    ''' calls it on config changes.
    ''' </summary>
    Protected Sub UpdateModel()
        Try
            If moModel IsNot Nothing Then moModel.Dispose()
            With moConfig
                ' Year length handed to every model: 252 under Bus252, otherwise 365.
                Dim dteyear As Integer = 365
                If .DTECalcType = DaysToExpiryCalculationType.Bus252 Then
                    dteyear = 252
                End If
                ' Case Else covers EBAWAmericanApprox and any model type not listed above.
                Select Case .ModelType
                    Case ModelType.BlackScholesMerton
                        moModel = New BlackScholesMertonModel(.RiskFreeRate, .RiskFreeRateType, .CostOfCarry, .CostOfCarryType, dteyear)
                    Case ModelType.CRRBinomial
                        moModel = New CRRBinomialModel(.RiskFreeRate, .RiskFreeRateType, .CostOfCarry, .CostOfCarryType, dteyear)
                    Case ModelType.BjerksundStensland93
                        moModel = New BjerksundStensland93(.RiskFreeRate, .RiskFreeRateType, .CostOfCarry, .CostOfCarryType, dteyear)
                    Case ModelType.EurodollarBlack
                        moModel = New EurodollarBlack(.RiskFreeRate, .RiskFreeRateType, .CostOfCarry, .CostOfCarryType, dteyear)
                    Case ModelType.Bachelier
                        ' Bachelier is the only model here that also takes BasisCash.
                        moModel = New Bachelier(.RiskFreeRate, .RiskFreeRateType, .CostOfCarry, .CostOfCarryType, dteyear, .BasisCash)
                    Case Else 'ModelType.EBAWAmericanApprox
                        moModel = New EBAWAmericanApproxModel(.RiskFreeRate, .RiskFreeRateType, .CostOfCarry, .CostOfCarryType, dteyear)
                End Select
            End With

            ' Snapshots the profiles under the lock; profiles added after the snapshot are not
            ' refreshed by this pass.
            Dim profilelist As New List(Of VolatilityProfileBase)
            moSyncController.EnterLock("ModelSeriesBase::UpdateModel")
            Try
                profilelist.AddRange(moProfileList.Values)
            Catch ex As Exception
                Trace.WriteLine(String.Format("ModelSeriesBase::UpdateModel SeriesID={0} Error:{1}", Me.SeriesID, ex.ToString, "Error"))
            Finally
                moSyncController.ExitLock("ModelSeriesBase::UpdateModel")
            End Try
            For Each p In profilelist  'we have to call this outside the lock because of deadlock issues between contract and series
                p.RefreshVolatilityCalculator()
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("ModelSeriesBase::UpdateModel SeriesID={0} Error:{1}", Me.SeriesID, ex.ToString, "Error"))
        End Try
    End Sub


    Private moDeleted As Deleted = CType(0, Deleted)
    Public ReadOnly Property Deleted As Deleted
        Get
            Return moDeleted
        End Get
    End Property
    ''' <summary>
    ''' Propagates the state to each listed profile. If this series is the contract's analyzer or
    ''' trade series and is no longer Active, the contract clears that slot.
    ''' </summary>
    Public Overridable Sub SetDeleted(deleted As Deleted)
        ' Set before the checks below, because they read the new value back through
        ' Contract.AnalyzerSeries.Deleted and Contract.TradeSeries.Deleted, which are this same
        ' object.
        moDeleted = deleted
        For Each p As VolatilityProfileBase In Me
            p.Deleted = deleted
        Next
        If Me.Contract IsNot Nothing AndAlso Me.Contract.AnalyzerSeries IsNot Nothing AndAlso Me.Contract.AnalyzerSeries Is Me AndAlso Not Me.Contract.AnalyzerSeries.Deleted.Equals(Deleted.Active) Then
            Me.Contract.ClearAnalyzerSeries()
        End If
        If Me.Contract IsNot Nothing AndAlso Me.Contract.TradeSeries IsNot Nothing AndAlso Me.Contract.TradeSeries Is Me AndAlso Not Me.Contract.TradeSeries.Deleted.Equals(Deleted.Active) Then
            Me.Contract.ClearTradeSeries()
        End If
    End Sub

    Private meStorage As MarketDataStorageType = CType(0, MarketDataStorageType)
    Public ReadOnly Property Storage As MarketDataStorageType
        Get
            Return meStorage
        End Get
    End Property

    Private msFirm As String = ""
    Public ReadOnly Property Firm As String
        Get
            Return msFirm
        End Get
    End Property

    Public Overridable Function InUse() As Boolean
        Return False
    End Function

    Public Overridable Function IsEmpty() As Boolean
        Return False
    End Function
    Public Overridable Function IsAuto() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Select Case True takes the first matching case. A deleted SQLite series with firm "F1"
    ''' renders as "[C1] name - (F1 Deleted)", while a deleted series with other storage renders as
    ''' "[C1] name - (deleted)".
    ''' </summary>
    Public Overrides Function ToString() As String

        Select Case True
            Case Deleted <> Deleted.Active AndAlso meStorage = MarketDataStorageType.SQLite
                Return String.Format("[{0}] {1} - ({2} Deleted)", Me.moContract.ContractID, Config.Name, msFirm)
            Case meStorage = MarketDataStorageType.SQLite
                Return String.Format("[{0}] {1} - ({2})", Me.moContract.ContractID, Config.Name, msFirm)
            Case CType(Deleted, Integer) <> 0
                Return String.Format("[{0}] {1} - (deleted)", Me.moContract.ContractID, Config.Name)
            Case Else
                Return String.Format("[{0}] {1}", Me.moContract.ContractID, Config.Name)
        End Select

    End Function

    Protected moContract As Contract
    Public ReadOnly Property Contract As Contract
        Get
            Return moContract
        End Get
    End Property

    Protected moConfig As SeriesConfig
    Public ReadOnly Property Config As SeriesConfig
        Get
            Return moConfig
        End Get
    End Property

    Public ReadOnly Property SeriesID As String
        Get
            Return moConfig.SeriesID
        End Get
    End Property

    Private moLinkedSeries As ModelSeriesBase
    Public ReadOnly Property LinkedParent As ModelSeriesBase
        Get
            Return moLinkedSeries
        End Get
    End Property

    ''' <summary>
    ''' Unsubscribes before dropping the reference, so the old parent stops calling
    ''' LinkedSeriesUpdateHandler, and blanks the three link IDs in the config.
    ''' </summary>
    Public Sub ClearLinkedParent()
        If moLinkedSeries IsNot Nothing Then
            RemoveHandler moLinkedSeries.SeriesUpdate, AddressOf LinkedSeriesUpdateHandler
            moLinkedSeries = Nothing
            moConfig.LinkedParentSeriesID = ""
            moConfig.LinkedParentExchangeID = ""
            moConfig.LinkedParentContractID = ""
        End If
    End Sub

    Private Sub LinkedSeriesUpdateHandler(linkparentseries As ModelSeriesBase)
        UpdateFromLinkedSeries(linkparentseries, False)
    End Sub

    ''' <summary>
    ''' Loads the parent contract's markets and runs the callback when the loader invokes it. The
    ''' callback first unsubscribes from any previous parent, so relinking never leaves two
    ''' subscriptions.
    ''' </summary>
    Public Sub LinkParent(contract As Contract, seriesid As String, suppresssave As Boolean)
        If contract IsNot Nothing Then
            moLinkParentContractLoader = New ContractMarketsLoader(contract,
                Sub(loadedcontract As Contract)
                    If moLinkedSeries IsNot Nothing Then
                        RemoveHandler moLinkedSeries.SeriesUpdate, AddressOf LinkedSeriesUpdateHandler
                    End If
                    Dim series As ModelSeriesBase = Nothing
                    ' Looks the series up in the contract passed to LinkParent. An unknown
                    ' seriesid unlinks the series and blanks the config link IDs.
                    If contract.SeriesList.TryGetSeries(seriesid, series) Then
                        moLinkedSeries = series
                    Else
                        moLinkedSeries = Nothing
                    End If
                    If moLinkedSeries IsNot Nothing Then
                        moConfig.LinkedParentSeriesID = moLinkedSeries.SeriesID
                        moConfig.LinkedParentContractID = moLinkedSeries.Contract.ContractID
                        moConfig.LinkedParentExchangeID = moLinkedSeries.Contract.ExchangeID
                        AddHandler moLinkedSeries.SeriesUpdate, AddressOf LinkedSeriesUpdateHandler
                    Else
                        moConfig.LinkedParentSeriesID = ""
                        moConfig.LinkedParentExchangeID = ""
                        moConfig.LinkedParentContractID = ""
                    End If
                    ' Called even when no parent was found, so UpdateFromLinkedSeries overrides
                    ' must accept a Nothing source.
                    UpdateFromLinkedSeries(moLinkedSeries, suppresssave)
                    moLinkParentContractLoader = Nothing
                End Sub)
            moLinkParentContractLoader.Load()
        End If
    End Sub

    ''' <summary>
    ''' Leaves the config, contract and model unset, so members such as SeriesID, ToString and
    ''' UpdateModel have nothing to work on until a subclass assigns them.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Rejects a missing contract and gives the series a fresh uppercase GUID as SeriesID until a
    ''' subclass renames it. SetDeleted is overridable, so a subclass override runs here, before the
    ''' subclass constructor body.
    ''' </summary>
    Protected Friend Sub New(contract As Contract)
        If contract Is Nothing Then Throw New Exception("ModelSeriesBase::New contract cannot be nothing")
        moConfig = New SeriesConfig(Sub(config As SeriesConfig) UpdateModel())
        moConfig.SeriesID = Guid.NewGuid().ToString.ToUpper()
        moContract = contract
        msFirm = ""
        meStorage = MarketDataStorageType.None
        SetDeleted(Deleted.Active)
        UpdateModel()
    End Sub

    ''' <summary>
    ''' Unlike the other constructor, this one does not call SetDeleted, so Deleted keeps its field
    ''' default and the profiles are left untouched.
    ''' </summary>
    Protected Friend Sub New(contract As Contract, firm As String, storage As MarketDataStorageType)
        If contract Is Nothing Then Throw New Exception("ModelSeriesBase::New contract cannot be nothing")
        moConfig = New SeriesConfig(Sub(config As SeriesConfig) UpdateModel())
        moConfig.SeriesID = Guid.NewGuid().ToString.ToUpper()
        moContract = contract
        msFirm = firm
        meStorage = storage
        UpdateModel()
    End Sub

    Public Overridable Sub Save()
    End Sub

    ''' <summary>
    ''' Marks a save as due three seconds from now. Each call moves the time forward again, so a
    ''' burst of changes keeps pushing the due time back.
    ''' </summary>
    Protected Sub SetSaveRequired()
        mdtSaveRequiredAsOfTime = HighResolutionDateTime.Now.Add(New TimeSpan(0, 0, 3))
    End Sub

    ''' <summary>
    ''' DateTime.MaxValue means no save is pending; ClearSaveRequired restores it.
    ''' </summary>
    Private mdtSaveRequiredAsOfTime As DateTime = DateTime.MaxValue
    Protected Friend Property SaveRequiredAsOfTime As DateTime
        Get
            Return mdtSaveRequiredAsOfTime
        End Get
        Set(value As DateTime)
            mdtSaveRequiredAsOfTime = value
        End Set
    End Property
    Public Sub ClearSaveRequired()
        mdtSaveRequiredAsOfTime = DateTime.MaxValue
    End Sub

    ''' <summary>
    ''' Objects that are not a ModelSeriesBase compare unequal; everything else is decided by
    ''' Equals1.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As ModelSeriesBase = TryCast(obj, ModelSeriesBase)
        If other Is Nothing Then Return False
        Return Equals1(other)
    End Function

    ''' <summary>
    ''' Checks identity fields first (SeriesID compared case-insensitively), then the expiry data
    ''' counts, then each expiry's data. If a key exists only in the source, SortedList.Item throws
    ''' KeyNotFoundException, which the Catch turns into False.
    ''' </summary>
    Public Overloads Function Equals1(compare As ModelSeriesBase) As Boolean Implements IEquatable(Of ModelSeriesBase).Equals
        Dim blarg As Boolean = True
        Try
            If compare Is Nothing Then
                blarg = False
            ElseIf Not (Deleted.Equals(compare.Deleted) AndAlso Contract.Equals(compare.Contract) AndAlso Firm.Equals(compare.Firm)) OrElse Not SeriesID.ToUpper().Equals(compare.SeriesID.ToUpper()) Then
                blarg = False
            Else
                Dim datasource As SortedList(Of Integer, MarketData.ExpiryData) = GetExpiryData()
                Dim datatarget As SortedList(Of Integer, MarketData.ExpiryData) = compare.GetExpiryData()
                If datasource Is Nothing OrElse datatarget Is Nothing OrElse Not datasource.Count.Equals(datatarget.Count) Then
                    blarg = False
                Else
                    For Each datai As MarketData.ExpiryData In datasource.Values
                        Dim dataj As MarketData.ExpiryData = datatarget.Item(datai.ExpiryDate)
                        If dataj Is Nothing OrElse Not datai.Data.Equals(dataj.Data) Then
                            blarg = False
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            blarg = False
            Trace.WriteLine(String.Format("ModelSeriesManual::Equals1 [{0}] Error: [{1}]: ", Config.SeriesID, ex.ToString), "Error")
        End Try
        Return blarg
    End Function

    ''' <summary>
    ''' Raises SeriesUpdate so subscribers see the new previous-day series.
    ''' </summary>
    Protected Friend Sub SetPreviousDaySeries(series As ModelSeriesBase)
        Try
            moPreviousDaySeries = series
            RaiseSeriesUpdate()
        Catch ex As Exception
            Trace.WriteLineIf(goSwitchTrace.TraceError,
                       String.Format("ModelSeriesBase::SetPreviousDaySeries Error: {0}", ex.ToString))
        End Try
    End Sub
    Private moPreviousDaySeries As ModelSeriesBase
    ''' <summary>
    ''' Returns False when no previous-day series is set. On an exception, execution falls out of
    ''' the function, which then returns False.
    ''' </summary>
    Public Function TryGetPreviousDay(ByRef series As ModelSeriesBase) As Boolean
        Try
            series = moPreviousDaySeries
            Return (series IsNot Nothing)
        Catch ex As Exception
            Trace.WriteLineIf(goSwitchTrace.TraceError,
                       String.Format("ModelSeriesBase::TryGetPreviousDay Error: {0}", ex.ToString))
        End Try
    End Function
End Class
