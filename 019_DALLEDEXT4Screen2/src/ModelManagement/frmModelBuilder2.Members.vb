Imports System.Collections.Concurrent
Imports System.Reflection
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration

Namespace ModelManagement

    ''' <summary>
    ''' The model builder's life and actions: one shared window (GetInstance) that SetParams points
    ''' at a contract and expiry; it edits working copies of the contract's series (and a copy of
    ''' the contract's user data) in three config editors and the volatility chart, and Apply / Ok
    ''' write them back to the contract.
    ''' </summary>
    Partial Friend Class frmModelBuilder2
        Inherits frmCore
        Implements IConfigurable

        ''' <summary>
        ''' The one shared window. OnFormClosed clears it only when it is this window, and
        ''' GetInstance builds a new one whenever it is Nothing or disposed.
        ''' </summary>
        Private Shared moInstance As frmModelBuilder2
        ''' <summary>
        ''' Starts True for every new window. It is never written to the user data copy, so
        ''' ApplyChanges does not carry it to the contract.
        ''' </summary>
        Private mblnPEShockImpactVolatilityIsPercentage As Boolean = True

        ''' <summary>The one model builder window, created again once closed.</summary>
        Public Shared Function GetInstance() As frmModelBuilder2
            ' The disposed check also replaces a window that was disposed while the field still
            ' pointed at it. Callers therefore never get back a dead form.
            If moInstance Is Nothing OrElse moInstance.IsDisposed Then moInstance = New frmModelBuilder2()
            Return moInstance
        End Function

        Public Sub New()
            MyBase.New(WindowStartupParams.Empty, T4ClientWindow.ModelManagement, IcoResource.icoOptionSheet)
            InitializeComponent()
            ' A new Guid for each window, returned as ObjectId. A rebuilt window therefore counts
            ' as a different configurable object from the one it replaces.
            mConfigId = Guid.NewGuid()
            ' Working copies are keyed by SeriesID. ApplyChanges writes back only the series found
            ' here, so any series that is edited, copied or added must be registered in this
            ' dictionary.
            moWorkingSeriesCopies = New ConcurrentDictionary(Of String, ModelSeriesBase)
            moOriginalFloatVols = New ConcurrentDictionary(Of String, SortedList(Of Double, VolatilityItem))
            moFitCalculator = New FitCalculator2()

            ' Each editor has its own context, whose member filter decides what it shows.
            moContextLeftTop = ConfigContext.Default.Copy()
            ' Each editor gets its own copy of the default context, so setting a member filter on
            ' one does not change what the other two editors show.
            moContextLeftTop.MemberFilter = AddressOf LeftTopConfigMemberFilter
            moContextLeftBottom = ConfigContext.Default.Copy()
            moContextLeftBottom.MemberFilter = AddressOf LeftBottomConfigMemberFilter
            moContextRight = ConfigContext.Default.Copy()
            moContextRight.MemberFilter = AddressOf RightConfigMemberFilter
            ' All three hosts report through OnPostConfig. A change in any editor enables Apply
            ' and redraws the chart.
            moLeftTopConfigHost = New ModelBuilderConfigHost(moContextLeftTop, AddressOf GetLeftTopComponents, AddressOf OnPostConfig)
            moLeftBottomConfigHost = New ModelBuilderConfigHost(moContextLeftBottom, AddressOf GetLeftBottomComponents, AddressOf OnPostConfig)
            moRightConfigHost = New ModelBuilderConfigHost(moContextRight, AddressOf GetRightComponents, AddressOf OnPostConfig)

            moRefreshMarketDataButton = New ButtonValue("Refresh", AddressOf RefreshMarketData)
            ' The Shift All and Fit All buttons run over every expiry of the current series
            ' through ApplyToAll. The Electronic buttons pass False to Fit and Adapt, and the
            ' Settlement buttons pass True.
            moShiftAllATMButton = New ButtonValue("Shift All", Sub() ApplyToAll(Function(p) moFitCalculator.ShiftATM(p)))
            moFitAllElectronicButton = New ButtonValue("Fit All", Sub() ApplyToAll(Function(p) moFitCalculator.Fit(p, False)))
            moFitAllSettlementButton = New ButtonValue("Fit All", Sub() ApplyToAll(Function(p) moFitCalculator.Fit(p, True)))
            ' These lambdas read moProfile when the button is clicked, not when it is built, so
            ' they always act on the expiry shown at that moment.
            moShiftATMButton = New ButtonValue("Shift", Sub() ApplyToProfile(moFitCalculator.ShiftATM(moProfile)))
            moFitElectronicButton = New ButtonValue("Fit", Sub() ApplyToProfile(moFitCalculator.Fit(moProfile, False)))
            moFitSettlementButton = New ButtonValue("Fit", Sub() ApplyToProfile(moFitCalculator.Fit(moProfile, True)))
            moAdaptElectronicButton = New ButtonValue("Adapt", Sub() ApplyToProfile(moFitCalculator.Adapt(moProfile, False)))
            moAdaptsettlementButton = New ButtonValue("Adapt", Sub() ApplyToProfile(moFitCalculator.Adapt(moProfile, True)))
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            ' The hosts already exist because the constructor built them. The editors are only
            ' bound to them here, once the form is loading.
            moLeftTopConfigEditor.InitEditor("", "", moLeftTopConfigHost)
            moLeftBottomConfigEditor.InitEditor("", "", moLeftBottomConfigHost)
            moRightConfigEditor.InitEditor("", "", moRightConfigHost)
            ' GlobalCore can be Nothing, in which case the form is simply not registered as
            ' loaded.
            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        ''' <summary>A new request shows the builder on its contract and expiry.</summary>
        Public Overrides Sub OnParamsChanged(ByVal params As WindowStartupParams)
            MyBase.OnParamsChanged(params)
            ' A request with no contract leaves the window as it is.
            If params IsNot Nothing AndAlso params.Contract IsNot Nothing Then SetContract(params.Contract, params.ExpiryDate, params.ProfileUse)
        End Sub

