' Splits a total quantity into timed legs and submits them as one batch of orders, following a
' slicer template. GenerateRandomLegs chooses a slice count from either Slices or the average
' slice size and lets a Slices collection spread volumes and time offsets. It turns each slice
' into an OrderTemplateLeg, sorted by offset. TryGetOrderSubmit regenerates these legs on every
' call, prices the limit legs at the clicked price and gives the legs delayed activations before
' adding them to one OrderSubmit. IsValid, FilterProperty and CopyTo validate, select and clone
' the clamped properties that feed both steps.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus.OrderTemplates.Templates.Slicer
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Configuration.GridEditors

Namespace OrderTemplates.Templates
    Partial Public Class SlicerOrderTemplate
        Inherits OrderSubmissionTemplateBase

#Region "Constructor"
        Public Sub New(uniqueid As String)
            MyBase.New(uniqueid)
        End Sub
#End Region

#Region "Template Properties"
        Public Overrides ReadOnly Property TemplateType As OrderTemplateType
            Get
                Return OrderTemplateType.Slicer
            End Get
        End Property

        ''' <summary>
        ''' Every batch built by TryGetOrderSubmit is stamped with this link, None.
        ''' </summary>
        Public Overrides ReadOnly Property OrderLink As OrderLink
            Get
                Return OrderLink.None
            End Get
        End Property
#End Region

#Region "Generate Legs"

        ''' <summary>
        ''' The result is never Nothing and is sorted by time offset. It is empty when the Slices
        ''' collection is invalid, and after a traced exception it holds whatever had been added.
        ''' </summary>
        Public Function GenerateRandomLegs() As List(Of OrderTemplateLeg)
            Dim ret As New List(Of OrderTemplateLeg)
            Try
                Dim dictlegs As New Dictionary(Of String, OrderTemplateLeg)
                Dim sessionend As New Date(Now.Year, Now.Month, Now.Day)
                Dim slicecount As Integer = Me.Slices
                ' In average-size mode, VB's / on two integers gives a Double, and CInt rounds
                ' halves to even before Math.Max lifts the count to 1. For example 90 / 20 = 4.5
                ' gives 4, 90 / 25 = 3.6 gives 4, and 10 / 40 = 0.25 gives 0, raised to 1.
                If Me.SlicerSlice = SlicerSliceType.QtyAndAvgQtyPerSlice Then
                    ' AvgSliceSize has no clamping in its setter, so a zero is turned into one
                    ' slice here instead of reaching the division.
                    If Me.AvgSliceSize = 0 Then
                        slicecount = 1
                    Else
                        slicecount = Math.Max(CInt(Me.Quantity / Me.AvgSliceSize), 1)
                    End If
                End If
                ' The spreading of volume, offsets and max show happens inside Slices; only each
                ' slice's Volume, TimeOffsetSeconds and MaxShow are read back below.
                Dim slicelist As New Slices(Me.Quantity, slicecount, Me.VolumeDeviationPercent, Me.StartTime, Me.TimeDeviationPercent, Me.MaxShowPercent, Me.TimeSpan.TotalSeconds)
                ' An invalid collection produces no legs, and no reason is recorded.
                If slicelist.IsValid Then
                    For Each s In slicelist
                        ' Side and the middle zero never change within one call, so slices with
                        ' equal offsets share a key. The later one replaces the earlier, e.g. two
                        ' slices at 300 s leave a single leg holding the second volume.
                        Dim legkey As String = $"{Me.BuySell}_{0}_{s.TimeOffsetSeconds}"
                        Dim leg As OrderTemplateLeg = Nothing
                        ' Every leg shares one time type: Day, or GTC when that property is set.
                        Dim legtimetype As TimeType = TimeType.Day
                        If Me.GTC Then
                            legtimetype = TimeType.GTC
                        End If
                        leg = New OrderTemplateLeg(s.Volume, Me.BuySell, 0, s.TimeOffsetSeconds, Me.GetPriceType(), legtimetype, 0, False, s.MaxShow)
                        dictlegs(legkey) = leg
                    Next
                End If
                ' Values are copied out of the dictionary without relying on its order, and the
                ' sort fixes the order so TryGetOrderSubmit sees the earliest leg at index 0.
                ret.AddRange(dictlegs.Values)
                ' Equal offsets are ordered by absolute PriceLevel and then by signed PriceLevel,
                ' putting -3 before 3. Nothing sorts before any leg, and a thrown comparison is
                ' traced and returns the value reached.
                ret.Sort(Function(x, y)
                             Dim sort As Integer = 0
                             Try
                                 If x IsNot Nothing AndAlso y IsNot Nothing Then
                                     sort = x.TimeSecondsOffset.CompareTo(y.TimeSecondsOffset)
                                     If sort = 0 Then
                                         sort = Math.Abs(x.PriceLevel).CompareTo(Math.Abs(y.PriceLevel))
                                         If sort = 0 Then
                                             sort = x.PriceLevel.CompareTo(y.PriceLevel)
                                         End If
                                     End If
                                 Else
                                     If x IsNot Nothing Then
                                         sort = 1
                                     ElseIf y IsNot Nothing Then
                                         sort = -1
                                     Else
                                         sort = 0
                                     End If
                                 End If
                             Catch ex As Exception
                                 TraceException(TraceLevel.Error, ex, "", "")
                             End Try
                             Return sort
                         End Function)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

#End Region

#Region "Price Type"
        ''' <summary>
        ''' A single price choice covers all legs and is converted by GetPriceType when legs are
        ''' built.
        ''' </summary>
        <PropertyConfig("Price Type", "The order type of each leg.", CustomGroup:=NameOf(Slicer))>
        Public Property SlicerPrice As SlicerPriceType
            Get
                Return meSlicerPriceType
            End Get
            Set(value As SlicerPriceType)
                meSlicerPriceType = value
            End Set
        End Property
        ''' <summary>
        ''' Switches GenerateRandomLegs between the Slices count and the Quantity / AvgSliceSize
        ''' count, and switches which of those two FilterProperty returns False for.
        ''' </summary>
        <PropertyConfig("Slice Type", "Slice in specific number of slices or specify a desired average slice size.", CustomGroup:=NameOf(Slicer))>
        Public Property SlicerSlice As SlicerSliceType
            Get
                Return meSlicerSliceType
            End Get
            Set(value As SlicerSliceType)
                meSlicerSliceType = value
            End Set
        End Property
        Private mePriceType As PriceType = PriceType.Limit
        ''' <summary>
        ''' Starts from Limit and overrides it only for Hit, Join and Market, so
        ''' SlicerPriceType.Limit and any undeclared value give Limit.
        ''' </summary>
        Private Function GetPriceType() As PriceType
            Dim ret As PriceType = PriceType.Limit
            Select Case Me.meSlicerPriceType
                Case SlicerPriceType.Hit
                    ret = PriceType.Hit
                Case SlicerPriceType.Join
                    ret = PriceType.Join
                Case SlicerPriceType.Market
                    ret = PriceType.Market
            End Select
            Return ret
        End Function
#End Region

#Region "Quantity"

        <PropertyConfig("Quantity", "The combined quantity of the order.", MaxValue:=99999, MinValue:=0.0R, ValueIncrement:=1, CustomGroup:=NameOf(Slicer), DisplayDecimals:=0)>
        <DefaultValue(0)>
        Public Property Quantity As Integer
            Get
                Return miQuantity
            End Get
            Set(value As Integer)
                ' Out-of-range values are pulled to the nearest bound: 120000 becomes 99999 and -1
                ' becomes 0.
                Dim i As Integer = Math.Max(0, Math.Min(99999, value))
                If Not i.Equals(miQuantity) Then
                    miQuantity = i
                End If
            End Set
        End Property
        ''' <summary>
        ''' The editor's MaxValue is the same MAXBATCHSIZE the setter clamps to, so typed and
        ''' assigned values share one upper bound.
        ''' </summary>
        <PropertyConfig("Slices", "The number of slices.", MaxValue:=MAXBATCHSIZE, MinValue:=2, ValueIncrement:=1, CustomGroup:=NameOf(Slicer), DisplayDecimals:=0)>
        <DefaultValue(2)>
        Public Property Slices As Integer
            Get
                Return miSlices
            End Get
            Set(value As Integer)
                ' A 1 or 0 is stored as 2, and anything past MAXBATCHSIZE as MAXBATCHSIZE.
                Dim i As Integer = Math.Max(2, Math.Min(MAXBATCHSIZE, value))
                If Not i.Equals(miSlices) Then
                    miSlices = i
                End If
            End Set
        End Property
        ''' <summary>
        ''' Assigned unchanged, with no clamping. Read only in average-size mode, where zero gives
        ''' one slice and a negative quotient such as 50 / -5 = -10 is raised to 1 by Math.Max.
        ''' </summary>
        <PropertyConfig("Slice Avg Quantity", "The average quantity of each size..", MaxValue:=99999, MinValue:=0.0R, ValueIncrement:=1, CustomGroup:=NameOf(Slicer), DisplayDecimals:=0)>
        <DefaultValue(1)>
        Public Property AvgSliceSize As Integer
            Get
                Return miAvgSliceSize
            End Get
            Set(value As Integer)
                miAvgSliceSize = value
            End Set
        End Property
        Private moStartTime As New TimeOfDay
        ''' <summary>
        ''' When empty, TryGetOrderSubmit delays legs from the moment of submission; otherwise it
        ''' places them on today's date at this time of day.
        ''' </summary>
        <PropertyConfig("Start Time", "The time of the first order.", CustomEditor:=NameOf(TimeOfDayEditor), CustomGroup:=NameOf(Slicer))>
        Public Property StartTime As TimeOfDay
            Get
                Return moStartTime
            End Get
            Set(value As TimeOfDay)
                If Not value.Equals(moStartTime) Then
                    moStartTime = value
                End If
            End Set
        End Property
        Private moTimeSpan As New TimeSpanValue
        <PropertyConfig("Time Span", "The time span over which orders will be submitted.", CustomEditor:=NameOf(TimeSpanEditor), CustomGroup:=NameOf(Slicer))>
        Public Property TimeSpan As TimeSpanValue
            Get
                Return moTimeSpan
            End Get
            Set(value As TimeSpanValue)
                If Not value.Equals(moTimeSpan) Then
                    moTimeSpan = value
                End If
            End Set
        End Property
        <PropertyConfig("GTC", "Whether or not all orders should be submitted as GTC or not.", CustomGroup:=NameOf(Slicer))>
        <DefaultValue(False)>
        Public Property GTC As Boolean
            Get
                Return mblnGTC
            End Get
            Set(value As Boolean)
                mblnGTC = value
            End Set
        End Property

#End Region

#Region "Randomization"

        <PropertyConfig("Volume Deviation Percent", "How far each quantity can deviate from the average as a percent.  For example a 100 lot order with 10 slices and 20% deviation could have slices that deviate in quantity from 80 to 120 lots per slice.", CustomGroup:="Randomization", MaxValue:=1.0E+02, MinValue:=0.0R, ValueIncrement:=1, DisplayDecimals:=0)>
        <DefaultValue(0)>
        Public Property VolumeDeviationPercent As Integer
            Get
                Return miVolumeDeviationPercent
            End Get
            Set(value As Integer)
                Dim i As Integer = Math.Max(0, Math.Min(100, value))
                If Not i.Equals(miVolumeDeviationPercent) Then
                    miVolumeDeviationPercent = i
                End If
            End Set
        End Property
        <PropertyConfig("Time Deviation Percent", "How far each order can deviate in time from the average interval as a percent.  A slicer order with 3 slices, a time span of 30 minutes and quantity deviation of 0 percent would schedule orders in the intervals: time, time +15min, time +30min.  A slicer order with 3 slices, a time span of 30 minutes and volume deviation of 20 percent may schedule orders in the intervals: time, time +18min, time +33min.  3 orders in 30 minutes has an average time interval of 15 minutes and a maximum deviation of +/-3 (15 * .2 = 3).", CustomGroup:="Randomization", MaxValue:=1.0E+02, MinValue:=0.0R, ValueIncrement:=1, DisplayDecimals:=0)>
        <DefaultValue(0)>
        Public Property TimeDeviationPercent As Integer
            Get
                Return miTimeDeviationPercent
            End Get
            Set(value As Integer)
                Dim i As Integer = Math.Max(0, Math.Min(100, value))
                If Not i.Equals(miTimeDeviationPercent) Then
                    miTimeDeviationPercent = i
                End If
            End Set
        End Property
        ''' <summary>
        ''' Values up to 99999 are accepted here, while IsValid accepts only 0..100, so 250 is
        ''' stored and then reported as an invalid percentage.
        ''' </summary>
        <PropertyConfig("Max Show Percent", "Max show is calculated as a percent of each randomized order quantity.", CustomGroup:="Randomization", MaxValue:=99999, MinValue:=0.0R, ValueIncrement:=1, DisplayDecimals:=0)>
        <DefaultValue(0)>
        Public Property MaxShowPercent As Integer
            Get
                Return miMaxShowPercent
            End Get
            Set(value As Integer)
                Dim i As Integer = Math.Max(0, Math.Min(99999, value))
                If Not i.Equals(miMaxShowPercent) Then
                    miMaxShowPercent = i
                End If
            End Set
        End Property
        ''' <summary>
        ''' AvgSliceSize gives False only in average-size mode and Slices only in count mode, so one
        ''' of the pair is False in either declared mode. The named base and slicer properties give
        ''' False, and any other name, such as the Randomization ones, gives True.
        ''' </summary>
        Public Overrides Function FilterProperty(propertyname As String) As Boolean
            Dim ret As Boolean = False
            Select Case propertyname
                Case "AvgSliceSize"
                    If Me.SlicerSlice <> SlicerSliceType.QtyAndAvgQtyPerSlice Then
                        ret = True
                    Else
                        ret = False
                    End If
                Case "Slices"
                    If Me.SlicerSlice <> SlicerSliceType.QtyAndNoSlices Then
                        ret = True
                    Else
                        ret = False
                    End If
                Case "Name", "Show", "GroupName", "ShortName", "Quantity", "QuantityRatio", "TemplateTypeDisplay", "StartTime", "TimeSpan", "GTC", "SlicerPrice", "SlicerSlice"
                    ret = False
                Case Else
                    ret = True
            End Select
            Return ret
        End Function

