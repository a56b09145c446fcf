''' <summary>
''' A user-edited series stored only in a user or firm database. Its constructor requires a firm,
''' one of those two storage types and a contract with expiries, then runs the optional
''' AttachSeriesConfigEx hook. Profiles are made one per contract expiry. Copying and updating work
''' by writing configs to XML nodes and loading those nodes into the target, with extension settings
''' passed through the Attach hooks. UpdateFromLinkedSeries also rescales strike, reference and crux
''' cash by the point-value ratio of the two underlying markets. GetExpiryData turns the series into
''' records keyed by expiry, with 0 for the series itself, and GetSaveRequiredExpiries compares
''' those records against another series.
''' </summary>
Public Class ModelSeriesManual
  Inherits ModelSeriesBase

  Public Sub New(contract As Contract, firm As String, storage As MarketDataStorageType)
    MyBase.New(contract, firm, storage)
    ' These checks run after the base constructor, so an invalid argument throws only after base
    ' setup has already happened.
    If String.IsNullOrWhiteSpace(firm) Then Throw New Exception("ModelSeriesManual::New firm can not be empty")
    'Storage UserDB or FirmDB only ... manual stuff saved locally is strange
    If storage <> MarketDataStorageType.UserDB AndAlso storage <> MarketDataStorageType.FirmDB Then Throw New Exception("ModelSeriesManual::New storage must be UserDB or FirmDB")
    If contract.Expiries.Count = 0 Then Throw New Exception("ModelSeriesManual::New contract must have expiries for series and profile logic to even begin to function")

    ' The hook gets no XML node here; TryCopySeries and UpdateFromLinkedSeries pass a node of
    ' saved extension settings instead.
    If DALLEDEX.APIPlus.Contract.AttachSeriesConfigEx IsNot Nothing Then DALLEDEX.APIPlus.Contract.AttachSeriesConfigEx.Invoke(Me.Contract, Me, Nothing)

  End Sub

  Friend Overrides Function TryCreateProfile(node As Xml.XmlNode, ByRef profile As VolatilityProfileBase) As Boolean
    Dim bRet As Boolean = False
    Try
      If node IsNot Nothing Then
        Dim iExpiry As Integer
        ' "ExpiryDate" is tried first and "Expiry" second; if neither parses as an integer, the
        ' result is False and profile is left unchanged.
        If Integer.TryParse(XMLUtil.GetAttribute(node, "ExpiryDate", ""), iExpiry) OrElse Integer.TryParse(XMLUtil.GetAttribute(node, "Expiry", ""), iExpiry) Then
          Return TryCreateProfile(iExpiry, profile)
        End If
      End If
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesManual::TryCreateProfile SeriesID={SeriesID} Error:{ex.ToString}", "Error")
    End Try
    Return bRet
  End Function

  Friend Overrides Function TryCreateProfile(expirydate As Integer, ByRef profile As VolatilityProfileBase) As Boolean
    Dim bRet As Boolean = False
    Try
      ' A profile is created only when the contract's Expiries lookup returns an object for this
      ' expiry; a Nothing result gives False.
      Dim oExpiry = Contract.Expiries(expirydate)
      If oExpiry IsNot Nothing Then
        profile = New VolatilityProfileManual(Me, expirydate)
        ' The profile is put into ProfileList before the hook and the calculator refresh run, so
        ' both act on a profile that is already registered.
        ProfileList(expirydate) = profile
        ' Applies the series' current Deleted state again now that the new profile is in the list.
        SetDeleted(Me.Deleted)
        If DALLEDEX.APIPlus.Contract.AttachProfileConfigEx IsNot Nothing Then DALLEDEX.APIPlus.Contract.AttachProfileConfigEx.Invoke(Me.Contract, profile, Nothing)
        'need knots....
        profile.RefreshVolatilityCalculator()
        bRet = True
      End If
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesManual::TryCreateProfile SeriesID={SeriesID} Error:{ex.ToString}", "Error")
    End Try
    Return bRet
  End Function

  Public Overrides Function TryCopySeries(ByRef destination As ModelSeriesBase) As Boolean
    Dim bRet As Boolean = False
    Try
      ' oRoot receives the base config and oExRoot receives the extension config, so the two sets
      ' of settings are loaded separately into the copy.
      Dim oXMLDoc As New Xml.XmlDocument
      Dim oRoot = oXMLDoc.CreateElement("ModelSeries")
      Dim oExRoot = oXMLDoc.CreateElement("ModelSeries")
      Config.SaveSettings(oRoot)

      Dim oConfig As IModelSettings = Nothing
      If Config.TryGetConfigEx(oConfig) Then
        oConfig.SaveSettings(oExRoot)
      End If

      'create a new manual series
      Dim oNewSeries As New ModelSeriesManual(Contract, Firm, Me.Storage)
      ' The copy takes this series' SaveRequiredAsOfTime, so it starts with the same save-required
      ' state.
      oNewSeries.SaveRequiredAsOfTime = Me.SaveRequiredAsOfTime
      oNewSeries.Config.LoadSettings(oRoot)
      ' Unlike in the constructor, the hook gets oExRoot here, so the new series receives the
      ' copied extension settings.
      If DALLEDEX.APIPlus.Contract.AttachSeriesConfigEx IsNot Nothing AndAlso Contract IsNot Nothing Then DALLEDEX.APIPlus.Contract.AttachSeriesConfigEx.Invoke(Contract, oNewSeries, oExRoot)

      'create new profiles
      'if one of the copied profiles fail for some reason just continue 
      'default to an empty profile
      For Each oProfile As VolatilityProfileBase In Me
        ' Each profile gets fresh base and extension nodes, so settings from one profile never
        ' leak into the next.
        Dim oProfileNode = oXMLDoc.CreateElement("Profile")
        Dim oProfileExNode = oXMLDoc.CreateElement("Profile")
        oProfile.Config.SaveSettings(oProfileNode)
        Dim oProfileConfig As IModelSettings = Nothing
        If oProfile.Config.TryGetConfigEx(oProfileConfig) Then
          oProfileConfig.SaveSettings(oProfileExNode)
        End If
        Dim oNewProfile As VolatilityProfileBase = Nothing
        ' If the expiry no longer exists on the contract, TryCreateProfile returns False and that
        ' profile is skipped while the copy continues.
        If oNewSeries.TryCreateProfile(oProfile.Config.ExpiryDate, oNewProfile) Then
          'after creating the new profile basic settings automatically created (but no event)
          'load back up settings from before
          oNewProfile.Deleted = oProfile.Deleted
          oNewProfile.SaveRequiredAsOfTime = oProfile.SaveRequiredAsOfTime
          ' Loading the saved settings after creation overwrites the defaults that
          ' TryCreateProfile applied.
          oNewProfile.Config.LoadSettings(oProfileNode)
          If Contract IsNot Nothing AndAlso DALLEDEX.APIPlus.Contract.AttachProfileConfigEx IsNot Nothing Then
            'signalr requires a base profile since ModelSeries.TryCreateProfile already creates a base profile (ModelSeries does not have an event for new profiles)
            DALLEDEX.APIPlus.Contract.AttachProfileConfigEx.Invoke(Contract, oNewProfile, oProfileExNode)
          End If
        End If
      Next

      'currently subscribers cant process deletes on new series events
      'just set deleted pre-event
      oNewSeries.SetDeleted(Me.Deleted)

      'linked settings are not on the ModelSeriesBase.ProfileList so copy need to load up again to 
      If LinkedParent IsNot Nothing Then Call oNewSeries.LinkParent(LinkedParent.Contract, LinkedParent.SeriesID, False)
      ' UpdateModel runs last, after the Deleted state and the parent link are set, so the model
      ' reflects the finished copy.
      oNewSeries.UpdateModel()

      ' destination is assigned only on success; an exception leaves it unchanged and returns
      ' False.
      destination = oNewSeries
      bRet = True
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesManual::TryCopySeries [{Config.SeriesID}] Error: [{ex.ToString}]: ", "Error")
    End Try
    Return bRet
  End Function

  Public Overrides Sub RemoveProfile(expirydate As Integer)
    ' Removes the entry from the profile list only; no save is marked and no event is raised here.
    Call moProfileList.Remove(expirydate)
  End Sub

  Public Overrides Function UpdateFromSeries(ByRef source As ModelSeriesBase) As Boolean
    Dim bRet As Boolean = False
    Try
      If source IsNot Nothing Then
        ' Update events stay suppressed until Finally, so the many config changes below produce a
        ' single SeriesUpdate.
        SuppressUpdateEvent = True
        'series settings
        Dim oXMLDoc As New Xml.XmlDocument
        Dim oRoot = oXMLDoc.CreateElement("ModelSeries")
        source.Config.SaveSettings(oRoot)
        Dim oAttribute = oRoot.Attributes("SeriesID")
        ' The SeriesID attribute is rewritten to this series' ID before loading, so a source with
        ' ID "A" copied into series "B" leaves the config ID as "B".
        If oAttribute IsNot Nothing Then oAttribute.Value = Config.SeriesID
        'need to create a new config and have it created with SettingsUpdateEx because of situations where a new SettingObject was assigned
        Config.LoadSettings(oRoot)

        'really the same picture here ... we only need to load up once
        'everything else loads up from the xml settings loaded up here
        Me.SaveRequiredAsOfTime = DateTime.MaxValue

        'profile settings
        For Each oFromProfile As VolatilityProfileBase In source

          'existing profile or create new
          Dim oNewProfile As VolatilityProfileBase = Nothing
          If Not TryGetProfile(oFromProfile.ExpiryDate, oNewProfile) Then
            ' This builds the profile directly, without TryCreateProfile's contract-expiry check
            ' or the AttachProfileConfigEx hook.
            oNewProfile = New VolatilityProfileManual(Me, oFromProfile.ExpiryDate)
          End If
          If oNewProfile IsNot Nothing Then
            oNewProfile.Deleted = oFromProfile.Deleted
            Dim oProfile As Xml.XmlNode = oXMLDoc.CreateElement("Profile")
            oFromProfile.Config.SaveSettings(oProfile)
            oNewProfile.Config.LoadSettings(oProfile)
          End If
        Next
        ' The source's Deleted state is applied after all profiles have been loaded.
        SetDeleted(source.Deleted)
        UpdateModel()

        Dim oSourceParent As ModelSeriesBase = Nothing
        If source.LinkedParent IsNot Nothing Then
          ' The parent is resolved through the parent contract's SeriesList, so a parent that is
          ' no longer listed leaves oSourceParent as Nothing.
          source.LinkedParent.Contract.SeriesList.TryGetSeries(source.LinkedParent.SeriesID, oSourceParent)
        End If
        If oSourceParent Is Nothing Then
          ' If the source has no resolvable parent, this series drops its own link instead of
          ' keeping a stale one.
          ClearLinkedParent()
        Else
          LinkParent(oSourceParent.Contract, oSourceParent.SeriesID, False)
        End If

        bRet = True
      End If
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesManual::UpdateFromSeries [{Config.SeriesID}] Error: [{ex.ToString}]: ", "Error")
    Finally
      SuppressUpdateEvent = False
      ' The event is raised only on success; after a failure, suppression is lifted without any
      ' notification.
      If bRet Then RaiseSeriesUpdate()
    End Try
    Return bRet
  End Function

  Protected Overrides Sub UpdateFromLinkedSeries(ByRef source As ModelSeriesBase, suppresssave As Boolean)
    Try
      If source IsNot Nothing Then
        SuppressUpdateEvent = True
        'copy the settings of the source
        'change the series id to the series id of the destination 
        Dim oRootDoc As New Xml.XmlDocument
        Dim oProfiles As New List(Of VolatilityProfileBase)
        Dim oRoot = oRootDoc.CreateElement("ModelSeries")
        source.Config.SaveSettings(oRoot)
        ' A temporary config takes all of the source settings, then gets this series' name, ID and
        ' link-parent fields. It is written back onto the same node and loaded, so every setting
        ' except identity and link comes from the source.
        Dim oSrcConfig As New SeriesConfig(Nothing)
        oSrcConfig.LoadSettings(oRoot)
        oSrcConfig.Name = Config.Name
        oSrcConfig.SeriesID = Config.SeriesID
        oSrcConfig.LinkedParentSeriesID = Config.LinkedParentSeriesID
        oSrcConfig.LinkedParentExchangeID = Config.LinkedParentExchangeID
        oSrcConfig.LinkedParentContractID = Config.LinkedParentContractID
        oSrcConfig.SaveSettings(oRoot)
        Config.LoadSettings(oRoot)
        SetDeleted(source.Deleted)
        ' The save-required state is cleared after loading; whether anything is saved is decided
        ' at the end by suppresssave.
        ClearSaveRequired()

        Dim oSrcSeriesEx As IModelSettings = Nothing
        Dim oSrcSeriesNode As Xml.XmlNode = oRootDoc.CreateElement("ModelSeries")
        ' Extension settings are copied only when the hook is registered and the source actually
        ' has an extension config.
        If DALLEDEX.APIPlus.Contract.AttachSeriesConfigEx IsNot Nothing AndAlso source.Config.TryGetConfigEx(oSrcSeriesEx) Then
          oSrcSeriesEx.SaveSettings(oSrcSeriesNode)
          DALLEDEX.APIPlus.Contract.AttachSeriesConfigEx.Invoke(Contract, Me, oSrcSeriesNode)
        End If

        'profile settings
        For Each oFromProfile As VolatilityProfileBase In source

          'existing profile or create new
          Dim oNewProfile As VolatilityProfileBase = Nothing
          If Not TryGetProfile(oFromProfile.ExpiryDate, oNewProfile) Then
            oNewProfile = New VolatilityProfileManual(Me, oFromProfile.ExpiryDate)
          End If
          If oNewProfile IsNot Nothing Then
            oNewProfile.ClearSaveRequired()
            oNewProfile.Deleted = oFromProfile.Deleted
            Dim dMultiplier As Double = 1
            Dim dVolMultiplier As Double = 0
            Dim oNewProfileMkt As Market = Nothing
            Dim oOldProfileMkt As Market = Nothing
            ' The scale is set only when both underlying markets are found; otherwise dMultiplier
            ' stays 1. It is the source point value divided by this series' point value, so a
            ' source point value of 10 and a target of 50 give 0.2, and a strike cash of 2000
            ' becomes 400.
            If oNewProfile.TryGetUnderlyingMarket(oNewProfileMkt) AndAlso oFromProfile.TryGetUnderlyingMarket(oOldProfileMkt) Then
              'newprofilemkt to oldprofilemkt 
              dMultiplier = oOldProfileMkt.PointValue / oNewProfileMkt.PointValue
              'price * m = price_point * m_point / min_price_increment
              dVolMultiplier = oOldProfileMkt.MinPriceIncrement * dMultiplier / oNewProfileMkt.MinPriceIncrement
            End If

            Dim oToConfig As Xml.XmlNode = oRootDoc.CreateElement("Profile") 'xml for the profile 'copy to config 
            oFromProfile.Config.SaveSettings(oToConfig)
            ' The source profile config is loaded first because the knots and cash values set
            ' below must overwrite the unscaled copies it brings in.
            oNewProfile.Config.LoadSettings(oToConfig)

            Dim oProfileEx As IModelSettings = Nothing
            Dim oProfileExNode As Xml.XmlNode = oRootDoc.CreateElement("Profile")
            If DALLEDEX.APIPlus.Contract.AttachProfileConfigEx IsNot Nothing AndAlso oFromProfile.Config.TryGetConfigEx(oProfileEx) Then
              oProfileEx.SaveSettings(oProfileExNode)
              DALLEDEX.APIPlus.Contract.AttachProfileConfigEx.Invoke(Contract, oNewProfile, oProfileExNode) 'signalr hack so client def of ProfileConfigEx also created
            End If

            Dim oKnots As New List(Of VolatilityItem)
            For Each item In oFromProfile.Config.Knots.Values
              ' Only strike cash is scaled; each knot's volatility is copied unchanged.
              oKnots.Add(New VolatilityItem(item.StrikeCash * dMultiplier, item.Volatility))
            Next
            oNewProfile.VolCalc.SetKnots(oKnots)
            oNewProfile.Config.ReferenceCash = oFromProfile.Config.ReferenceCash * dMultiplier
            oNewProfile.Config.CruxCash = oFromProfile.Config.CruxCash * dMultiplier
            ' Profiles are collected so they can be saved together after the model update.
            oProfiles.Add(oNewProfile)
          End If
        Next
        UpdateModel()
        ' When suppresssave is True, nothing is marked for saving; otherwise each profile is saved
        ' and then the series itself.
        If suppresssave = False Then
          For Each oProfile In oProfiles
            oProfile.Save()
          Next
          Save()
        End If
      End If
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesManual::UpdateFromLinkedSeries [{Config.SeriesID}] Error: [{ex.ToString}]: ", "Error")
    Finally
      SuppressUpdateEvent = False
      ' This event is raised even when source is Nothing or an exception occurred, unlike in
      ' UpdateFromSeries.
      RaiseSeriesUpdate()
    End Try
  End Sub


  Public Overrides Function InUse() As Boolean
    If Me.Contract IsNot Nothing Then
      ' The contract decides whether the series is in use; a series without a contract is never in
      ' use.
      Return Me.Contract.IsSeriesInUse(Me)
    End If
    Return False
  End Function

  Public Overrides Sub Save()
    Try
      ' Save does not write anything; it marks the series as needing a save, and only for users in
      ' role InRoleANTS1 and only when the series is not empty.
      If Me.Contract.Host.UserData.InRoleANTS1 Then
        If Not IsEmpty() Then
          SetSaveRequired()
        End If
      End If
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesManual::Save [{Config.SeriesID}] Error: [{ex.ToString}]: ", "Error")
    End Try
  End Sub

  Public Overrides Function GetSaveRequiredExpiries(compare As ModelSeriesBase) As HashSet(Of Integer)
    Dim oExpiries As New HashSet(Of Integer)
    Try
      Dim oExpiryData = GetExpiryData()
      Dim oCompareData As New SortedList(Of Integer, MarketData.ExpiryData)
      ' With no compare series, the comparison data stays empty, so every record counts as new.
      If compare IsNot Nothing Then
        oCompareData = compare.GetExpiryData()
      End If
      For Each oData In oExpiryData.Values
        Dim oCompare As MarketData.ExpiryData = Nothing
        If oCompareData.TryGetValue(oData.ExpiryDate, oCompare) Then
          ' A record present in both is included when its Deleted state or its Data differs.
          If Not oData.Deleted.Equals(oCompare.Deleted) OrElse Not oData.Data.Equals(oCompare.Data) Then
            If Not oExpiries.Contains(oData.ExpiryDate) Then
              oExpiries.Add(oData.ExpiryDate)
            End If
          End If
        Else
          ' Records missing from compare count only while this series is not deleted. For example,
          ' with records {0, A} and compare holding an identical 0, the result is {A}, or empty
          ' when the series is deleted.
          If Me.Deleted = Deleted.DeletedNone Then  'dont trigger save when deleted
            If Not oExpiries.Contains(oData.ExpiryDate) Then
              oExpiries.Add(oData.ExpiryDate)
            End If
          End If
        End If
      Next
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesBase::GetSaveRequiredExpiries [{Config.SeriesID}] Error: [{ex.ToString}]: ", "Error")
    End Try

    Return oExpiries
  End Function

  ''' <summary>
  ''' Each record gets its own new XmlDocument whose root is ModelSeries carrying the SeriesID
  ''' attribute.
  ''' </summary>
  Private Function CreateSeriesRecordNode(seriesid As String) As Xml.XmlNode
    Dim oXMLDoc As New Xml.XmlDocument
    Dim oRootNode = oXMLDoc.AppendChild(oXMLDoc.CreateElement("ModelSeries"))
    Dim oSeriesID = oRootNode.Attributes.Append(oXMLDoc.CreateAttribute("SeriesID"))
    oSeriesID.Value = seriesid
    Return oRootNode
  End Function

  ''' <summary>
  ''' Returns the Profile child rather than the root; callers serialise its ParentNode, so each
  ''' stored profile record is wrapped in the SeriesID root.
  ''' </summary>
  Private Function CreateProfileRecordNode(seriesid As String) As Xml.XmlNode
    Dim oXMLDoc As New Xml.XmlDocument
    Dim oRootNode = oXMLDoc.AppendChild(oXMLDoc.CreateElement("ModelSeries"))
    Dim oSeriesID = oRootNode.Attributes.Append(oXMLDoc.CreateAttribute("SeriesID"))
    Dim oProfileNode = oRootNode.AppendChild(oXMLDoc.CreateElement("Profile"))
    oSeriesID.Value = seriesid
    Return oProfileNode
  End Function

  Public Overrides Function GetExpiryData() As SortedList(Of Integer, MarketData.ExpiryData)
    Dim oExpiries As New SortedList(Of Integer, MarketData.ExpiryData)
    moSyncController.EnterLock("ModelSeriesBase::GetExpiryData")
    Try
      Dim oRootNode = CreateSeriesRecordNode(SeriesID)
      'series settings
      Dim oConfig As IModelSettings = Nothing
      If Config.TryGetConfigEx(oConfig) Then
        oConfig.SaveSettings(oRootNode)
      End If
      ' Extension settings are written first and base config second onto the same root; this
      ' becomes the record under key 0.
      Config.SaveSettings(oRootNode)

      'create the series entry
      oExpiries.Add(0, New MarketData.ExpiryData(0, oRootNode.OuterXml, Deleted))

      'profile settings
      For Each oProfile In Me
        'dont save empty profiles that have not been ... marked empty (prevent scraping from new series)  #6120
        If oProfile.Deleted.Equals(Deleted.DeletedNone) AndAlso oProfile.IsConfigured OrElse Not oProfile.Deleted.Equals(Deleted.DeletedNone) Then
          ' AndAlso binds tighter than OrElse: a non-deleted profile is kept only when
          ' IsConfigured is true, while any deleted profile is always kept, so deletions still
          ' produce records.
          Dim oProfileNode = CreateProfileRecordNode(SeriesID)
          oProfile.Config.SaveSettings(oProfileNode)
          ' The Profile element starts with no attributes, so the record is added only when
          ' SaveSettings wrote at least two.
          If oProfileNode.Attributes.Count > 1 Then
            oExpiries.Add(oProfile.ExpiryDate, New MarketData.ExpiryData(oProfile.Config.ExpiryDate, oProfileNode.ParentNode.OuterXml, oProfile.Deleted))
          End If
        End If
      Next
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesBase::GetExpiryData [{Config.Name}] Error: [{ex.ToString}]: ", "Error")
    Finally
      moSyncController.ExitLock("ModelSeriesBase::GetExpiryData")
    End Try
    Return oExpiries
  End Function

  Public Overrides Function TryGetExpiryData(expirydate As Integer, ByRef expirydata As MarketData.ExpiryData) As Boolean
    Dim bRet As Boolean = False
    moSyncController.EnterLock("ModelSeriesBase::TryGetExpiryData")
    Try
      Dim oRootNode = CreateSeriesRecordNode(SeriesID)
      ' Expiry 0 asks for the series record, built the same way as GetExpiryData's key-0 entry.
      If expirydate.Equals(0) Then
        Dim oConfig As IModelSettings = Nothing
        If Config.TryGetConfigEx(oConfig) Then
          oConfig.SaveSettings(oRootNode)
        End If
        Config.SaveSettings(oRootNode)
        expirydata = New MarketData.ExpiryData(0, oRootNode.OuterXml, Deleted)
        bRet = True
      Else
        Dim oProfile As VolatilityProfileBase = Nothing
        ' An unknown expiry, a profile filtered out below, or one with too few attributes returns
        ' False and leaves expirydata unassigned.
        If moProfileList.TryGetValue(expirydate, oProfile) Then
          'dont save empty profiles that have not been ... marked empty (prevent scraping from new series)  #6120
          If oProfile.Deleted.Equals(Deleted.DeletedNone) AndAlso oProfile.IsConfigured OrElse Not oProfile.Deleted.Equals(Deleted.DeletedNone) Then
            Dim oProfileNode = CreateProfileRecordNode(SeriesID)
            oProfile.Config.SaveSettings(oProfileNode)
            If oProfileNode.Attributes.Count > 1 Then
              expirydata = New MarketData.ExpiryData(oProfile.Config.ExpiryDate, oProfileNode.ParentNode.OuterXml, oProfile.Deleted)
              bRet = True
            End If
          End If
        End If
      End If
    Catch ex As Exception
      Trace.WriteLine($"ModelSeriesBase::TryGetExpiryData [{Config.Name}] Error: [{ex.ToString}]: ", "Error")
    Finally
      moSyncController.ExitLock("ModelSeriesBase::TryGetExpiryData")
    End Try
    Return bRet
  End Function

End Class