#Region "Contract and series"

        ''' <summary>
        ''' Shows the contract: its user data copy, its trade and analyzer series, and the series
        ''' the request is for (the trade series for trading, else the analyzer series, else the
        ''' first one) at the expiry asked for (else the series' first).
        ''' </summary>
        Private Sub SetContract(ByVal poContract As Contract, ByVal piExpiry As Integer?, ByVal peUse As ProfileUseType)
            ' State is reset only when the contract changes. Asking again for the same contract
            ' keeps the working copies, so edits that have not been applied survive a new request.
            If moContract IsNot poContract Then
                If moProfile IsNot Nothing Then
                    ' The old contract's skew is released before moContract is replaced, while
                    ' moProfile still reaches that contract.
                    RemoveHandler moProfile.Series.Contract.ContractSkewSubscriptionNeeded, AddressOf Contract_ContractSkewSubscriptionNeeded
                    moProfile.Series.Contract.UnsubscribeSkew()
                End If
                ' Clearing the profile makes lblnFirst True below, which starts the skew
                ' subscription on the new contract.
                moProfile = Nothing
                moWorkingSeriesCopies.Clear()
                moContract = poContract
                moUserData = poContract.UserData
                ' Every contract setting edits this clone. The contract sees the changes only when
                ' ApplyChanges passes the clone to UpdateUserData.
                moNewUnderlyingUserData = poContract.UserData.Clone()
                moTradeSeries = poContract.TradeSeries
                moAnalyzeSeries = poContract.AnalyzerSeries
            End If
            Text = String.Format("{0} - {1}", ResourceManager.GetResourceString(Me.GetType(), "Model Management"), poContract.ToString())

            ' For example, if a trading request arrives and the trade series is empty, the next
            ' line falls back to the trade series if it exists, else the analyzer series. If both
            ' are Nothing, the contract's first series is used, and after that its empty series.
            Dim loSeries As ModelSeriesBase = If(peUse = ProfileUseType.Trade, moTradeSeries, moAnalyzeSeries)
            If loSeries Is Nothing OrElse loSeries.IsEmpty Then loSeries = If(moTradeSeries, moAnalyzeSeries)
            If loSeries Is Nothing Then loSeries = poContract.SeriesList.FirstOrDefault()
            If loSeries Is Nothing Then loSeries = poContract.EmptySeries
            ' A contract with no series at all leaves the profile and lists untouched; only the
            ' title has changed.
            If loSeries Is Nothing Then Return
            ' The profile is taken from the working copy, so edits never touch the stored series
            ' directly.
            loSeries = GetWorkingCopy(loSeries)

            Dim lblnFirst As Boolean = moProfile Is Nothing
            Dim loProfile As VolatilityProfileBase = Nothing
            ' If no expiry is given, or the series has no profile at that expiry, the series'
            ' first profile is used.
            If Not (piExpiry.HasValue AndAlso loSeries.TryGetProfile(piExpiry.Value, loProfile)) Then loProfile = loSeries.GetFirstProfile()
            SetProfile(loProfile)
            ' SetProfile moves the skew subscription between series; the first one starts it here.
            If lblnFirst AndAlso moProfile IsNot Nothing Then
                AddHandler moProfile.Series.Contract.ContractSkewSubscriptionNeeded, AddressOf Contract_ContractSkewSubscriptionNeeded
                moProfile.Series.Contract.SubscribeSkew()
            End If
            FillSeriesLists()
        End Sub

        ''' <summary>The working copy of a series (made once); empty series are edited as they are.</summary>
        Private Function GetWorkingCopy(ByVal poSeries As ModelSeriesBase) As ModelSeriesBase
            ' Empty series are neither copied nor registered, so ApplyChanges never writes them
            ' back.
            If poSeries.IsEmpty Then Return poSeries
            Dim loCopy As ModelSeriesBase = Nothing
            ' The same copy is returned every time, so edits made before switching to another
            ' series are still there on return.
            If moWorkingSeriesCopies.TryGetValue(poSeries.SeriesID, loCopy) Then Return loCopy
            ' If copying fails, the stored series itself is edited. It is not registered, so
            ' ApplyChanges does not save it.
            If Not poSeries.TryCopySeries(loCopy) OrElse loCopy Is Nothing Then Return poSeries
            moWorkingSeriesCopies(poSeries.SeriesID) = loCopy
            Return loCopy
        End Function

        Private Sub FillSeriesLists()
            ' The flag mutes the three SelectedIndexChanged handlers while the lists are refilled
            ' and reselected in code. Finally clears it even if filling throws.
            mblnLoading = True
            Try
                cboSelectSeries.Items.Clear()
                cboSelectTradeSeries.Items.Clear()
                cboSelectAnalyzerSeries.Items.Clear()
                For Each loSeries As ModelSeriesBase In moContract.SeriesList
                    cboSelectSeries.Items.Add(loSeries)
                    cboSelectTradeSeries.Items.Add(loSeries)
                    cboSelectAnalyzerSeries.Items.Add(loSeries)
                Next
                ' The combo items are the contract's stored series, so the stored series with the
                ' profile's ID is selected, not the working copy. moProfile must already be set
                ' when this runs.
                cboSelectSeries.SelectedItem = moContract.SeriesList(moProfile.Series.SeriesID)
                cboSelectTradeSeries.SelectedItem = moTradeSeries
                cboSelectAnalyzerSeries.SelectedItem = moAnalyzeSeries
            Finally
                mblnLoading = False
            End Try
        End Sub

        Private mblnLoading As Boolean

        Private Sub cboSelectSeries_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSelectSeries.SelectedIndexChanged
            If mblnLoading Then Return
            Dim loSeries As ModelSeriesBase = TryCast(cboSelectSeries.SelectedItem, ModelSeriesBase)
            ' A pick from the list is mapped to its working copy first, so the editors change the
            ' copy.
            If loSeries IsNot Nothing Then SelectSeries = GetWorkingCopy(loSeries)
        End Sub

        Private Sub cboSelectTradeSeries_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSelectTradeSeries.SelectedIndexChanged
            If mblnLoading Then Return
            ' Only the field changes here. ApplyChanges later maps it through GetStoredSeries and
            ' passes it to SetTradeSeries.
            moTradeSeries = TryCast(cboSelectTradeSeries.SelectedItem, ModelSeriesBase)
            SetChanged()
        End Sub

        Private Sub cboSelectAnalyzerSeries_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSelectAnalyzerSeries.SelectedIndexChanged
            If mblnLoading Then Return
            moAnalyzeSeries = TryCast(cboSelectAnalyzerSeries.SelectedItem, ModelSeriesBase)
            SetChanged()
        End Sub

        ''' <summary>The stored series a working copy stands for (or the series itself).</summary>
        Private Function GetStoredSeries(ByVal poSeries As ModelSeriesBase) As ModelSeriesBase
            If poSeries Is Nothing OrElse moContract Is Nothing Then Return poSeries
            ' For example, a working copy with ID "A" maps to the list's own series "A", so the
            ' contract is handed its own object. An ID not in the list gives back the series
            ' passed in.
            Return If(moContract.SeriesList(poSeries.SeriesID), poSeries)
        End Function

        ''' <summary>One tab per expiry of the profile's series, the given one selected.</summary>
        Private Sub BuildTabStrip(ByVal piExpiry As Integer)
            ' Each tab is keyed by the expiry's text and carries the integer expiry as its tag,
            ' which ddTabs_DropDownItemChanged reads back.
            Dim loItems As New List(Of DropDownItem)
            For Each loProfile As VolatilityProfileBase In moProfile.Series
                loItems.Add(New DropDownItem(loProfile.ExpiryDate.ToString(), "Expiries", loProfile.ExpiryDateDisplay, poTag:=loProfile.ExpiryDate))
            Next
            ' Without the flag, SelectItem would fire DropDownItemChanged and call SetProfile
            ' again while the tabs are being built.
            mblnLoading = True
            Try
                ddTabs.SetTabs(loItems)
                ddTabs.SelectItem(piExpiry.ToString())
            Finally
                mblnLoading = False
            End Try
        End Sub

        Private Sub ddTabs_DropDownItemChanged(ByVal poDropDownItem As DropDownItem) Handles ddTabs.DropDownItemChanged
            If mblnLoading OrElse moProfile Is Nothing OrElse poDropDownItem Is Nothing OrElse poDropDownItem.Tag Is Nothing Then Return
            ' The tag is the integer expiry set in BuildTabStrip. The profile is switched within
            ' the same series.
            SetProfile(moProfile.Series, CInt(poDropDownItem.Tag))
        End Sub

        ''' <summary>The chart and the three editors show the current profile again.</summary>
        Private Sub DisplayRefresh()
            volChart.SetProfile(moProfile)
            ' Raising ConfigChanged on every host makes all three editors reread their components
            ' from the current profile.
            moLeftTopConfigHost.RaiseConfigChanged()
            moLeftBottomConfigHost.RaiseConfigChanged()
            moRightConfigHost.RaiseConfigChanged()
        End Sub

        ''' <summary>Keeps the contract's skew subscribed while the builder works on it.</summary>
        Private Sub Contract_ContractSkewSubscriptionNeeded(ByVal poContract As Contract, ByRef pbSubscribe As Boolean)
            ' It only ever sets the ByRef flag to True, never to False, so other handlers' answers
            ' are not overridden. It answers only for the contract being edited, and only while
            ' the window is alive.
            If Not IsDisposed AndAlso moContract Is poContract Then pbSubscribe = True
        End Sub

        Private Function GetLeftTopComponents() As IEnumerable(Of Object)
            ' Before any profile is shown, the editor gets no components and shows nothing.
            If moProfile Is Nothing Then Return New Object() {}
            ' Me exposes this form's PropertyConfig properties. The left-top member filter decides
            ' which of them appear next to the series config and the model.
            Return New Object() {Me, moSeriesConfigEx, moProfile.Series.Model}
        End Function

        Private Function GetLeftBottomComponents() As IEnumerable(Of Object)
            If moProfileConfigEx Is Nothing Then Return New Object() {}
            Return New Object() {moProfileConfigEx.General, moProfileConfigEx.FuturesConfig, moProfileConfigEx.AdvConfig, moProfileConfigEx.HeatMapConfig, moProfileConfigEx.ClickTradingConfig}
        End Function

        Private Function GetRightComponents() As IEnumerable(Of Object)
            ' Without profile settings, the right editor still gets the form itself.
            If moProfileConfigEx Is Nothing Then Return New Object() {Me}
            Return New Object() {Me, moProfileConfigEx.SkewConfig, moProfileConfigEx.SkewConfig.Increments, moProfileConfigEx.AdvConfig}
        End Function

        ''' <summary>
        ''' Runs after an edit in any editor.
        ''' </summary>
        Private Sub OnPostConfig(ByVal e As PostConfigArgs)
            SetChanged()
            ' Only the chart is redrawn. Unlike DisplayRefresh, the editors are not told to
            ' reload.
            volChart.SetProfile(moProfile)
        End Sub

        Private Sub SetChanged()
            ' Apply stays enabled until an ApplyChanges run completes without an exception.
            bbApply.Enabled = True
        End Sub

#End Region

#Region "Fits"

        Private Sub ApplyToProfile(ByVal pblnChanged As Boolean)
            ' The fit calculator returns whether anything changed. If it returns False, the Apply
            ' button and the display are left as they are.
            If pblnChanged Then
                SetChanged()
                DisplayRefresh()
            End If
        End Sub

        ''' <summary>Runs the fit on every expiry of the series that is not excluded from Fit All.</summary>
        Private Sub ApplyToAll(ByVal poFit As Func(Of VolatilityProfileBase, Boolean))
            If moProfile Is Nothing Then Return
            Dim lblnChanged As Boolean = False
            For Each loProfile As VolatilityProfileBase In moProfile.Series
                ' The non-short-circuit Or with the fit called first means every profile that is
                ' not excluded is fitted, even after one has already changed. For example, results
                ' False, True, False give True.
                If Not loProfile.Config.FitAllExclude Then lblnChanged = poFit(loProfile) Or lblnChanged
            Next
            ApplyToProfile(lblnChanged)
        End Sub

        ''' <summary>Takes a new snapshot of the implied volatilities and shows it on the chart.</summary>
        Private Sub RefreshMarketData()
            If moProfile Is Nothing Then Return
            ' The snapshot results reach the chart through the SnapshotComplete handler, not here.
            moFitCalculator.TakeSnapshot(moProfile)
        End Sub

        Private Sub moFitCalculator_SnapshotComplete(ByVal sender As Object, ByVal e As EventArgs.FitCalculatorEventArgs) Handles moFitCalculator.SnapshotComplete
            ' The chart receives both the settlement and the current implied volatilities from the
            ' event.
            volChart.SetImpliedVolatilities(e.SettlementImpliedVolatilities, e.CurrentImpliedVolatilities)
        End Sub

#End Region

#Region "Apply, Ok, Cancel"

        ''' <summary>
        ''' Writes the working copies back to the contract's series (a removed one is marked
        ''' deleted), then the user data and the trade and analyzer series.
        ''' </summary>
        Private Sub ApplyChanges()
            If moContract Is Nothing Then Return
            Try
                ' Only registered series are written back: those opened, copied or added in this
                ' window. Empty series never are.
                For Each loCopy As ModelSeriesBase In moWorkingSeriesCopies.Values
                    Dim loStored As ModelSeriesBase = moContract.SeriesList(loCopy.SeriesID)
                    ' If the list has no series with this ID (a new or copied series), or the
                    ' stored series refuses the update, the series is put into the list through
                    ' UpdateSeries.
                    If loStored Is Nothing OrElse Not loStored.UpdateFromSeries(loCopy) Then
                        ' The contract keeps a copy of its own where it can: the builder goes on editing this one.
                        If Not loCopy.TryCopySeries(loStored) Then loStored = loCopy
                        ' UpdateSeries returns the object the list now holds, and the deleted flag
                        ' and the save below act on that object.
                        loStored = moContract.SeriesList.UpdateSeries(loStored)
                    End If
                    ' The removed or restored state set in the builder is carried over, but only
                    ' when it differs from the stored state.
                    If Not loStored.Deleted.Equals(loCopy.Deleted) Then loStored.SetDeleted(loCopy.Deleted)
                    loStored.Save()
                    ' The series is saved first, and then the contract announces the update.
                    moContract.RaiseSeriesUpdate(loStored)
                Next
                ' All contract settings edited on the clone reach the contract at this point.
                moContract.UpdateUserData(moNewUnderlyingUserData)
                ' This compares references, so a working copy always differs from the contract's
                ' object. GetStoredSeries then hands the contract its own series with the same ID.
                If moTradeSeries IsNot moContract.TradeSeries Then moContract.SetTradeSeries(GetStoredSeries(moTradeSeries))
                If moAnalyzeSeries IsNot moContract.AnalyzerSeries Then moContract.SetAnalyzerSeries(GetStoredSeries(moAnalyzeSeries))
                ' Reached only if nothing above threw. After an exception the error is traced and
                ' Apply stays enabled.
                bbApply.Enabled = False
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub bbApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbApply.Click
            ApplyChanges()
        End Sub

        Private Sub bbAccept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbAccept.Click
            ' The window closes even if ApplyChanges caught an exception.
            ApplyChanges()
            Close()
        End Sub

        Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click
            ' Unapplied working copies are lost with the window, because GetInstance then builds a
            ' new one with an empty dictionary.
            Close()
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            If moProfile IsNot Nothing Then
                ' This releases the skew subscription that SetContract started, on the contract of
                ' the profile being shown.
                RemoveHandler moProfile.Series.Contract.ContractSkewSubscriptionNeeded, AddressOf Contract_ContractSkewSubscriptionNeeded
                moProfile.Series.Contract.UnsubscribeSkew()
            End If
            ' Another window may already be the shared one. Only this window's own entry is
            ' cleared.
            If moInstance Is Me Then moInstance = Nothing
            MyBase.OnFormClosed(e)
        End Sub

        Private Sub cbCollapseLeftConfig_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbCollapseLeftConfig.CheckedChanged
            ' Hiding the whole left panel hides both left editors together.
            pnlLeft.Visible = Not cbCollapseLeftConfig.Checked
        End Sub

        Private Sub cbCollapseRightConfig_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbCollapseRightConfig.CheckedChanged
            moRightConfigEditor.Visible = Not cbCollapseRightConfig.Checked
        End Sub

#End Region

#Region "Series settings"

        <PropertyConfig("Name", "<h4>SERIES NAME</h4><hr><p>The name of the selected series.</p>", Restorable:=False, CustomGroup:="Series")>
        Public Property SeriesName As String
            Get
                ' The name belongs to the working copy's config and reaches the stored series only
                ' on Apply.
                Return If(moProfile Is Nothing, "", moProfile.Series.Config.Name)
            End Get
            Set(ByVal value As String)
                If moProfile IsNot Nothing Then moProfile.Series.Config.Name = value
            End Set
        End Property

        <PropertyConfig("Link To Series", "<h4>LINK TO SERIES</h4><hr><p>The ID of the series of this contract that this series follows. A linked series is read-only.</p>", Restorable:=False, CustomGroup:="Series")>
        Public Property AddSeriesLink As String
            Get
                If moProfile Is Nothing OrElse moProfile.Series.LinkedParent Is Nothing Then Return ""
                Return moProfile.Series.LinkedParent.SeriesID
            End Get
            Set(ByVal value As String)
                ' A link is made only to another series that exists in this contract. An empty
                ' value, an unknown ID or the series' own ID are all ignored.
                If moProfile IsNot Nothing AndAlso Not String.IsNullOrEmpty(value) AndAlso moContract.SeriesList.HasSeries(value) AndAlso value <> moProfile.Series.SeriesID Then
                    moProfile.Series.LinkParent(moContract, value, True)
                End If
            End Set
        End Property

        <PropertyConfig("Remove Link", "<h4>REMOVE LINK</h4><hr><p>Stop following the linked series.</p>", Restorable:=False, CustomGroup:="Series")>
        Public ReadOnly Property RemoveSeriesLink As ButtonValue
            Get
                ' A new button is built on every read. Its action enables Apply even when there is
                ' no profile.
                Return New ButtonValue("Remove", Sub()
                                                     If moProfile IsNot Nothing Then moProfile.Series.ClearLinkedParent()
                                                     SetChanged()
                                                 End Sub)
            End Get
        End Property

        <PropertyConfig("Copy Series", "<h4>COPY SERIES</h4><hr><p>Add a new series to the contract, a copy of the selected one.</p>", Restorable:=False, CustomGroup:="Series")>
        Public ReadOnly Property CopySeries As ButtonValue
            Get
                Return New ButtonValue("Copy", AddressOf CopyCurrentSeries)
            End Get
        End Property

        ''' <summary>The copy gets its own ID and name and is edited from then on.</summary>
        Private Sub CopyCurrentSeries()
            If moProfile Is Nothing Then Return
            Dim loCopy As ModelSeriesBase = Nothing
            If Not moProfile.Series.TryCopySeries(loCopy) OrElse loCopy Is Nothing Then Return
            ' A fresh Guid keeps the copy from clashing with its source, both in the dictionary
            ' and in the contract list. On Apply, no stored series matches, so the copy is added.
            loCopy.Config.SeriesID = Guid.NewGuid().ToString()
            ' For example, copying a series named "Main" gives "Copy of Main", using the resource
            ' text.
            loCopy.Config.Name = String.Format("{0} {1}", ResourceManager.GetResourceString(Me.GetType(), "Copy of"), moProfile.Series.Config.Name)
            moWorkingSeriesCopies(loCopy.SeriesID) = loCopy
            ' The copy is shown at the same expiry as the series it came from.
            SetProfile(loCopy, moProfile.ExpiryDate)
            SetChanged()
        End Sub

        ''' <summary>+ adds a series of the user's own, Add Public one public to the user's firm: edited from then on, Apply adds it to the contract.</summary>
        Private Sub btnSeriesAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSeriesAdd.Click, btnPublicSeriesAdd.Click
            If moContract Is Nothing Then Return
            ' Both buttons share this handler. The sender decides whether the new series is stored
            ' for the firm or for the user.
            Dim lbPublic As Boolean = sender Is btnPublicSeriesAdd
            Dim loSeries As New ModelSeriesManual(moContract, GlobalCore.Host.UserData.MasterUser.Firm, If(lbPublic, MarketDataStorageType.FirmDB, MarketDataStorageType.UserDB))
            loSeries.Config.Name = ResourceManager.GetResourceString(Me.GetType(), If(lbPublic, "New Public Series", "New Series"))
            ' The new series is registered so that ApplyChanges adds it. Until then it is not in
            ' the contract's list.
            moWorkingSeriesCopies(loSeries.SeriesID) = loSeries
            SelectSeries = loSeries
            SetChanged()
        End Sub

        Private Sub btnSeriesRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSeriesRemove.Click
            ' Does the same as the Remove button in the editor.
            SetSeriesDeleted(Deleted.Yes)
        End Sub

        Private Sub btnExportSeriesToExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExportSeriesToExcel.Click
            ' Empty series are not exported.
            If moProfile IsNot Nothing AndAlso Not moProfile.Series.IsEmpty Then Call New ImportExport.SeriesExcelExport(moProfile.Series, Me).Export()
        End Sub

        Private Sub btnImportSeriesFromExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnImportSeriesFromExcel.Click
            If moProfile Is Nothing OrElse moProfile.Series.IsEmpty OrElse IsSeriesReadOnly(moProfile.Series) Then Return
            Call New ImportExport.SeriesExcelImport(moProfile.Series, Me).Import()
            SetChanged()
            DisplayRefresh()
        End Sub

        <PropertyConfig("Remove", "<h4>REMOVE SERIES</h4><hr><p>Mark the selected series deleted (on Apply).</p>", Restorable:=False, CustomGroup:="Series")>
        Public ReadOnly Property RemoveSeries As ButtonValue
            Get
                Return New ButtonValue("Remove", Sub() SetSeriesDeleted(Deleted.Yes))
            End Get
        End Property

        <PropertyConfig("Restore", "<h4>RESTORE SERIES</h4><hr><p>Undo the removal of the selected series.</p>", Restorable:=False, CustomGroup:="Series")>
        Public ReadOnly Property RestoreSeries As ButtonValue
            Get
                Return New ButtonValue("Restore", Sub() SetSeriesDeleted(Deleted.Active))
            End Get
        End Property

        Private Sub SetSeriesDeleted(ByVal peDeleted As Deleted)
            If moProfile Is Nothing OrElse moProfile.Series.IsEmpty Then Return
            ' Only the working copy is marked. ApplyChanges carries the deleted state over to the
            ' stored series.
            moProfile.Series.SetDeleted(peDeleted)
            SetChanged()
            DisplayRefresh()
        End Sub

        <PropertyConfig("Purge", "<h4>PURGE SERIES</h4><hr><p>Take a removed series out of the contract for good.</p>", Restorable:=False, CustomGroup:="Series")>
        Public ReadOnly Property PurgeSeries As ButtonValue
            Get
                Return New ButtonValue("Purge", AddressOf PurgeCurrentSeries)
            End Get
        End Property

        Private Sub PurgeCurrentSeries()
            ' Only a series that is already marked removed can be purged. An active one is left
            ' alone.
            If moProfile Is Nothing OrElse moProfile.Series.Deleted.Equals(Deleted.Active) Then Return
            Dim sID As String = moProfile.Series.SeriesID
            Dim loRemoved As ModelSeriesBase = Nothing
            ' The working copy is dropped so that a later Apply does not put the purged series
            ' back.
            moWorkingSeriesCopies.TryRemove(sID, loRemoved)
            ' Unlike removal, a purge takes the series out of the contract at once, without
            ' waiting for Apply.
            moContract.SeriesList.RemoveSeries(sID)
            ' The window moves to the first remaining series, or to the contract's empty series if
            ' none remain.
            Dim loNext As ModelSeriesBase = If(moContract.SeriesList.FirstOrDefault(), moContract.EmptySeries)
            If loNext IsNot Nothing Then SetProfile(GetWorkingCopy(loNext), moProfile.ExpiryDate)
            FillSeriesLists()
        End Sub

        <PropertyConfig("Trade Series", "<h4>TRADE SERIES</h4><hr><p>Use the selected series for trading (on Apply).</p>", Restorable:=False, CustomGroup:="Series")>
        Public Property TradeSeries As Boolean
            Get
                ' IDs are compared because the profile's series is a working copy, while
                ' moTradeSeries may be the stored object.
                Return moProfile IsNot Nothing AndAlso moTradeSeries IsNot Nothing AndAlso moTradeSeries.SeriesID = moProfile.Series.SeriesID
            End Get
            Set(ByVal value As Boolean)
                If moProfile Is Nothing Then Return
                ' Unchecking does not leave the trade series unset. It falls back to the
                ' contract's AutoSeries.
                moTradeSeries = If(value, moProfile.Series, moContract.AutoSeries)
                ' The user data keeps only the series ID, or "" when there is no series.
                moNewUnderlyingUserData.TradeSeries = If(moTradeSeries Is Nothing, "", moTradeSeries.SeriesID)
                SetChanged()
            End Set
        End Property

        <PropertyConfig("Analyze", "<h4>ANALYZER SERIES</h4><hr><p>Use the selected series in the analyzers (on Apply).</p>", Restorable:=False, CustomGroup:="Series")>
        Public Property Analyze As Boolean
            Get
                Return moProfile IsNot Nothing AndAlso moAnalyzeSeries IsNot Nothing AndAlso moAnalyzeSeries.SeriesID = moProfile.Series.SeriesID
            End Get
            Set(ByVal value As Boolean)
                If moProfile Is Nothing Then Return
                moAnalyzeSeries = If(value, moProfile.Series, moContract.AutoSeries)
                moNewUnderlyingUserData.AnalyzerSeries = If(moAnalyzeSeries Is Nothing, "", moAnalyzeSeries.SeriesID)
                SetChanged()
            End Set
        End Property

#End Region

#Region "Contract settings (the user data copy)"

        <PropertyConfig("Futures Price Method", "<h4>FUTURES PRICE METHOD</h4><hr><p>How the underlying price used for the theoreticals is taken.</p>", Restorable:=False, CustomGroup:="Model")>
        Public Property ATMPriceMethod As FuturesPriceCalculationType
            Get
                ' With no user data copy yet, the getters return fixed defaults: Strategy here,
                ' Dollar, 1 and 0 below.
                Return If(moNewUnderlyingUserData Is Nothing, FuturesPriceCalculationType.Strategy, moNewUnderlyingUserData.ATMPriceMethod)
            End Get
            Set(ByVal value As FuturesPriceCalculationType)
                ' Both statements after Then belong to the If, so Apply is enabled only when the
                ' value was actually stored.
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.ATMPriceMethod = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Slide Interval Type", "<h4>SLIDE INTERVAL TYPE</h4><hr><p>How the slide steps of the analyzers are given.</p>", Restorable:=False, CustomGroup:="Slide")>
        Public Property SlideIntervalType As SlideIntervalType
            Get
                Return If(moNewUnderlyingUserData Is Nothing, APIPlus.SlideIntervalType.Dollar, moNewUnderlyingUserData.SlideIntervalType)
            End Get
            Set(ByVal value As SlideIntervalType)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.SlideIntervalType = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Slide Interval", "<h4>SLIDE INTERVAL</h4><hr><p>The slide step in ticks.</p>", Restorable:=False, CustomGroup:="Slide")>
        Public Property SlideInterval As Integer
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 1, moNewUnderlyingUserData.SlideInterval)
            End Get
            Set(ByVal value As Integer)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.SlideInterval = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Slide Interval ($)", "<h4>SLIDE INTERVAL ($)</h4><hr><p>The slide step in dollars.</p>", Restorable:=False, CustomGroup:="Slide")>
        Public Property SlideIntervalDollars As Double
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 0, moNewUnderlyingUserData.SlideIntervalDollars)
            End Get
            Set(ByVal value As Double)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.SlideIntervalDollars = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Slide Interval (%)", "<h4>SLIDE INTERVAL (%)</h4><hr><p>The slide step as a fraction of the underlying.</p>", Restorable:=False, CustomGroup:="Slide")>
        Public Property SlideIntervalPercentage As Double
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 0, moNewUnderlyingUserData.SlideIntervalPercentage)
            End Get
            Set(ByVal value As Double)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.SlideIntervalPercentage = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Delta Weighting", "<h4>DELTA WEIGHTING</h4><hr><p>Weight of the delta move in the slide.</p>", Restorable:=False, CustomGroup:="Slide")>
        Public Property DeltaWeighting As Double
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 0, moNewUnderlyingUserData.DeltaWeighting)
            End Get
            Set(ByVal value As Double)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.DeltaWeighting = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Vega Weighting", "<h4>VEGA WEIGHTING</h4><hr><p>Weight of the vega move in the slide.</p>", Restorable:=False, CustomGroup:="Slide")>
        Public Property VegaWeighting As Double
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 0, moNewUnderlyingUserData.VegaWeighting)
            End Get
            Set(ByVal value As Double)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.VegaWeighting = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Shock Matrix Volatility", "<h4>SHOCK MATRIX VOLATILITY</h4><hr><p>The volatility step of the shock matrix.</p>", Restorable:=False, CustomGroup:="Shock")>
        Public Property PEShockMatrixVolatility As Double
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 0, moNewUnderlyingUserData.PEShockMatrixVolatility)
            End Get
            Set(ByVal value As Double)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.PEShockMatrixVolatility = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Shock Matrix Volatility Is %", "<h4>SHOCK MATRIX VOLATILITY IS %</h4><hr><p>The volatility step is a percentage of the volatility.</p>", Restorable:=False, CustomGroup:="Shock")>
        Public Property PEShockMatrixVolatilityIsPercentage As Boolean
            Get
                Return moNewUnderlyingUserData IsNot Nothing AndAlso moNewUnderlyingUserData.PEShockMatrixVolatilityIsPercentage
            End Get
            Set(ByVal value As Boolean)
                ' Like the other contract settings, this is written to the user data clone and
                ' reaches the contract on Apply.
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.PEShockMatrixVolatilityIsPercentage = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Shock Underlying Change %", "<h4>SHOCK UNDERLYING CHANGE %</h4><hr><p>The underlying move of the shock impact.</p>", Restorable:=False, CustomGroup:="Shock")>
        Public Property PEShockImpactUnderlyingChangePercentage As Double
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 0, moNewUnderlyingUserData.PEShockImpactUnderlyingChangePercentage)
            End Get
            Set(ByVal value As Double)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.PEShockImpactUnderlyingChangePercentage = value : SetChanged()
            End Set
        End Property

        <PropertyConfig("Shock Volatility", "<h4>SHOCK VOLATILITY</h4><hr><p>The volatility move of the shock impact.</p>", Restorable:=False, CustomGroup:="Shock")>
        Public Property PEShockImpactVolatility As Double
            Get
                Return If(moNewUnderlyingUserData Is Nothing, 0, moNewUnderlyingUserData.PEShockImpactVolatility)
            End Get
            Set(ByVal value As Double)
                If moNewUnderlyingUserData IsNot Nothing Then moNewUnderlyingUserData.PEShockImpactVolatility = value : SetChanged()
            End Set
        End Property

        ''' <summary>The contract's user data has no such flag; the builder keeps it for the session.</summary>
        <PropertyConfig("Shock Volatility Is %", "<h4>SHOCK VOLATILITY IS %</h4><hr><p>The volatility move is a percentage of the volatility.</p>", Restorable:=False, CustomGroup:="Shock")>
        Public Property PEShockImpactVolatilityIsPercentage As Boolean
            Get
                ' Kept only in this window. It is lost on close and does not mark the window
                ' changed.
                Return mblnPEShockImpactVolatilityIsPercentage
            End Get
            Set(ByVal value As Boolean)
                mblnPEShockImpactVolatilityIsPercentage = value
            End Set
        End Property

#End Region

#Region "IConfigurable"

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Model Builder"
            End Get
        End Property

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                ' Unique to each window instance, from the Guid made in the constructor.
                Return mConfigId.ToString()
            End Get
        End Property

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Model Builder"
            End Get
        End Property

        ''' <summary>The member filters of the editors' contexts decide what shows; nothing is taken out here.</summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' Returning False for every name leaves all filtering to the member filters.
            Return False
        End Function

        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            ' Every property is disabled until a profile is shown.
            Return moProfile IsNot Nothing
        End Function

#End Region

    End Class

End Namespace
