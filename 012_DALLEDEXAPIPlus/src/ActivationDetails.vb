Imports System.Globalization
Imports Newtonsoft.Json.Linq

''' <summary>
''' The values behind an order's Activation (when and how a held order is released or cancelled),
''' and their text forms: the invariant (JSON) form carried in ActivationDetails of the order
''' messages, the older plain form, and the display form.
''' </summary>
Public Class ActivationDetails

    ''' <summary>
    ''' Each field has an unset value that ToInvariant and ToDisplayLines skip. These are None for
    ''' Mode and BidOffer, a DateTime with Ticks 0 (the structure default) for the three times, zero
    ''' for the delays and Volume, Nothing for Price and False for the two flags. A field left at
    ''' its unset value is not written and reads back unchanged.
    ''' </summary>
    Public Mode As MarketMode = MarketMode.None
    Public SubmitTime As DateTime
    ''' <summary>
    ''' Delays are written as whole seconds through CLng, which rounds half to even, so 1.5 s is
    ''' written as 2 and 0.4 s as 0. A negative delay is kept, since the tests are &lt;&gt; 0 rather
    ''' than &gt; 0.
    ''' </summary>
    Public SubmitDelay As TimeSpan
    Public ActCancelTime As DateTime
    Public ActCancelDelay As TimeSpan
    Public CancelTime As DateTime
    Public CancelDelay As TimeSpan
    Public QueueSubmit As Boolean
    ''' <summary>
    ''' A Nullable of a structure: Nothing means no trigger price, and assigning it copies the
    ''' value.
    ''' </summary>
    Public Price As Price?
    Public Volume As Integer
    Public BidOffer As BidOffer = BidOffer.None
    Public Implied As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies every field. A Nothing source leaves all of them at their unset values instead of
    ''' throwing.
    ''' </summary>
    Public Sub New(ByVal poCopy As ActivationDetails)
        If poCopy Is Nothing Then Return
        Mode = poCopy.Mode
        SubmitTime = poCopy.SubmitTime
        SubmitDelay = poCopy.SubmitDelay
        ActCancelTime = poCopy.ActCancelTime
        ActCancelDelay = poCopy.ActCancelDelay
        CancelTime = poCopy.CancelTime
        CancelDelay = poCopy.CancelDelay
        QueueSubmit = poCopy.QueueSubmit
        Price = poCopy.Price
        Volume = poCopy.Volume
        BidOffer = poCopy.BidOffer
        Implied = poCopy.Implied
    End Sub

    ''' <summary>
    ''' Gives the JSON form, so logging or interpolating an instance yields the same text
    ''' ToInvariant stores.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToInvariant(Me)
    End Function

#Region "Invariant (JSON)"

    ''' <summary>
    ''' Millisecond precision with no time zone, so ticks below a millisecond and the DateTime Kind
    ''' are lost. A time of 09:30:00.2504 is written ending in .250 and reads back with Kind
    ''' Unspecified.
    ''' </summary>
    Private Const mcsTimeFormat As String = "yyyy-MM-ddTHH:mm:ss.fff"

    ''' <summary>The JSON form holding the values that are set; "" for Nothing.</summary>
    Public Shared Function ToInvariant(ByVal poDetails As ActivationDetails) As String
        If poDetails Is Nothing Then Return ""
        ' Keys are added in a fixed order and only for set values. A default instance gives "{}",
        ' which differs from the "" that stands for Nothing. An instance with a 30 second submit
        ' delay and QueueSubmit gives {"SubmitDelay":30,"QueueSubmit":true}.
        Dim o As New JObject
        With poDetails
            ' Enums are stored as their integer values, so renumbering MarketMode or BidOffer
            ' changes what stored texts read back as.
            If .Mode <> MarketMode.None Then o("Mode") = CInt(.Mode)
            If .SubmitTime.Ticks > 0 Then o("SubmitTime") = .SubmitTime.ToString(mcsTimeFormat, CultureInfo.InvariantCulture)
            If .SubmitDelay.Ticks <> 0 Then o("SubmitDelay") = CLng(.SubmitDelay.TotalSeconds)
            If .ActCancelTime.Ticks > 0 Then o("ActCancelTime") = .ActCancelTime.ToString(mcsTimeFormat, CultureInfo.InvariantCulture)
            If .ActCancelDelay.Ticks <> 0 Then o("ActCancelDelay") = CLng(.ActCancelDelay.TotalSeconds)
            If .CancelTime.Ticks > 0 Then o("CancelTime") = .CancelTime.ToString(mcsTimeFormat, CultureInfo.InvariantCulture)
            If .CancelDelay.Ticks <> 0 Then o("CancelDelay") = CLng(.CancelDelay.TotalSeconds)
            If .QueueSubmit Then o("QueueSubmit") = True
            ' The price goes in as the string from Price.ToInvariant, which FromInvariant hands
            ' back to Price.FromInvariant.
            If .Price.HasValue Then o("Price") = DALLEDEX.Price.ToInvariant(.Price)
            If .Volume <> 0 Then o("Volume") = .Volume
            If .BidOffer <> BidOffer.None Then o("BidOffer") = CInt(.BidOffer)
            If .Implied Then o("Implied") = True
        End With
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>Reads the JSON form; Nothing when the text is blank or not JSON.</summary>
    Public Shared Function FromInvariant(ByVal psDetails As String) As ActivationDetails
        If String.IsNullOrWhiteSpace(psDetails) Then Return Nothing
        Dim o As JObject
        Try
            ' JObject.Parse also throws for valid JSON that is not an object, such as an array, so
            ' that case is logged and gives Nothing too.
            o = JObject.Parse(psDetails)
        Catch ex As Exception
            Tracing.WarnTrace("ActivationDetails.FromInvariant(), not JSON: {0}", psDetails)
            Return Nothing
        End Try
        ' Only the parse is guarded. Missing keys keep their unset values, so "{}" reads back as a
        ' default instance. A present key whose value cannot be converted, such as "Volume":"x",
        ' throws from its conversion below.
        Dim d As New ActivationDetails
        If o("Mode") IsNot Nothing Then d.Mode = CType(CInt(o("Mode")), MarketMode)
        d.SubmitTime = ReadTime(o, "SubmitTime")
        d.SubmitDelay = ReadSeconds(o, "SubmitDelay")
        d.ActCancelTime = ReadTime(o, "ActCancelTime")
        d.ActCancelDelay = ReadSeconds(o, "ActCancelDelay")
        d.CancelTime = ReadTime(o, "CancelTime")
        d.CancelDelay = ReadSeconds(o, "CancelDelay")
        If o("QueueSubmit") IsNot Nothing Then d.QueueSubmit = CBool(o("QueueSubmit"))
        If o("Price") IsNot Nothing Then d.Price = DALLEDEX.Price.FromInvariant(CStr(o("Price")))
        If o("Volume") IsNot Nothing Then d.Volume = CInt(o("Volume"))
        If o("BidOffer") IsNot Nothing Then d.BidOffer = CType(CInt(o("BidOffer")), BidOffer)
        If o("Implied") IsNot Nothing Then d.Implied = CBool(o("Implied"))
        Return d
    End Function

    ''' <summary>
    ''' A missing key and text not in mcsTimeFormat both give the Ticks 0 value, so a malformed time
    ''' reads back as unset rather than failing.
    ''' </summary>
    Private Shared Function ReadTime(ByVal o As JObject, ByVal psName As String) As DateTime
        If o(psName) Is Nothing Then Return New DateTime(0)
        Dim dt As DateTime
        If DateTime.TryParseExact(CStr(o(psName)), mcsTimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
        Return New DateTime(0)
    End Function

    ''' <summary>
    ''' A missing key gives TimeSpan.Zero, the unset delay. The number is taken as whole seconds,
    ''' matching what ToInvariant writes.
    ''' </summary>
    Private Shared Function ReadSeconds(ByVal o As JObject, ByVal psName As String) As TimeSpan
        If o(psName) Is Nothing Then Return TimeSpan.Zero
        Return TimeSpan.FromSeconds(CLng(o(psName)))
    End Function

#End Region

#Region "Plain form"

    ''' <summary>
    ''' The older single-value form: the market mode for market activations, the submit time for
    ''' order activations, the trigger price for the stop kinds.
    ''' </summary>
    Public Shared Function ToNonJSONFormat(ByVal penType As ActivationType, ByVal poDetails As ActivationDetails, ByVal poMarket As Market) As String
        ' The plain form holds the one value chosen by penType and drops the rest. Any type not
        ' listed below gives "".
        If poDetails Is Nothing Then Return ""
        Select Case penType
            Case ActivationType.MarketActivate, ActivationType.MarketAmend
                Return poDetails.Mode.ToString()
            Case ActivationType.OrderActivate, ActivationType.OrderAmend
                ' A set SubmitTime wins over SubmitDelay. Otherwise the delay is written in
                ' seconds: a 90 second delay gives "90", and an instance with neither set gives
                ' "0".
                If poDetails.SubmitTime.Ticks > 0 Then Return poDetails.SubmitTime.ToString(mcsTimeFormat, CultureInfo.InvariantCulture)
                Return CLng(poDetails.SubmitDelay.TotalSeconds).ToString(CultureInfo.InvariantCulture)
            Case ActivationType.StopEntry, ActivationType.StopAmend, ActivationType.StopLoss, ActivationType.StopLossAmend,
                 ActivationType.BaseStopEntry, ActivationType.BaseStopAmend, ActivationType.BaseStopLoss, ActivationType.BaseStopLossAmend
                Return DALLEDEX.Price.ToInvariant(poDetails.Price)
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Unlike FromInvariant this never returns Nothing: blank text, or text matching nothing below,
    ''' gives a default instance.
    ''' </summary>
    Public Shared Function FromNonJSONFormat(ByVal penType As ActivationType, ByVal psValue As String, ByVal poMarket As Market) As ActivationDetails
        Dim d As New ActivationDetails
        If String.IsNullOrWhiteSpace(psValue) Then Return d
        Select Case penType
            Case ActivationType.MarketActivate, ActivationType.MarketAmend
                Dim enMode As MarketMode
                ' Enum.TryParse ignores case and accepts the names ToNonJSONFormat writes as well
                ' as numeric text. Anything else leaves Mode at None.
                If [Enum].TryParse(psValue, True, enMode) Then d.Mode = enMode
            Case ActivationType.OrderActivate, ActivationType.OrderAmend
                Dim dt As DateTime
                Dim lSeconds As Long
                ' The exact time format is tried before the integer. A time fills SubmitTime, "90"
                ' fills SubmitDelay with 90 seconds, and "0" gives a zero delay, which is the
                ' unset value.
                If DateTime.TryParseExact(psValue, mcsTimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    d.SubmitTime = dt
                ElseIf Long.TryParse(psValue, NumberStyles.Integer, CultureInfo.InvariantCulture, lSeconds) Then
                    d.SubmitDelay = TimeSpan.FromSeconds(lSeconds)
                End If
            Case ActivationType.StopEntry, ActivationType.StopAmend, ActivationType.StopLoss, ActivationType.StopLossAmend,
                 ActivationType.BaseStopEntry, ActivationType.BaseStopAmend, ActivationType.BaseStopLoss, ActivationType.BaseStopLossAmend
                d.Price = DALLEDEX.Price.FromInvariant(psValue)
        End Select
        Return d
    End Function

#End Region

#Region "Display"

    Public Shared Function ToDisplay(ByVal penType As ActivationType, ByVal poDetails As ActivationDetails, ByVal poMarket As Market,
                                     ByVal psLineSeparator As String, ByVal psValueSeparator As String, ByVal pbIncludeType As Boolean) As String
        ' Gives the same lines as ToDisplayLines, joined by psLineSeparator.
        Return String.Join(psLineSeparator, ToDisplayLines(penType, poDetails, poMarket, psValueSeparator, pbIncludeType))
    End Function

    ''' <summary>One "name: value" line per value that is set, the type first when asked for.</summary>
    Public Shared Function ToDisplayLines(ByVal penType As ActivationType, ByVal poDetails As ActivationDetails, ByVal poMarket As Market,
                                         ByVal psValueSeparator As String, ByVal pbIncludeType As Boolean) As List(Of String)
        ' Labels come from ResourceManager keyed on this type. The line order here is mode,
        ' submit, price, volume, side and implied, then the cancel values and QueueSubmit, which
        ' differs from the JSON key order.
        Dim l As New List(Of String)
        Dim t As Type = GetType(ActivationDetails)
        ' The type line is added before the Nothing check, so Nothing details with pbIncludeType
        ' still give that one line.
        If pbIncludeType Then l.Add(ResourceManager.GetResourceString(t, "Type") & psValueSeparator & ResourceManager.GetResourceEnumString(penType))
        If poDetails Is Nothing Then Return l
        With poDetails
            If .Mode <> MarketMode.None Then l.Add(ResourceManager.GetResourceString(t, "Market Mode") & psValueSeparator & ResourceManager.GetResourceEnumString(.Mode))
            ' Times use the current culture's general "G" format, unlike the invariant format of
            ' the stored forms. Delays use TimeSpan's default form, so 90 seconds shows as
            ' 00:01:30.
            If .SubmitTime.Ticks > 0 Then l.Add(ResourceManager.GetResourceString(t, "Submit Time") & psValueSeparator & .SubmitTime.ToString("G"))
            If .SubmitDelay.Ticks <> 0 Then l.Add(ResourceManager.GetResourceString(t, "Submit Delay") & psValueSeparator & .SubmitDelay.ToString())
            If .Price.HasValue Then
                ' With a market the price is formatted for that market; without one it falls back
                ' to the invariant text.
                Dim s As String = If(poMarket IsNot Nothing, DALLEDEX.Price.ToDisplay(poMarket, .Price), DALLEDEX.Price.ToInvariant(.Price))
                l.Add(ResourceManager.GetResourceString(t, "Trigger Price") & psValueSeparator & s)
            End If
            If .Volume <> 0 Then l.Add(ResourceManager.GetResourceString(t, "Volume") & psValueSeparator & .Volume.ToString())
            If .BidOffer <> BidOffer.None Then l.Add(ResourceManager.GetResourceString(t, "Bid/Offer") & psValueSeparator & ResourceManager.GetResourceEnumString(.BidOffer))
            ' The two flags show as a label alone, with no separator or value.
            If .Implied Then l.Add(ResourceManager.GetResourceString(t, "Implied"))
            If .ActCancelTime.Ticks > 0 Then l.Add(ResourceManager.GetResourceString(t, "Activation Cancel Time") & psValueSeparator & .ActCancelTime.ToString("G"))
            If .ActCancelDelay.Ticks <> 0 Then l.Add(ResourceManager.GetResourceString(t, "Activation Cancel Delay") & psValueSeparator & .ActCancelDelay.ToString())
            If .CancelTime.Ticks > 0 Then l.Add(ResourceManager.GetResourceString(t, "Cancel Time") & psValueSeparator & .CancelTime.ToString("G"))
            If .CancelDelay.Ticks <> 0 Then l.Add(ResourceManager.GetResourceString(t, "Cancel Delay") & psValueSeparator & .CancelDelay.ToString())
            If .QueueSubmit Then l.Add(ResourceManager.GetResourceString(t, "Queue Submit"))
        End With
        Return l
    End Function

#End Region

End Class