#End Region

#Region "Validation"

        ''' <summary>
        ''' The first failing check supplies firstreason and ends validation with False. A passing
        ''' template leaves firstreason as the caller set it, and an exception is traced and also
        ''' returns False.
        ''' </summary>
        Public Overrides Function IsValid(ByRef firstreason As String) As Boolean
            Dim ret As Boolean = False
            Try
                Dim validate As Boolean = True
                If validate = Not OrderTemplateBase.IsValidName(Me.Name) Then
                    firstreason = ResourceManager.GetResourceString(Me.GetType, "Please provide a valid name.  (a..Z, 0..9, space, -, _).")
                ElseIf validate = (Me.Slices < 2 OrElse Me.Slices > MAXBATCHSIZE) Then
                    firstreason = String.Format(ResourceManager.GetResourceString(Me.GetType, "The number of slices must be between {0} and {1}."), 2, MAXBATCHSIZE)
                ElseIf validate = (Me.Quantity < Me.Slices) Then
                    firstreason = ResourceManager.GetResourceString(Me.GetType, "The total quantity must be greater or equal the number of slices.")
                ElseIf validate = (Me.MaxShowPercent < 0 OrElse Me.MaxShowPercent > 100 OrElse Me.TimeDeviationPercent < 0 OrElse Me.TimeDeviationPercent > 100 OrElse Me.VolumeDeviationPercent < 0 OrElse Me.VolumeDeviationPercent > 100) Then
                    firstreason = ResourceManager.GetResourceString(Me.GetType, "Percentages must be between 0 and 100.")
                Else
                    ret = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

#End Region

#Region "Get OrderSubmit Object"

        ''' <summary>
        ''' Produces one OrderSubmit containing an order per generated leg and returns True only
        ''' when it holds at least one. A missing host, account, market or clicked price, or an
        ''' Unknown side, returns False with ordersubmit untouched.
        ''' </summary>
        Public Overrides Function TryGetOrderSubmit(host As Host,
                                                    account As Account,
                                                    market As Market,
                                                    ordersource As OrderSource,
                                                    buysell As BuySell,
                                                    priceclicked As Price?,
                                                    quantity As Integer,
                                                    isprimaryuser As Boolean,
                                                    ByRef ordersubmit As OrderSubmit) As Boolean
            Dim ret As Boolean = False
            Try
                If host IsNot Nothing AndAlso account IsNot Nothing AndAlso market IsNot Nothing AndAlso priceclicked IsNot Nothing AndAlso Not buysell = BuySell.Unknown Then
                    Dim os As OrderSubmit = host.AccountData.OrderSubmit(ordersource, OrderSourceMethod.None)
                    os.OrderLink = Me.OrderLink
                    Dim legs As List(Of OrderTemplateLeg) = Me.GenerateRandomLegs()
                    Dim sessionstart As Date = HighResolutionDateTime.Now
                    Dim stagger As Date
                    ' stagger is the current time when no start time is set, otherwise today's
                    ' date at StartTime, so a 14:00:00 start gives 14:00:00 today even if that
                    ' time has passed.
                    If StartTime.IsEmpty Then
                        stagger = New Date(sessionstart.Ticks)
                    Else
                        stagger = New Date(sessionstart.Year, sessionstart.Month, sessionstart.Day, StartTime.Hour, StartTime.Minute, StartTime.Second)
                    End If
                    For i = 0 To legs.Count - 1
                        Dim leg As OrderTemplateLeg = legs(i)
                        Dim actprice As Price? = Nothing
                        Dim actQty As Integer
                        Dim legprice As Price? = Nothing
                        Dim trailprice As Price? = Nothing
                        Dim legactivation As Activation = Nothing
                        Dim time As New TimeSpan(0, 0, leg.TimeSecondsOffset)
                        ' Only Limit legs are priced, at the clicked price; other types are added
                        ' with no price.
                        If leg.PriceType = PriceType.Limit Then
                            legprice = priceclicked
                        End If
                        ' Without a start time, the first sorted leg is sent with no activation,
                        ' whatever its offset. Later legs get a delay equal to their own offset
                        ' from submission: offsets 0, 450 and 900 give immediate, 450 s and 900 s.
                        If StartTime.IsEmpty Then
                            Dim secondsoffset As Integer = 0
                            If i <> 0 Then
                                secondsoffset += leg.TimeSecondsOffset
                                legactivation = New Activation(market, ActivationType.Delayed)
                                legactivation.SubmitDelay = secondsoffset
                            End If
                        Else
                            ' With a start time, each leg, the first included, gets an absolute
                            ' submit time; offset 600 from 14:00:00 gives 14:10:00 today.
                            Dim t As New Date(stagger.Ticks)
                            t = t.AddSeconds(leg.TimeSecondsOffset)
                            legactivation = New Activation(market, ActivationType.Delayed)
                            legactivation.SubmitTime = t
                        End If
                        ' With QuantityRatio set, a 4-lot leg and caller quantity 5 give 20;
                        ' otherwise the caller's quantity is ignored.
                        actQty = leg.Volume
                        If Me.QuantityRatio Then
                            actQty = actQty * quantity
                        End If
                        os.Add(account, market, buysell, leg.PriceType, leg.TimeType, actQty, legprice, actprice, OpenClose.Undefined, Nothing, trailprice, legactivation, isprimaryuser, leg.MaxShow, "", 0)
                    Next
                    ' When no legs were generated, nothing is added, ordersubmit keeps the
                    ' caller's value, and False is returned.
                    If os.Count > 0 Then
                        ordersubmit = os
                        ret = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function


