' Defines six style value objects, each holding a different mix of background color, font color,
' font size, font style, alignment and border color, and each exposing those values through
' PropertyConfig attributes. The class-level Configurable and TypeConverter attributes register
' each class with the configuration framework. Every instance gets its own GUID string when it is
' constructed and returns it as ObjectId. Equals ignores that id and compares only the style
' values, so two objects built separately with the same settings count as equal. All six classes
' report the same name and category, answer every property query the same way, and show the same
' placeholder text as their string form.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid
Imports System.Drawing
Imports System.ComponentModel

''' <summary>
''' Holds only a background color and a font color. The parameterless constructor leaves them White
''' and Black from the property initializers, and the two-argument constructor overwrites both.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgFc)))>
Public Class StyleBgFc
    Implements IConfigurable
    Implements IEquatable(Of StyleBgFc)

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor As Color = Color.White
    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor As Color = Color.Black

    Sub New()
    End Sub
    Sub New(poBackColor As Color, poFontColor As Color)
        Me.BackColor = poBackColor
        Me.FontColor = poFontColor
    End Sub

    ''' <summary>
    ''' Gets a new GUID for every instance, whichever constructor runs, because VB runs field
    ''' initializers before the constructor body no matter where the field is declared. Nothing
    ''' reassigns it afterwards, so it identifies this instance rather than its style values.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid().ToString()

    ''' <summary>
    ''' Returns fixed text rather than a description of the colors, so any display that falls back
    ''' on ToString shows the same prompt for every instance, whatever its values.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ''' <summary>
    ''' ObjectName and Category return the same fixed string in all six classes, so only ObjectId
    ''' tells instances apart through this interface.
    ''' </summary>
    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    ''' <summary>
    ''' Returns False for every property name, including unknown names and Nothing, without reading
    ''' the argument.
    ''' </summary>
    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.Filterproperty
        Return False
    End Function

    ''' <summary>
    ''' Returns True for every name, so the answer never depends on which property is asked about or
    ''' on current values.
    ''' </summary>
    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' Compares both colors through Draw.ColorEqual instead of the Color = operator, and ObjectId
    ''' is not part of the test. A copy built with the same colors therefore equals the original
    ''' even though its GUID differs.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast yields Nothing instead of throwing for Nothing or for any other type, including
        ' the other style classes here with matching colors. The first condition then rejects it,
        ' and AndAlso stops there so the color checks never read from a Nothing.
        Dim other As StyleBgFc = TryCast(obj, StyleBgFc)
        If other IsNot Nothing AndAlso
            Draw.ColorEqual(other.BackColor, Me.BackColor) AndAlso
            Draw.ColorEqual(other.FontColor, Me.FontColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Boxes the argument and delegates to the Object overload so both paths share one comparison;
    ''' a Nothing argument reaches TryCast as Nothing and yields False.
    ''' </summary>
    Public Overloads Function Equals(other As StyleBgFc) As Boolean Implements IEquatable(Of StyleBgFc).Equals
        Return Me.Equals(CObj(other))
    End Function
End Class

''' <summary>
''' Adds font size and style to the two colors. Unlike StyleBgFc, BackColor has no initializer, so
''' the parameterless constructor leaves it at the default Color value (Color.Empty), FontSize at 0
''' and FontStyle at Regular; only FontColor starts at Black.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgFcFszFsty)))>
Public Class StyleBgFcFszFsty
    Implements IConfigurable
    Implements IEquatable(Of StyleBgFcFszFsty)

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor As Color
    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor As Color = Color.Black

    ''' <summary>
    ''' The 4 to 24 range and step of 1 are metadata for the editor named in CustomEditor. Neither
    ''' the property setter nor the constructors clamp, so 0 from the parameterless constructor, or
    ''' any value a caller passes, is stored as given.
    ''' </summary>
    <PropertyConfig("Font Size", "Change the font size.",
                                 ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin",
                                 MinValue:=4, MaxValue:=24,
                                 DisplayDecimals:=0)>
    Public Property FontSize As Integer

    <PropertyConfig("Font Style", "Change the font style.")>
    Public Property FontStyle As FontStyle

    Sub New()
    End Sub
    Sub New(poBackColor As Color, poFontColor As Color, piFontSize As Integer, penFontStyle As FontStyle)
        Me.BackColor = poBackColor
        Me.FontColor = poFontColor
        Me.FontSize = piFontSize
        Me.FontStyle = penFontStyle

    End Sub

    ''' <summary>
    ''' A fresh GUID per instance, as in StyleBgFc; a style rebuilt through the four-argument
    ''' constructor gets a new id even when its values match.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid().ToString()

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.Filterproperty
        Return False
    End Function

    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' Colors go through Draw.ColorEqual, while FontSize and FontStyle use their value-type Equals;
    ''' for the flags enum that compares the combined bits, so Bold Or Italic equals Italic Or Bold.
    ''' Example: two instances holding White, Black, 10, Bold are equal, and changing FontSize to 11
    ''' on one makes the third condition fail.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As StyleBgFcFszFsty = TryCast(obj, StyleBgFcFszFsty)
        If other IsNot Nothing AndAlso
            Draw.ColorEqual(other.BackColor, Me.BackColor) AndAlso
            Draw.ColorEqual(other.FontColor, Me.FontColor) AndAlso
            other.FontSize.Equals(Me.FontSize) AndAlso
            other.FontStyle.Equals(Me.FontStyle) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overloads Function Equals(other As StyleBgFcFszFsty) As Boolean Implements IEquatable(Of StyleBgFcFszFsty).Equals
        Return Me.Equals(CObj(other))
    End Function
End Class

''' <summary>
''' Extends the font settings with an alignment. Defaults match StyleBgFcFszFsty, and AlignmentStyle
''' starts at the enum's default zero value.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgFcFszFstyAlgn)))>
Public Class StyleBgFcFszFstyAlgn
    Implements IConfigurable
    Implements IEquatable(Of StyleBgFcFszFstyAlgn)

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor As Color
    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor As Color = Color.Black

    <PropertyConfig("Font Size", "Change the font size.",
                                  ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin",
                                  MinValue:=4, MaxValue:=24,
                                  DisplayDecimals:=0)>
    Public Property FontSize As Integer

    <PropertyConfig("Font Style", "Change the font style.")>
    Public Property FontStyle As FontStyle

    <PropertyConfig("Alignment", "Change the alignment style.")>
    Public Property AlignmentStyle As TextAlignment

    Sub New()
    End Sub
    ''' <summary>
    ''' Assigns all five properties in parameter order without validation, so a font size outside
    ''' the editor's 4 to 24 range is kept.
    ''' </summary>
    Sub New(poBackColor As Color, poFontColor As Color,
            piFontSize As Integer, penFontStyle As FontStyle,
            penAlignmentStyle As TextAlignment)
        Me.BackColor = poBackColor
        Me.FontColor = poFontColor
        Me.FontSize = piFontSize
        Me.FontStyle = penFontStyle
        Me.AlignmentStyle = penAlignmentStyle
    End Sub

    Private msConfigID As String = Guid.NewGuid().ToString()

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.Filterproperty
        Return False
    End Function

    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' Every property declared in this class appears here. A property added later needs its own
    ''' clause, otherwise objects differing only in that property compare equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As StyleBgFcFszFstyAlgn = TryCast(obj, StyleBgFcFszFstyAlgn)
        If other IsNot Nothing AndAlso
            Draw.ColorEqual(other.BackColor, Me.BackColor) AndAlso
            Draw.ColorEqual(other.FontColor, Me.FontColor) AndAlso
            other.FontSize.Equals(Me.FontSize) AndAlso
            other.FontStyle.Equals(Me.FontStyle) AndAlso
            other.AlignmentStyle.Equals(Me.AlignmentStyle) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same delegation as the other classes, so the typed and Object overloads cannot
    ''' disagree.
    ''' </summary>
    Public Overloads Function Equals(other As StyleBgFcFszFstyAlgn) As Boolean Implements IEquatable(Of StyleBgFcFszFstyAlgn).Equals
        Return Me.Equals(CObj(other))
    End Function
End Class

''' <summary>
''' Pairs a background color with a border color and has no font settings. BackColor starts White
''' and BorderColor at the default Color value until the two-argument constructor sets them.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgBrdr)))>
Public Class StyleBgBrdr
    Implements IConfigurable
    Implements IEquatable(Of StyleBgBrdr)

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor As Color = Color.White
    <PropertyConfig("Border Color", "Change the border color.")>
    Public Property BorderColor As Color
    Sub New()
    End Sub
    Sub New(poBackColor As Color, poBorderColor As Color)
        Me.BackColor = poBackColor
        Me.BorderColor = poBorderColor
    End Sub

    ''' <summary>
    ''' Per-instance id, unrelated to the two colors that decide equality.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid().ToString()

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.Filterproperty
        Return False
    End Function

    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' Equality covers BackColor and BorderColor only. A StyleBgFcBrdr holding the same two colors
    ''' is still unequal, because the TryCast to StyleBgBrdr fails for it.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As StyleBgBrdr = TryCast(obj, StyleBgBrdr)
        If other IsNot Nothing AndAlso
            Draw.ColorEqual(other.BackColor, Me.BackColor) AndAlso
            Draw.ColorEqual(other.BorderColor, Me.BorderColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overloads Function Equals(other As StyleBgBrdr) As Boolean Implements IEquatable(Of StyleBgBrdr).Equals
        Return Me.Equals(CObj(other))
    End Function
End Class

''' <summary>
''' Holds background, font and border colors. The first two start White and Black, and BorderColor
''' starts at the default Color value.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgFcBrdr)))>
Public Class StyleBgFcBrdr
    Implements IConfigurable
    Implements IEquatable(Of StyleBgFcBrdr)

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor As Color = Color.White
    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor As Color = Color.Black
    <PropertyConfig("Border Color", "Change the border color.")>
    Public Property BorderColor As Color

    Sub New()
    End Sub
    Sub New(poBackColor As Color, poFontColor As Color, poBorderColor As Color)
        Me.BackColor = poBackColor
        Me.FontColor = poFontColor
        Me.BorderColor = poBorderColor
    End Sub

    Private msConfigID As String = Guid.NewGuid().ToString()

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.Filterproperty
        Return False
    End Function

    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' All three colors must pass Draw.ColorEqual, and short-circuit evaluation means BorderColor
    ''' is compared only after both other colors matched.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As StyleBgFcBrdr = TryCast(obj, StyleBgFcBrdr)
        If other IsNot Nothing AndAlso
            Draw.ColorEqual(other.BackColor, Me.BackColor) AndAlso
            Draw.ColorEqual(other.FontColor, Me.FontColor) AndAlso
            Draw.ColorEqual(other.BorderColor, Me.BorderColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overloads Function Equals(other As StyleBgFcBrdr) As Boolean Implements IEquatable(Of StyleBgFcBrdr).Equals
        Return Me.Equals(CObj(other))
    End Function
End Class

''' <summary>
''' The widest variant, with two colors, font size, font style and a border color; FontColor is the
''' only property with an initializer.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgFcFszFstyBrdr)))>
Public Class StyleBgFcFszFstyBrdr
    Implements IConfigurable
    Implements IEquatable(Of StyleBgFcFszFstyBrdr)

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor As Color
    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor As Color = Color.Black

    <PropertyConfig("Font Size", "Change the font size.",
                                 ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin",
                                 MinValue:=4, MaxValue:=24,
                                 DisplayDecimals:=0)>
    Public Property FontSize As Integer

    <PropertyConfig("Font Style", "Change the font style.")>
    Public Property FontStyle As FontStyle
    <PropertyConfig("Border Color", "Change the border color.")>
    Public Property BorderColor As Color

    Sub New()
    End Sub
    ''' <summary>
    ''' Parameters follow the property declaration order, with BorderColor last, and none is
    ''' range-checked.
    ''' </summary>
    Sub New(poBackColor As Color, poFontColor As Color, piFontSize As Integer, penFontStyle As FontStyle, poBorderColor As Color)
        Me.BackColor = poBackColor
        Me.FontColor = poFontColor
        Me.FontSize = piFontSize
        Me.FontStyle = penFontStyle
        Me.BorderColor = poBorderColor
    End Sub

    Private msConfigID As String = Guid.NewGuid().ToString()

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.Filterproperty
        Return False
    End Function

    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' Checks the integer and enum fields before the three Draw.ColorEqual calls. Because every
    ''' clause is independent, this order changes only which comparison ends the test, not the
    ''' result.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As StyleBgFcFszFstyBrdr = TryCast(obj, StyleBgFcFszFstyBrdr)
        If other IsNot Nothing AndAlso
            other.FontSize.Equals(Me.FontSize) AndAlso
            other.FontStyle.Equals(Me.FontStyle) AndAlso
            Draw.ColorEqual(other.BackColor, Me.BackColor) AndAlso
            Draw.ColorEqual(other.FontColor, Me.FontColor) AndAlso Draw.ColorEqual(other.BorderColor, Me.BorderColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Routes through the Object overload like the other classes, so a Nothing argument returns
    ''' False.
    ''' </summary>
    Public Overloads Function Equals(other As StyleBgFcFszFstyBrdr) As Boolean Implements IEquatable(Of StyleBgFcFszFstyBrdr).Equals
        Return Me.Equals(CObj(other))
    End Function
End Class
