' Turns one total quantity into a set of timed order legs and submits them as a single order
' batch. GenerateRandomLegs derives a slice count and passes every setting to a Slicer.Slices
' collection. It then converts the slices into OrderTemplateLeg objects sorted by time offset.
' TryGetOrderSubmit calls it on each submission, gives every leg a price and a timed activation,
' and adds the legs to one OrderSubmit. The settings sit in clamped properties that IsValid
' checks, FilterProperty selects by slice mode and CopyTo duplicates.
Imports DALLEDEX.T4Grid.Configuration

Namespace OrderTemplates.Templates
    Public Class SlicerOrderTemplate
        Inherits OrderSubmissionTemplateBase

        Sub New(uniqueid As String)
            MyBase.New(uniqueid)
        End Sub

        Public Overrides ReadOnly Property TemplateType As Classes.OrderTemplateType
            Get
                Return OrderTemplateType.Slicer
            End Get
        End Property

        Public Overrides ReadOnly Property OrderLink As OrderLink
            Get
                Return OrderLink.[Singles]
            End Get
        End Property


        ''' <summary>
        ''' Always returns a list, never Nothing, ordered by ascending time offset. An invalid
        ''' Slices collection gives an empty list. An exception is traced, and the list is returned
        ''' as far as it was filled.
        ''' </summary>
        Public Function GenerateRandomLegs() As List(Of OrderTemplateLeg)
            Dim result As New List(Of OrderTemplateLeg)
            Try
                Dim legMap As New Dictionary(Of String, OrderTemplateLeg)
                Dim now1 As New Date(Now.Year, Now.Month, Now.Day)
                Dim sliceCount As Integer = Me.Slices
                ' Count mode uses Slices as is. Average-size mode divides Quantity by
                ' AvgSliceSize, rounds with CInt (which sends halves to the even neighbour) and
                ' lifts the result to at least 1. For example 100 / 30 gives 3, 100 / 40 = 2.5
                ' gives 2, and 100 / 200 = 0.5 gives 0, which is raised to 1.
                If Me.SlicerSlice = SlicerSliceType.QtyAndAvgQtyPerSlice Then
                    ' AvgSliceSize is stored without clamping, so zero is caught here before it
                    ' could be used as a divisor, and it yields a single slice.
                    If Me.AvgSliceSize = 0 Then
                        sliceCount = 1
                    Else
                        sliceCount = Math.Max(CInt(CDbl(Me.Quantity) / CDbl(Me.AvgSliceSize)), 1)
                    End If
                End If

                ' How volumes, time offsets and max show are spread is decided inside Slices; this
                ' method only reads each slice's Volume, TimeOffsetSeconds and MaxShow back.
                Dim list As New Slicer.Slices(Me.Quantity, sliceCount, Me.VolumeDeviationPercent, Me.StartTime, Me.TimeDeviationPercent, Me.MaxShowPercent, Me.TimeSpan.TotalSeconds)
                ' When the collection reports itself invalid, no legs are built.
                If list.IsValid Then
                    For Each item As Slicer.Slice In list
                        ' Side and the zero part are the same for every slice, so the key varies
                        ' by time offset alone. Slices sharing an offset collapse into one leg,
                        ' with the later one overwriting the earlier, e.g. two slices at 600 s
                        ' keep only the second one's volume.
                        Dim key As String = String.Format("{0}_{1}_{2}", Me.BuySell, 0, item.TimeOffsetSeconds)
                        Dim leg As OrderTemplateLeg = Nothing
                        ' One time type applies to all legs: the day session unless GTC is set.
                        Dim tt As TimeType = TimeType.Session_DAY
                        If Me.GTC Then tt = TimeType.Session_GTC
                        leg = New OrderTemplateLeg(item.Volume, Me.BuySell, 0, item.TimeOffsetSeconds, Me.GetPriceType, tt, 0, False, item.MaxShow)
                        legMap(key) = leg
                    Next
                End If

                ' The dictionary's value order is not relied on. The sort puts the legs into time
                ' order so that index 0 in TryGetOrderSubmit is the earliest leg.
                result.AddRange(legMap.Values)
                ' Ties on offset fall back to absolute PriceLevel, then to signed PriceLevel, so
                ' -2 precedes 2. Null entries sort first, and a comparer exception is traced and
                ' returns the comparison reached so far.
                result.Sort(Function(x As OrderTemplateLeg, y As OrderTemplateLeg) As Integer
                                Dim ret As Integer = 0
                                Try
                                    If x IsNot Nothing AndAlso y IsNot Nothing Then
                                        ret = x.TimeSecondsOffset.CompareTo(y.TimeSecondsOffset)
                                        If ret = 0 Then
                                            ret = Math.Abs(x.PriceLevel).CompareTo(Math.Abs(y.PriceLevel))
                                            If ret = 0 Then
                                                ret = x.PriceLevel.CompareTo(y.PriceLevel)
                                            End If
                                        End If
                                    ElseIf x IsNot Nothing Then
                                        ret = 1
                                    ElseIf y IsNot Nothing Then
                                        ret = -1
                                    Else
                                        ret = 0
                                    End If
                                Catch ex As Exception
                                    TraceException(TraceLevel.Error, ex, "", "")
                                End Try
                                Return ret
                            End Function)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' One choice applies to every leg; GetPriceType turns it into the trading API PriceType.
        ''' </summary>
        Public Enum SlicerPriceType As Integer
            Limit
            Join
            Hit
            Market
        End Enum

        ''' <summary>
        ''' Decides where GenerateRandomLegs gets its slice count, and which of Slices and
        ''' AvgSliceSize FilterProperty returns False for.
        ''' </summary>
        Public Enum SlicerSliceType As Integer
            QtyAndNoSlices
            QtyAndAvgQtyPerSlice
        End Enum

        Private meSlicerPriceType As SlicerPriceType = SlicerPriceType.Limit
        <PropertyConfig("Price Type", "The order type of each leg.", CustomGroup:="Slicer")> _
        Public Property SlicerPrice As SlicerPriceType
            Get
                Return meSlicerPriceType
            End Get
            Set(value As SlicerPriceType)
                meSlicerPriceType = value
            End Set
        End Property

        Private meSlicerSliceType As SlicerSliceType = SlicerSliceType.QtyAndNoSlices
        <PropertyConfig("Slice Type", "Slice in specific number of slices or specify a desired average slice size.", CustomGroup:="Slicer")> _
        Public Property SlicerSlice As SlicerSliceType
            Get
                Return meSlicerSliceType
            End Get
            Set(value As SlicerSliceType)
                meSlicerSliceType = value
            End Set
        End Property

        Private mePriceType As PriceType = TradingApi.PriceType.Limit
        ''' <summary>
        ''' Hit, Join and Market map to the same-named PriceType. Limit, and any value outside the
        ''' enum, falls to Case Else and gives Limit.
        ''' </summary>
        Private Function GetPriceType() As PriceType
            Select Case meSlicerPriceType
                Case SlicerPriceType.Hit
                    Return PriceType.Hit
                Case SlicerPriceType.Join
                    Return PriceType.Join
                Case SlicerPriceType.Market
                    Return PriceType.Market
                Case Else
                    Return PriceType.Limit
            End Select
        End Function

        Private miQuantity As Integer = 0
        ''' <summary>
        ''' Clamped into 0..99999 on assignment, so 150000 is stored as 99999 and -5 as 0. With
        ''' QuantityRatio set, TryGetOrderSubmit scales each leg's share of this total by the
        ''' caller's quantity.
        ''' </summary>
        <PropertyConfig("Quantity", "The combined quantity of the order.", MaxValue:=99999, MinValue:=0, ValueIncrement:=1, DisplayDecimals:=0, CustomGroup:="Slicer")> <ComponentModel.DefaultValue(0)> _
        Public Property Quantity As Integer
            Get
                Return miQuantity
            End Get
            Set(value As Integer)
                Dim restrictedvalue As Integer = Math.Max(0, Math.Min(99999, value))
                If Not restrictedvalue.Equals(miQuantity) Then
                    miQuantity = restrictedvalue
                End If
            End Set
        End Property

        Private miSlices As Integer = 2
        <PropertyConfig("Slices", "The number of slices.", MaxValue:=32, MinValue:=2, ValueIncrement:=1, DisplayDecimals:=0, CustomGroup:="Slicer")> <ComponentModel.DefaultValue(2)> _
        Public Property Slices As Integer
            Get
                Return miSlices
            End Get
            Set(value As Integer)
                ' Kept within 2..MAXBATCHSIZE, so 0 or 1 is stored as 2 and larger values as the
                ' limit. GenerateRandomLegs uses it only in count mode.
                Dim restrictedvalue As Integer = Math.Max(2, Math.Min(SlicerOrderTemplate.MAXBATCHSIZE, value))
                If Not restrictedvalue.Equals(miSlices) Then
                    miSlices = restrictedvalue
                End If
            End Set
        End Property

        Private miAvgSliceSize As Integer = 1
        ''' <summary>
        ''' Stored exactly as given, unlike the clamped settings. GenerateRandomLegs reads it only
        ''' in average-size mode, where zero gives one slice. A negative value also ends at one
        ''' slice through Math.Max, e.g. 100 / -10 = -10, raised to 1.
        ''' </summary>
        <PropertyConfig("Slice Avg Quantity", "The average quantity of each size..", MaxValue:=99999, MinValue:=0, ValueIncrement:=1, DisplayDecimals:=0, CustomGroup:="Slicer")> <ComponentModel.DefaultValue(1)> _
        Public Property AvgSliceSize As Integer
            Get
                Return miAvgSliceSize
            End Get
            Set(value As Integer)
                miAvgSliceSize = value
            End Set
        End Property

        Private moStartTime As New T4Grid.Configuration.GridEditors.TimeOfDay
        ''' <summary>
        ''' Empty means legs are timed as delays from the moment of submission. Otherwise
        ''' TryGetOrderSubmit schedules them on today's date at this hour, minute and second.
        ''' </summary>
        <PropertyConfig("Start Time", "The time of the first order.", CustomGroup:="Slicer", CustomEditor:="TimeOfDayEditor")> _
        Public Property StartTime As T4Grid.Configuration.GridEditors.TimeOfDay
            Get
                Return moStartTime
            End Get
            Set(value As T4Grid.Configuration.GridEditors.TimeOfDay)
                If Not value.Equals(moStartTime) Then
                    moStartTime = value
                End If
            End Set
        End Property

        Private moTimeSpan As New T4Grid.Configuration.GridEditors.TimeSpanValue
        <PropertyConfig("Time Span", "The time span over which orders will be submitted.", CustomGroup:="Slicer", CustomEditor:="TimeSpanEditor")> _
        Public Property TimeSpan As T4Grid.Configuration.GridEditors.TimeSpanValue
            Get
                Return moTimeSpan
            End Get
            Set(value As T4Grid.Configuration.GridEditors.TimeSpanValue)
                If Not value.Equals(moTimeSpan) Then
                    moTimeSpan = value
                End If
            End Set
        End Property

        Private mblnGTC As Boolean
        <PropertyConfig("GTC", "Whether or not all orders should be submitted as GTC or not.", CustomGroup:="Slicer")> <ComponentModel.DefaultValue(False)> _
        Public Property GTC As Boolean
            Get
                Return mblnGTC
            End Get
            Set(value As Boolean)
                mblnGTC = value
            End Set
        End Property

        Private miVolumeDeviationPercent As Integer = 0
        <PropertyConfig("Volume Deviation Percent", "How far each quantity can deviate from the average as a percent.  For example a 100 lot order with 10 slices and 20% deviation could have slices that deviate in quantity from 80 to 120 lots per slice.", CustomGroup:="Randomization", MaxValue:=100, MinValue:=0, ValueIncrement:=1, DisplayDecimals:=0)> <ComponentModel.DefaultValue(0)> _
        Public Property VolumeDeviationPercent As Integer
            Get
                Return miVolumeDeviationPercent
            End Get
            Set(value As Integer)
                Dim restrictedvalue As Integer = Math.Max(0, Math.Min(100, value))
                If Not restrictedvalue.Equals(miVolumeDeviationPercent) Then
                    miVolumeDeviationPercent = restrictedvalue
                End If
            End Set
        End Property

        Private miTimeDeviationPercent As Integer = 0
        <PropertyConfig("Time Deviation Percent", "How far each order can deviate in time from the average interval as a percent.  A slicer order with 3 slices, a time span of 30 minutes and quantity deviation of 0 percent would schedule orders in the intervals: time, time +15min, time +30min.  A slicer order with 3 slices, a time span of 30 minutes and volume deviation of 20 percent may schedule orders in the intervals: time, time +18min, time +33min.  3 orders in 30 minutes has an average time interval of 15 minutes and a maximum deviation of +/-3 (15 * .2 = 3).", CustomGroup:="Randomization", MaxValue:=100, MinValue:=0, ValueIncrement:=1, DisplayDecimals:=0)> <ComponentModel.DefaultValue(0)> _
        Public Property TimeDeviationPercent As Integer
            Get
                Return miTimeDeviationPercent
            End Get
            Set(value As Integer)
                Dim restrictedvalue As Integer = Math.Max(0, Math.Min(100, value))
                If Not restrictedvalue.Equals(miTimeDeviationPercent) Then
                    miTimeDeviationPercent = restrictedvalue
                End If
            End Set
        End Property

        Private miMaxShowPercent As Integer = 0
        ''' <summary>
        ''' The setter allows up to 99999, wider than the 0..100 that IsValid accepts, so a value
        ''' such as 150 is stored and rejected only at validation.
        ''' </summary>
        <PropertyConfig("Max Show Percent", "Max show is calculated as a percent of each randomized order quantity.", CustomGroup:="Randomization", MaxValue:=99999, MinValue:=0, ValueIncrement:=1, DisplayDecimals:=0)> <ComponentModel.DefaultValue(0)> _
        Public Property MaxShowPercent As Integer
            Get
                Return miMaxShowPercent
            End Get
            Set(value As Integer)
                Dim restricted As Integer = Math.Max(0, Math.Min(99999, value))
                If Not restricted.Equals(miMaxShowPercent) Then
                    miMaxShowPercent = restricted
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns False for the listed base and slicer names and True for every other name,
        ''' including the Randomization properties. AvgSliceSize returns False only in average-size
        ''' mode and Slices only in count mode, so for either declared mode exactly one of the two
        ''' is False.
        ''' </summary>
        Public Overrides Function FilterProperty(propertyname As String) As Boolean
            Select Case propertyname
                Case "AvgSliceSize"
                    If Me.SlicerSlice = SlicerSliceType.QtyAndAvgQtyPerSlice Then
                        Return False
                    Else
                        Return True
                    End If

                Case "Slices"
                    If Me.SlicerSlice = SlicerSliceType.QtyAndNoSlices Then
                        Return False
                    Else
                        Return True
                    End If

                Case "Name", "ShortName", "Show", "GroupName", "QuantityRatio", "TemplateTypeDisplay", "Quantity", "StartTime", "TimeSpan", "GTC", "SlicerPrice", "SlicerSlice"
                    Return False

            End Select
            Return True
        End Function


        ''' <summary>
        ''' Checks run in a fixed order and stop at the first failure, which sets firstreason to a
        ''' localized message and returns False. On success firstreason is left untouched; an
        ''' exception is traced and gives False.
        ''' </summary>
        Public Overrides Function IsValid(ByRef firstreason As String) As Boolean
            Dim result As Boolean = False
            Try
                Dim cme As Boolean = True
                ' cme is always True, so each branch fires when its bracketed condition holds.
                If cme = Not OrderTemplateBase.IsValidName(Me.Name) Then
                    firstreason = ResourceManager.GetResourceString(Me.GetType, "Please provide a valid name.  (a..Z, 0..9, space, -, _).")
                ElseIf cme = (Me.Slices < 2 OrElse Me.Slices > SlicerOrderTemplate.MAXBATCHSIZE) Then
                    firstreason = String.Format(ResourceManager.GetResourceString(Me.GetType, "The number of slices must be between {0} and {1}."), 2, SlicerOrderTemplate.MAXBATCHSIZE)
                ElseIf cme = (Me.Quantity < Me.Slices) Then
                    firstreason = ResourceManager.GetResourceString(Me.GetType, "The total quantity must be greater or equal the number of slices.")
                ElseIf cme = ((Me.MaxShowPercent < 0 OrElse Me.MaxShowPercent > 100) OrElse (Me.TimeDeviationPercent < 0 OrElse Me.TimeDeviationPercent > 100) OrElse (Me.VolumeDeviationPercent < 0 OrElse Me.VolumeDeviationPercent > 100)) Then
                    firstreason = ResourceManager.GetResourceString(Me.GetType, "Percentages must be between 0 and 100.")
                Else
                    result = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns True only when at least one order was added, and hands the batch back through
        ''' ordersubmit. A missing host, account, market or clicked price, or a NULL side, returns
        ''' False and leaves ordersubmit as passed.
        ''' </summary>
        Public Overrides Function TryGetOrderSubmit(ByVal host As Interfaces.Host, ByVal account As Account, ByVal market As Market, ByVal ordersource As TradingApi.OrderSource, ByVal buysell As BuySell, ByVal priceclicked As Price?, ByVal quantity As Integer, ByVal isprimaryuser As Boolean, ByRef ordersubmit As OrderSubmit) As Boolean
            Dim result As Boolean = False
            Try
                If host IsNot Nothing AndAlso account IsNot Nothing AndAlso market IsNot Nothing AndAlso priceclicked IsNot Nothing AndAlso buysell <> TradingApi.BuySell.NULL Then

                    Dim os As OrderSubmit = host.AccountData.OrderSubmit(ordersource, OrderSourceMethod.None)
                    os.OrderLink = Me.OrderLink
                    Dim legList As List(Of OrderTemplateLeg) = Me.GenerateRandomLegs
                    Dim now1 As Date = HighResolutionDateTime.Now
                    Dim d1 As Date
                    ' Base time for scheduled legs: now when no start time is set, otherwise
                    ' today's date joined to StartTime. A 09:30:00 start therefore gives today at
                    ' 09:30:00, whatever the current time.
                    If Me.StartTime.IsEmpty = True Then
                        d1 = New Date(now1.Ticks)
                    Else
                        d1 = New Date(now1.Year, now1.Month, now1.Day, Me.StartTime.Hour, Me.StartTime.Minute, Me.StartTime.Second)
                    End If

                    For i As Integer = 0 To legList.Count - 1

                        Dim item As OrderTemplateLeg = legList(i)
                        Dim p As Price? = Nothing
                        Dim triggerprice As Price? = Nothing
                        Dim offsetprice As Price? = Nothing
                        Dim orderActivation As Activation = Nothing
                        Dim ts As New TimeSpan(0, 0, item.TimeSecondsOffset)

                        ' Only Limit legs carry the clicked price; other price types are added
                        ' with no price.
                        If item.PriceType = TradingApi.PriceType.Limit Then
                            p = priceclicked
                        End If

                        ' Without a start time, the first leg (the earliest after sorting) gets no
                        ' activation, whatever its offset. Each later leg gets a time activation
                        ' whose delay is its own offset, counted from submission rather than from
                        ' the previous leg: offsets 0, 600 and 1200 give immediate, 600 s and 1200
                        ' s.
                        If Me.StartTime.IsEmpty Then
                            Dim ss As Integer = 0
                            If i <> 0 Then
                                ss = ss + item.TimeSecondsOffset
                                orderActivation = New Activation(market, ActivationType.Time)
                                orderActivation.SubmitDelay = ss
                            End If
                        Else
                            Dim d As New Date(d1.Ticks)
                            d = d.AddSeconds(item.TimeSecondsOffset)
                            orderActivation = New Activation(market, ActivationType.Time)
                            orderActivation.SubmitTime = d
                        End If

                        ' Under QuantityRatio, a 7-lot leg with caller quantity 3 becomes 21;
                        ' without it, the quantity argument plays no part.
                        Dim q As Integer = item.Volume
                        If Me.QuantityRatio Then q = q * quantity

                        os.Add(account, market, buysell, item.PriceType, item.TimeType, q, p, triggerprice, OpenClose.Undefined, Nothing, offsetprice, orderActivation, isprimaryuser, item.MaxShow, "", 0)

                    Next

                    ' No legs means an empty batch, so ordersubmit is not assigned and the result
                    ' stays False.
                    If os.Count > 0 Then
                        ordersubmit = os
                        result = True
                    End If

                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Copies through the property setters, so the clone goes through the same clamping.
        ''' template is assigned only at the end, so the caller's reference stays unchanged if
        ''' anything throws.
        ''' </summary>
        Public Overrides Sub CopyTo(ByRef template As OrderSubmissionTemplateBase)
            Try
                ' The clone keeps this template's UniqueID, and the base class copies its own
                ' members first.
                Dim temp As OrderSubmissionTemplateBase = New SlicerOrderTemplate(Me.UniqueID)
                MyBase.CopyTo(temp)

                With CType(temp, SlicerOrderTemplate)
                    .Slices = Me.Slices
                    .Quantity = Me.Quantity
                    ' New TimeOfDay and TimeSpanValue objects are built from the hour, minute and
                    ' second parts, so the clone does not share these objects with the source.
                    .StartTime = New T4Grid.Configuration.GridEditors.TimeOfDay(Me.StartTime.Hour, Me.StartTime.Minute, Me.StartTime.Second)
                    .TimeSpan = New T4Grid.Configuration.GridEditors.TimeSpanValue(Me.TimeSpan.Hours, Me.TimeSpan.Minutes, Me.TimeSpan.Seconds)
                    .VolumeDeviationPercent = Me.VolumeDeviationPercent
                    .TimeDeviationPercent = Me.TimeDeviationPercent
                    .MaxShowPercent = Me.MaxShowPercent
                    .GTC = Me.GTC
                    .SlicerPrice = Me.SlicerPrice
                    .SlicerSlice = Me.SlicerSlice
                    .AvgSliceSize = Me.AvgSliceSize
                End With

                template = temp
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class
End Namespace