#End Region

#Region "Copy To"
        ''' <summary>
        ''' Settings are copied through the property setters, so the clone gets the same clamping.
        ''' template is assigned last, which leaves the caller's reference unchanged if any step
        ''' throws.
        ''' </summary>
        Public Overrides Sub CopyTo(ByRef template As OrderSubmissionTemplateBase)
            Try
                Dim newtemplate As OrderSubmissionTemplateBase = New SlicerOrderTemplate(Me.UniqueID)
                MyBase.CopyTo(newtemplate)
                ' Narrows the base-typed reference back to SlicerOrderTemplate, which it always
                ' is, because it was created just above.
                Dim t As SlicerOrderTemplate = newtemplate
                t.Slices = Me.Slices
                t.Quantity = Me.Quantity
                ' Fresh TimeOfDay and TimeSpanValue objects are built from hour, minute and
                ' second, so source and clone do not share them.
                t.StartTime = New TimeOfDay(Me.StartTime.Hour, Me.StartTime.Minute, Me.StartTime.Second)
                t.TimeSpan = New TimeSpanValue(Me.TimeSpan.Hours, Me.TimeSpan.Minutes, Me.TimeSpan.Seconds)
                t.VolumeDeviationPercent = Me.VolumeDeviationPercent
                t.TimeDeviationPercent = Me.TimeDeviationPercent
                t.MaxShowPercent = Me.MaxShowPercent
                t.GTC = Me.GTC
                t.SlicerPrice = Me.SlicerPrice
                t.SlicerSlice = Me.SlicerSlice
                t.AvgSliceSize = Me.AvgSliceSize
                template = newtemplate
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
#End Region
    End Class
End Namespace
