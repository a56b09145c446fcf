' Holds a profile's user settings, which a configuration framework reaches through the
' PropertyConfig attributes, plus a sorted set of volatility knots keyed by strike cash.
' LoadSettings takes a "Profile" node and works in a fixed order: ConfigUtil resets the properties
' to defaults, then restores them from the node, then an optional IModelSettings extension resets
' and loads itself, and finally the knots are rebuilt from two parallel comma-separated
' attributes. SaveSettings writes the same pieces back, so an extension only takes part if
' SetConfigEx was called beforehand. Both methods trace errors instead of rethrowing them.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports System.Xml
Imports System.Globalization

<Configurable("Profile Settings", "User configurable settings.")>
Public Class ProfileConfig
    Implements IConfigurable

    ''' <summary>
    ''' Keys are each knot's StrikeCash, so strikes are unique and iterate in ascending order;
    ''' SetKnots replaces this list as a whole rather than editing it.
    ''' </summary>
    Private moKnots As New SortedList(Of Double, VolatilityItem)
    ''' <summary>
    ''' Optional extension object; SetConfigEx stores only IModelSettings values, and LoadSettings
    ''' and SaveSettings forward to it.
    ''' </summary>
    Private moExConfig As Object
    ''' <summary>
    ''' Display text for ExpiryDate; it stays "(empty)" while the date is 0.
    ''' </summary>
    Private mstrExpiryDateDisplay As String = "(empty)"
    ''' <summary>
    ''' Clone of the node last given to LoadSettings, exposed by InitXML; it is Nothing until a load
    ''' gets past the name check.
    ''' </summary>
    Private mnodeLast As XmlNode
    Private miExpiryDate As Integer = 0
    Private moKnotCreateMethod As KnotCreateMethodType = KnotCreateMethodType.Standard
    Private moKnotInterpolationMethod As KnotInterpolationMethodType = KnotInterpolationMethodType.Smooth2

    'Extra vars for Vol Curve:
    <PropertyConfig("Max Curves")> <DefaultValue(0)> Public Property MaxCurves() As Integer = 0

    Dim dblCruxCash As Double? = Nothing
    <PropertyConfig("Float Rate")> <DefaultValue(GetType(Decimal?), "")> Public Property FloatRate() As Decimal? = Nothing

    <PropertyConfig("Reference Cash")> <DefaultValue(GetType(Double?), "")> Public Property ReferenceCash() As Double?
        Get
            Return moReferenceCash
        End Get
        Set(ByVal Value As Double?)
            moReferenceCash = Value
        End Set
    End Property
    Dim moReferenceCash As Double? = Nothing
    <PropertyConfig("Reference TIY")> <DefaultValue(GetType(Double?), "")> Public Property StandardDevTIY() As Double?
        Get
            Return moReferenceTIY
        End Get
        Set(ByVal Value As Double?)
            moReferenceTIY = Value
        End Set
    End Property
    Dim moReferenceTIY As Double? = Nothing
    <PropertyConfig("Allow Manual DTE")> <DefaultValue(False)> Public Property AllowManualDTE() As Boolean = False
    <PropertyConfig("Manual DTE")> <DefaultValue(0.0)> Public Property ManualDTE() As Double = 0
    <PropertyConfig("Shift Min and Max bounds when vols as a set are incremented.")> <DefaultValue(False)> Public Property MaxMinShiftOnVolIncrement() As Boolean = False

    Private mdblMaxVolatility As Double = 9999.9999
    <PropertyConfig("Max Volatility")> <DefaultValue(9999.9999)> Public Property MaxVolatility() As Double
        Set(ByVal value As Double)
            ' A value equal to the stored one is ignored; anything else is clamped to
            ' 0.0001..9999.9999, raised to at least MinVolatility and rounded to 4 places, e.g.
            ' 12.345678 gives 12.3457, and 0.5 with MinVolatility 2 gives 2.
            If Not mdblMaxVolatility.Equals(value) Then
                mdblMaxVolatility = Math.Min(Math.Max(value, 0.0001), 9999.9999)
                mdblMaxVolatility = Math.Round(Math.Max(Me.MinVolatility, mdblMaxVolatility), 4)
            End If
        End Set
        Get
            Return mdblMaxVolatility
        End Get
    End Property
    Private mdblMinVolatility As Double = 0.0001
    <PropertyConfig("Min Volatility")> <DefaultValue(0.0001)> Public Property MinVolatility() As Double
        Set(ByVal value As Double)
            ' Mirror of MaxVolatility but capped at MaxVolatility, e.g. 15 with MaxVolatility 10
            ' gives 10. Because each bound clamps against the other, set Max first when raising
            ' both and Min first when lowering: with Min 1, Max 10, setting Min to 20 first leaves
            ' it at 10.
            If Not mdblMinVolatility.Equals(value) Then
                mdblMinVolatility = Math.Min(Math.Max(value, 0.0001), 9999.9999)
                mdblMinVolatility = Math.Round(Math.Min(Me.MaxVolatility, mdblMinVolatility), 4)
            End If
        End Set
        Get
            Return mdblMinVolatility
        End Get
    End Property
    <PropertyConfig("Fit All Exclude")> <DefaultValue(False)> Public Property FitAllExclude() As Boolean = False

    Private mConfigId As Guid = Guid.NewGuid

    Public ReadOnly Property HasConfigEx As Boolean
        Get
            Return moExConfig IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Values that are not IModelSettings are ignored silently and the earlier extension stays in
    ''' place.
    ''' </summary>
    Public Sub SetConfigEx(obj As Object)
        If TypeOf obj Is IModelSettings Then
            moExConfig = obj
        End If
    End Sub

    ''' <summary>
    ''' Matches only when T is exactly the extension's runtime type; a base class or interface type
    ''' returns False and leaves value untouched.
    ''' </summary>
    Public Function TryGetConfigEx(Of T)(ByRef value As T) As Boolean
        Dim blnReturn As Boolean = False
        If moExConfig IsNot Nothing Then
            If GetType(T).Equals(moExConfig.GetType) Then
                value = DirectCast(moExConfig, T)
                blnReturn = True
            End If
        End If
        Return blnReturn
    End Function

    ''' <summary>
    ''' Accepts any IModelSettings extension, unlike the generic overload's exact-type match; on
    ''' False, value is left unchanged.
    ''' </summary>
    Protected Friend Function TryGetConfigEx(ByRef value As IModelSettings) As Boolean
        Dim blnReturn As Boolean = False
        If moExConfig IsNot Nothing Then
            If TypeOf moExConfig Is IModelSettings Then
                value = TryCast(moExConfig, IModelSettings)
                blnReturn = True
            End If
        End If
        Return blnReturn
    End Function

    Public ReadOnly Property ExpiryDateDisplay() As String
        Get
            Return Me.mstrExpiryDateDisplay
        End Get
    End Property

    Public ReadOnly Property Knots() As SortedList(Of Double, VolatilityItem)
        Get
            Return moKnots
        End Get
    End Property


    ''' <summary>
    ''' Builds a fresh list and swaps it in, so a caller holding the old Knots list keeps its
    ''' snapshot; a repeated StrikeCash makes Add throw before the swap, which leaves the current
    ''' knots in place.
    ''' </summary>
    Protected Friend Sub SetKnots(ByVal knots As IEnumerable(Of VolatilityItem))
        Dim sl = New SortedList(Of Double, VolatilityItem)
        For Each knot In knots
            sl.Add(knot.StrikeCash, knot)
        Next
        moKnots = sl
    End Sub

    ''' <summary>
    ''' Uses exact Double equality, so a strike reached through different arithmetic may not match.
    ''' </summary>
    Public Function ContainsKnot(ByVal strikecash As Double) As Boolean
        Return moKnots.ContainsKey(strikecash)
    End Function

    Public ReadOnly Property InitXML As XmlNode
        Get
            Return mnodeLast
        End Get
    End Property
    <PropertyConfig("Expiry Date")>
    <DefaultValue(0)> Public Property ExpiryDate() As Integer
        Get
            Return miExpiryDate
        End Get
        Set(ByVal Value As Integer)
            ' The display is only reformatted on a change; a nonzero date is formatted by
            ' MarketUtil using Settings.ExpiryDisplay.
            If Me.miExpiryDate <> Value Then
                Me.miExpiryDate = Value
                If Me.miExpiryDate <> 0 Then
                    Me.mstrExpiryDateDisplay = MarketUtil.GetExpiryDate(Me.ExpiryDate, Settings.ExpiryDisplay)
                Else
                    Me.mstrExpiryDateDisplay = "(empty)"
                End If
            End If
        End Set
    End Property

    <PropertyConfig("Crux Cash")>
    Public Property CruxCash As Double?
        Set(ByVal Value As Double?)
            Me.dblCruxCash = Value
        End Set
        Get
            Return Me.dblCruxCash
        End Get
    End Property

    <PropertyConfig("Knot Create Method")>
    <DefaultValue(GetType(KnotCreateMethodType), "1")> Public Property KnotCreateMethod As KnotCreateMethodType
        Set(ByVal Value As KnotCreateMethodType)
            If Not Value.Equals(moKnotCreateMethod) Then
                moKnotCreateMethod = Value
            End If
        End Set
        Get
            Return moKnotCreateMethod
        End Get
    End Property

    <PropertyConfig("Knot Interpolation Method")>
    <DefaultValue(GetType(KnotInterpolationMethodType), "5")> Public Property KnotInterpolationMethod As KnotInterpolationMethodType
        Set(ByVal Value As KnotInterpolationMethodType)
            If Not Value.Equals(moKnotInterpolationMethod) Then
                moKnotInterpolationMethod = Value
            End If
        End Set
        Get
            Return moKnotInterpolationMethod
        End Get
    End Property

    ''' <summary>
    ''' True only for Smooth2: the empty Case skips the Return False and falls through to Return
    ''' True.
    ''' </summary>
    Public Function IsSmooth() As Boolean
        Select Case Me.KnotInterpolationMethod
            Case KnotInterpolationMethodType.Smooth2
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' True for Linear, FixedStrike, HeightenedStrike and SkewedStrike; Smooth2 passes IsSmooth but
    ''' not this test, and every other method fails both.
    ''' </summary>
    Public Function IsThru() As Boolean
        Select Case Me.KnotInterpolationMethod
            Case KnotInterpolationMethodType.Linear, KnotInterpolationMethodType.FixedStrike, KnotInterpolationMethodType.HeightenedStrike, KnotInterpolationMethodType.SkewedStrike
            Case Else
                Return False
        End Select
        Return True
    End Function

    Public Sub LoadSettings(ByVal node As XmlNode)
        Try
            ' A missing node, or one with a different name, throws into the Catch below, so it is
            ' only traced and no setting changes.
            If (node Is Nothing OrElse node.Name <> "Profile") Then
                Throw New Exception("ProfileConfig::LoadSettings series settings cannot be empty.")
            Else
                ' The clone is taken before any loading, so InitXML shows this node even if a
                ' later step fails.
                mnodeLast = node.Clone()
                'note to sub: LOAD MEMBER VARIABLES ONLY
                Dim oModelSettings As IModelSettings = TryCast(moExConfig, IModelSettings)

                'Load Defaults first!
                ConfigUtil.ResetConfigDefaults(Me)
                ' Defaults are applied before the restore, so values absent from the node end at
                ' their defaults rather than keeping earlier ones.
                If oModelSettings IsNot Nothing Then
                    oModelSettings.SetToDefaultSettings()
                End If
                'restore all config values from saved node.
                ConfigUtil.RestoreConfigSettings(Me, node, False, ConfigContext.Default)

                'restore all values for the subclass.
                If oModelSettings IsNot Nothing Then
                    oModelSettings.LoadSettings(node)
                End If

                ' The knots are replaced only when both attributes are non-blank; otherwise this
                ' block leaves the current knots alone.
                Dim strStrikeCash As String = XMLUtil.GetAttribute(node, "KnotStrikeCash", "")
                Dim strVolatility As String = XMLUtil.GetAttribute(node, "KnotVolatilities", "")

                If Not String.IsNullOrWhiteSpace(strVolatility) AndAlso Not String.IsNullOrWhiteSpace(strStrikeCash) Then
                    Dim astrStrikes As String() = Split(strStrikeCash, ",")
                    Dim astrVolatilities As String() = Split(strVolatility, ",")
                    ' Pairs are matched by position and any surplus entries in the longer list are
                    ' dropped, e.g. "90,100,110" with "0.2,0.25" yields the knots (90, 0.2) and
                    ' (100, 0.25).
                    Dim iMinKnots As Integer = Math.Min(astrStrikes.Length, astrVolatilities.Length)
                    Dim slKnots As New SortedList(Of Double, VolatilityItem)
                    For i As Integer = 0 To iMinKnots - 1
                        Dim dblStrike As Double
                        Dim decVol As Decimal
                        ' A pair is skipped if either value fails to parse. Parsing uses the
                        ' invariant culture, like the saved text.
                        If Double.TryParse(astrStrikes(i), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, dblStrike) AndAlso Decimal.TryParse(astrVolatilities(i), NumberStyles.Number, CultureInfo.InvariantCulture, decVol) Then
                            ' A strike that appears twice in the text makes Add throw, which ends
                            ' the load in the Catch with the old knots kept.
                            slKnots.Add(dblStrike, New VolatilityItem(dblStrike, Convert.ToDouble(decVol)))
                        End If
                    Next

                    ' Values is already unique and sorted by strike, so SetKnots rebuilds without
                    ' hitting a duplicate.
                    SetKnots(slKnots.Values)

                End If

            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ProfileConfig::LoadSettings Error: [{0}]: ", ex.ToString), "Error")
        End Try
    End Sub

    Public Sub SaveSettings(ByVal node As XmlNode)
        Try
            If node IsNot Nothing Then

                Dim context As New ConfigContext()
                ' The attributed properties are written first, and then the extension writes its
                ' own values into the same node.
                ConfigUtil.SaveConfigSettings(Me, node, False, False, context, True)

                Dim objex As IModelSettings = TryCast(moExConfig, IModelSettings)
                If objex IsNot Nothing Then
                    objex.SaveSettings(node)
                End If
                '**************************
                'SAVE RANGE INFO!!!!!!!!!!
                '**************************
                Dim slKnots = moKnots
                ' An empty knot set writes no knot attributes, so a node that already carries them
                ' keeps its earlier values.
                If slKnots IsNot Nothing AndAlso slKnots.Count > 0 Then
                    Dim lstVols As New List(Of String)
                    Dim lstStrikes As New List(Of String)
                    Dim i As Integer = 0
                    For Each item In slKnots.Values
                        ' Both lists are filled from the same ascending pass, so index n in each
                        ' refers to the same knot, and the invariant culture keeps the '.' decimal
                        ' that LoadSettings parses.
                        lstVols.Add(item.Volatility.ToString("R", CultureInfo.InvariantCulture))
                        lstStrikes.Add(item.StrikeCash.ToString("R", CultureInfo.InvariantCulture))
                    Next
                    XMLUtil.SaveAttribute(node, "KnotStrikeCash", Join(lstStrikes.ToArray(), ","))
                    XMLUtil.SaveAttribute(node, "KnotVolatilities", Join(lstVols.ToArray(), ","))
                End If

            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ProfileConfig::SaveSettings Error: [{0}]: ", ex.ToString), "Error")
        End Try
    End Sub
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Returns True for every property name.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return True
    End Function
    ''' <summary>
    ''' Returns False for every property name.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return False
    End Function

    ''' <summary>
    ''' The Guid is made per instance and is not saved, so a reloaded profile reports a new
    ''' ObjectId.
    ''' </summary>
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Profile Config"
        End Get
    End Property
End Class
