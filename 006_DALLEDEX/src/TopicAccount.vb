''' <summary>
''' Binds a subscription topic to one field of an account and turns the account's current state into
''' updates that are produced only on change. TryCreateTopic builds an instance through the
''' protected constructor and runs Init, which accepts request strings of the form "Account",
''' account, field and stores the account number, field and unique ID. TryGetTopicUpdate then reads
''' the account property for that field and passes it to the TryCreateUpdateData overload that
''' matches the value's type. Each overload compares the value with a cached last value and yields
''' UpdateData only when it differs. Init must succeed first, because the Field it sets drives every
''' later lookup.
''' </summary>
Friend Class TopicAccount : Inherits Topic
#Region "Variables"
    ''' <summary>
    ''' Last numeric value sent, shared by the Integer, Decimal and DateTime overloads; the DateTime
    ''' overload stores Ticks here.
    ''' </summary>
    Private mdecLastValue As Decimal? = Nothing
    ''' <summary>
    ''' Last text sent, after blank input has been replaced by "--".
    ''' </summary>
    Private mstrLastValue As String = Nothing
    ''' <summary>
    ''' Last value sent by either Double overload.
    ''' </summary>
    Private mdblLastValue As Double? = Nothing
    Private mblnLastValue As Boolean? = Nothing
    Private mstrUniqueID As String
    ''' <summary>
    ''' Set to True whenever Init receives exactly three strings, even if the account or field is
    ''' blank and Init then fails.
    ''' </summary>
    Private mbSubscribed As Boolean
    ''' <summary>
    ''' Assigned only when Init validates, so it stays Nothing after a failed Init.
    ''' </summary>
    Private mstrAccountNumber As String
#End Region
#Region "Class Scope"
    ''' <summary>
    ''' Protected, so callers outside the class hierarchy get instances only through TryCreateTopic,
    ''' which always runs Init.
    ''' </summary>
    Protected Sub New(ByVal topicid As Integer)
        MyBase.New(topicid)
    End Sub
#End Region
#Region "Public Interface"


    ''' <summary>
    ''' Returns True only for exactly three strings whose first is "Account" and whose second and
    ''' third are not blank; any other shape returns False.
    ''' </summary>
    Protected Friend Overrides Function Init(strings As Array) As Boolean
        Dim success As Boolean = False
        If SetStrings(strings) Then
            Dim xType As String = strings.GetValue(0).ToString
            If xType = "Account" Then

                '*** subscribed, account has to have Account//field
                Dim xAccount As String = ""
                Dim xField As String = ""
                Dim xValid As Boolean = True
                ' The count is checked on the argument, but the values are read through Me.Strings
                ' after SetStrings has accepted the array.
                If strings.Length = 3 Then
                    xAccount = Me.Strings.GetValue(1).ToString
                    xField = Me.Strings.GetValue(2).ToString
                    mbSubscribed = True
                    If String.IsNullOrWhiteSpace(xAccount) OrElse String.IsNullOrWhiteSpace(xField) Then xValid = False
                Else
                    xValid = False
                End If

                ' Built before validation, so UniqueID is assigned even when Init returns False;
                ' for example {"Account","A1","Balance"} gives "Account.A1.Balance".
                mstrUniqueID = xType & "." & xAccount & "." & xField

                ' Field and account number change only on success, so a failed Init leaves them as
                ' they were.
                If xValid Then
                    mstrAccountNumber = xAccount
                    mstrField = xField
                    success = True
                End If
            End If
        End If
        Return success
    End Function
    Public Overrides ReadOnly Property UniqueID As String
        Get
            Return mstrUniqueID
        End Get
    End Property

    Public ReadOnly Property Subscribe As Boolean
        Get
            Return mbSubscribed
        End Get
    End Property

    Public ReadOnly Property AccountNumber As String
        Get
            Return mstrAccountNumber
        End Get
    End Property

    ''' <summary>
    ''' On failure the ByRef topic is set to Nothing and the half-built instance is dropped.
    ''' </summary>
    Public Shared Function TryCreateTopic(TopicID As Integer, strings As Array, ByRef topic As TopicAccount) As Boolean
        Dim xNewTopic As TopicAccount = Nothing
        xNewTopic = New TopicAccount(TopicID)
        If xNewTopic.Init(strings) Then
            topic = xNewTopic
            Return True
        Else
            topic = Nothing
            Return False
        End If
    End Function
    ''' <summary>
    ''' The Integer is widened to Decimal and shares the decimal cache, so a cached 5D followed by
    ''' the Integer 5 produces no update.
    ''' </summary>
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As Integer, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Value.Equals(CDec(value)) Then
            mdecLastValue = value
            updatedata = New UpdateData(topicid, value)
            success = True
        End If
        Return success
    End Function
    ''' <summary>
    ''' A Nothing value is skipped without clearing the cache, so the sequence 2.5, Nothing, 2.5
    ''' sends only the first 2.5.
    ''' </summary>
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As Double?, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If value.HasValue Then
            If Not mdblLastValue.HasValue OrElse Not mdblLastValue.Value.Equals(value.Value) Then
                mdblLastValue = value
                updatedata = New UpdateData(topicid, value)
                success = True
            End If
        End If
        Return success
    End Function
    ''' <summary>
    ''' Non-nullable Double always passes the HasValue test, so only equality with the cached value
    ''' can suppress it.
    ''' </summary>
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As Double, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If Not mdblLastValue.HasValue OrElse Not mdblLastValue.Equals(value) Then
            mdblLastValue = value
            updatedata = New UpdateData(topicid, value)
            success = True
        End If
        Return success
    End Function

    ''' <summary>
    ''' Same skip-on-Nothing rule as the nullable Double overload, but against the decimal cache.
    ''' </summary>
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As Decimal?, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If value.HasValue Then
            If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Value.Equals(value.Value) Then
                mdecLastValue = value
                updatedata = New UpdateData(topicid, value)
                success = True
            End If
        End If
        Return success
    End Function
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As Decimal, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Value.Equals(value) Then
            mdecLastValue = value
            updatedata = New UpdateData(topicid, value)
            success = True
        End If
        Return success
    End Function
    ''' <summary>
    ''' Nothing and Date.MinValue are both treated as no value and never sent. Other dates are
    ''' compared by Ticks in the decimal cache, so an unchanged date is sent once.
    ''' </summary>
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As DateTime?, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If value.HasValue AndAlso Not value.Value.Equals(Date.MinValue) Then
            If Not mdecLastValue.HasValue OrElse Not mdecLastValue.Value.Equals(CDec(value.Value.Ticks)) Then
                mdecLastValue = value.Value.Ticks
                updatedata = New UpdateData(topicid, value)
                success = True
            End If
        End If
        Return success
    End Function
    ''' <summary>
    ''' Nothing is ignored; only a change between True and False, or the first known value, produces
    ''' an update.
    ''' </summary>
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As Boolean?, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If value.HasValue Then
            If Not mblnLastValue.HasValue OrElse Not mblnLastValue.Value.Equals(value.Value) Then
                mblnLastValue = value.Value
                updatedata = New UpdateData(topicid, value)
                success = True
            End If
        End If
        Return success
    End Function
    ''' <summary>
    ''' Null, empty or whitespace text becomes "--" before comparison, so the first blank value is
    ''' sent as "--" and later blanks are suppressed.
    ''' </summary>
    Private Function TryCreateUpdateData(ByVal topicid As Integer, ByVal value As String, ByRef updatedata As UpdateData) As Boolean
        updatedata = Nothing
        Dim success As Boolean = False
        If String.IsNullOrWhiteSpace(value) Then value = "--"
        If mstrLastValue Is Nothing OrElse Not mstrLastValue.Equals(value) Then
            mstrLastValue = value
            updatedata = New UpdateData(topicid, value)
            success = True
        End If
        Return success
    End Function
    ''' <summary>
    ''' Returns False and leaves updatedata as passed in when the account is Nothing or the field
    ''' matches no case.
    ''' </summary>
    Public Function TryGetTopicUpdate(ByVal account As DALLEDEX.Account, ByRef updatedata As UpdateData) As Boolean
        Dim success As Boolean = False
        If account Is Nothing Then Return success

        ' While the details request is incomplete, every call returns True with the request
        ' response. This bypasses the caches, so the first real value afterwards is compared with
        ' whatever was cached before.
        If Not account.LastDetailsRequestComplete Then
            updatedata = New UpdateData(Me.TopicID, account.LastDetailsRequestResponse)
            Return True
        End If

        ' Which overload runs depends on each Account property's declared type. Status and Mode
        ' are converted with ToString so they go through the string path.
        Select Case Me.Field
            Case "Notifications" : success = TryCreateUpdateData(Me.TopicID, account.LastNotification, updatedata)
            Case "AccountID" : success = TryCreateUpdateData(Me.TopicID, account.AccountID, updatedata)
            Case "Name" : success = TryCreateUpdateData(Me.TopicID, account.Name, updatedata)
            Case "Number" : success = TryCreateUpdateData(Me.TopicID, account.AccountNumber, updatedata)
            Case "Balance" : success = TryCreateUpdateData(Me.TopicID, account.Balance, updatedata)
            Case "Margin" : success = TryCreateUpdateData(Me.TopicID, account.Margin, updatedata)
            Case "WorkingMargin" : success = TryCreateUpdateData(Me.TopicID, account.WorkingMargin, updatedata)
            Case "FilledMargin" : success = TryCreateUpdateData(Me.TopicID, account.FilledMargin, updatedata)
            Case "WorkingDelta" : success = TryCreateUpdateData(Me.TopicID, account.WorkingDelta, updatedata)
            Case "FilledDelta" : success = TryCreateUpdateData(Me.TopicID, account.FilledDelta, updatedata)
            Case "PL" : success = TryCreateUpdateData(Me.TopicID, account.PL, updatedata)
            Case "OvernightUPL" : success = TryCreateUpdateData(Me.TopicID, account.OvernightUPL, updatedata)
            Case "RPL" : success = TryCreateUpdateData(Me.TopicID, account.RPL, updatedata)
            Case "UPL" : success = TryCreateUpdateData(Me.TopicID, account.UPL, updatedata)
            Case "Status" : success = TryCreateUpdateData(Me.TopicID, account.Status.ToString, updatedata)
            Case "Cash" : success = TryCreateUpdateData(Me.TopicID, account.Cash, updatedata)
            Case "NetEquity" : success = TryCreateUpdateData(Me.TopicID, account.NetEquity, updatedata)
            Case "MinBalance" : success = TryCreateUpdateData(Me.TopicID, account.MinBalance, updatedata)
            Case "LossLimitPercent" : success = TryCreateUpdateData(Me.TopicID, account.LossLimitPC, updatedata)
            Case "LossLimit" : success = TryCreateUpdateData(Me.TopicID, account.LossLimit, updatedata)
            Case "Firm" : success = TryCreateUpdateData(Me.TopicID, account.Firm, updatedata)
            Case "WarningMargin" : success = TryCreateUpdateData(Me.TopicID, account.WarningMargin, updatedata)
            Case "WarningPL" : success = TryCreateUpdateData(Me.TopicID, account.WarningPL, updatedata)
            Case "WarningLL" : success = TryCreateUpdateData(Me.TopicID, account.WarningLL, updatedata)
            Case "WarningSummary" : success = TryCreateUpdateData(Me.TopicID, account.WarningSummary, updatedata)
            Case "WarningWorst" : success = TryCreateUpdateData(Me.TopicID, account.WarningWorst, updatedata)
            Case "WarningThresholdMargin" : success = TryCreateUpdateData(Me.TopicID, account.WarningThresholdMargin, updatedata)
            Case "WarningThresholdPL" : success = TryCreateUpdateData(Me.TopicID, account.WarningThresholdPL, updatedata)
            Case "WarningThresholdLL" : success = TryCreateUpdateData(Me.TopicID, account.WarningThresholdLL, updatedata)
            Case "WarningThresholdWorst" : success = TryCreateUpdateData(Me.TopicID, account.WarningThresholdWorst, updatedata)
            Case "TotalWorkingOrders" : success = TryCreateUpdateData(Me.TopicID, account.TotalWorkingOrders, updatedata)
            Case "TotalWorkingQuantity" : success = TryCreateUpdateData(Me.TopicID, account.TotalWorkingQuantity, updatedata)
            Case "TotalDayBuys" : success = TryCreateUpdateData(Me.TopicID, account.TotalDayBuys, updatedata)
            Case "TotalDaySells" : success = TryCreateUpdateData(Me.TopicID, account.TotalDaySells, updatedata)
            Case "Mode" : success = TryCreateUpdateData(Me.TopicID, account.Mode.ToString, updatedata)
            Case "MaxPosition" : success = TryCreateUpdateData(Me.TopicID, account.MaxPosition, updatedata)
            Case "Premium" : success = TryCreateUpdateData(Me.TopicID, account.Premium, updatedata)
            Case "SettlementPL" : success = TryCreateUpdateData(Me.TopicID, account.SettlementPL, updatedata)
            Case "PLPercent" : success = TryCreateUpdateData(Me.TopicID, account.PLPercent, updatedata)
            Case "FeesAndCommissions" : success = TryCreateUpdateData(Me.TopicID, account.FeesAndCommissions, updatedata)
            Case "NetSettlementPL" : success = TryCreateUpdateData(Me.TopicID, account.NetSettlementPL, updatedata)
            Case "NetPL" : success = TryCreateUpdateData(Me.TopicID, account.NetPL, updatedata)
            Case "DayPL" : success = TryCreateUpdateData(Me.TopicID, account.DayPL, updatedata)
            Case "NetLiq" : success = TryCreateUpdateData(Me.TopicID, account.NetLiq, updatedata)
            Case "ImportedNetLiq" : success = TryCreateUpdateData(Me.TopicID, account.ImportedNetLiq, updatedata)
            ' Wrapping in DateTime? routes the date to the overload that drops Date.MinValue.
            Case "ImportedNetLiqDate" : success = TryCreateUpdateData(Me.TopicID, New DateTime?(account.ImportedNetLiqDate), updatedata)
            Case "PrevImportedNetLiq" : success = TryCreateUpdateData(Me.TopicID, account.PrevImportedNetLiq, updatedata)
            Case "PrevImportedNetLiqDate" : success = TryCreateUpdateData(Me.TopicID, New DateTime?(account.PrevImportedNetLiqDate), updatedata)
            Case "NetEquitySettle" : success = TryCreateUpdateData(Me.TopicID, account.NetEquitySettle, updatedata)
            Case "NetEquityMidPoint" : success = TryCreateUpdateData(Me.TopicID, account.NetEquityMidPoint, updatedata)
            Case "NetEquityTheo" : success = TryCreateUpdateData(Me.TopicID, account.NetEquityTheo, updatedata)
            Case "UPLPrevDayHeldSettleSettle" : success = TryCreateUpdateData(Me.TopicID, account.UPLPrevDayHeldSettleSettle, updatedata)
            Case "UPLCurDayHeldSettle" : success = TryCreateUpdateData(Me.TopicID, account.UPLCurDayHeldSettle, updatedata)
            Case "UPLTotalSettle" : success = TryCreateUpdateData(Me.TopicID, account.UPLTotalSettle, updatedata)
            Case "UPLPrevDayMidPrice" : success = TryCreateUpdateData(Me.TopicID, account.UPLPrevDayMidPrice, updatedata)
            Case "UPLCurDayMidPrice" : success = TryCreateUpdateData(Me.TopicID, account.UPLCurDayMidPrice, updatedata)
            Case "UPLTotalMidPrice" : success = TryCreateUpdateData(Me.TopicID, account.UPLTotalMidPrice, updatedata)
            Case "UPLPrevDayTheo" : success = TryCreateUpdateData(Me.TopicID, account.UPLPrevDayTheo, updatedata)
            Case "UPLCurDayTheo" : success = TryCreateUpdateData(Me.TopicID, account.UPLCurDayTheo, updatedata)
            Case "UPLTotalTheo" : success = TryCreateUpdateData(Me.TopicID, account.UPLTotalTheo, updatedata)
            ' Reads the same source as "Notifications", so either field name yields the same
            ' stream.
            Case "Notification" : success = TryCreateUpdateData(Me.TopicID, account.LastNotification, updatedata)
            ' Wrapping in Boolean? selects the Boolean overload, the only one that uses the
            ' Boolean cache.
            Case "NotificationIsImportant" : success = TryCreateUpdateData(Me.TopicID, New Boolean?(account.LastImportant), updatedata)
        End Select
        Return success
    End Function
#End Region
End Class
