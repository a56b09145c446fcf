' Defines eight small display-style classes, each holding a few colours, font settings, margins or
' an alignment for cell text, and each exposing the same IConfigurable members and an IEquatable
' implementation. Every class names StyleTypeConverter of itself as its TypeConverter, and its
' properties carry PropertyConfig attributes with labels, descriptions and, for sizes and margins,
' numeric editor ranges. Each constructor stamps the instance with a fresh GUID string that
' ObjectId reports. Equals compares only the style values, so two separately built styles with
' identical values are equal despite different ids. Colours are compared through Draw.ColorEqual
' and every other field through its own Equals.
Imports System.ComponentModel
Imports System.Drawing
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' Widest style in the file: background, font and border colours plus font size, font style and
''' four text margins, all nine of which take part in Equals.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgFcFszFstyBrdrMgn)))>
Public Class StyleBgFcFszFstyBrdrMgn
    Implements IConfigurable
    Implements IEquatable(Of StyleBgFcFszFstyBrdrMgn)

    ''' <summary>
    ''' Only FontColor gets a value here. BackColor and BorderColor stay at the default Color,
    ''' FontSize and the margins stay at 0, and FontStyle stays at Regular, its zero value. A
    ''' FontSize of 0 lies below the editor minimum of 4, and no setter raises it.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
        FontColor = Color.Black
    End Sub

    ''' <summary>
    ''' Margin parameters arrive clockwise as top, right, bottom, left, while the body assigns them
    ''' in another order; only the names decide the target. Example: New(White, Black, 10, Bold,
    ''' Gray, 1, 2, 3, 4) yields MarginTop 1, MarginRight 2, MarginBottom 3 and MarginLeft 4. No
    ''' argument is checked against the ranges declared in the attributes.
    ''' </summary>
    Public Sub New(ByVal poBackColor As Color, ByVal poFontColor As Color, ByVal piFontSize As Integer, ByVal penFontStyle As FontStyle, ByVal poBorderColor As Color, ByVal piMarginTop As Integer, ByVal piMarginRight As Integer, ByVal piMarginBottom As Integer, ByVal piMarginLeft As Integer)
        ' Each construction draws a new GUID, so every instance has its own ObjectId even when all
        ' its style values match another instance.
        msConfigID = Guid.NewGuid.ToString
        BackColor = poBackColor
        FontColor = poFontColor
        FontSize = piFontSize
        FontStyle = penFontStyle
        BorderColor = poBorderColor
        MarginTop = piMarginTop
        MarginBottom = piMarginBottom
        MarginLeft = piMarginLeft
        MarginRight = piMarginRight
    End Sub

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor() As Color

    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor() As Color

    ''' <summary>
    ''' CustomEditor, ValueIncrement, DisplayDecimals and the 4 to 24 bounds are metadata on the
    ''' attribute. The auto-property itself accepts any Integer, so code that sets FontSize directly
    ''' can store 2 or 30 unchanged.
    ''' </summary>
    <PropertyConfig("Font Size", "Change the font size.", CustomEditor:="CommitOnlyNumSpin", ValueIncrement:=1, DisplayDecimals:=0, MaxValue:=24, MinValue:=4)>
    Public Property FontSize() As Integer

    <PropertyConfig("Font Style", "Change the font style.")>
    Public Property FontStyle() As FontStyle

    <PropertyConfig("Border Color", "Change the border color.")>
    Public Property BorderColor() As Color

    ''' <summary>
    ''' The four margin properties share the same whole-step 0 to 24 range in their attributes. Like
    ''' FontSize, that range lives only in the attribute and not in the setter.
    ''' </summary>
    <PropertyConfig("Text Top Margin", "Cell text top margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)>
    Public Property MarginTop() As Integer

    <PropertyConfig("Text Right Margin", "Cell text right margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)>
    Public Property MarginRight() As Integer

    <PropertyConfig("Text Left Margin", "Cell text left margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)>
    Public Property MarginLeft() As Integer

    <PropertyConfig("Text Bottom Margin", "Cell text bottom margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)>
    Public Property MarginBottom() As Integer

    ''' <summary>
    ''' Holds the GUID string set by the constructors. It has no setter and is left out of Equals,
    ''' so it identifies one instance rather than its style.
    ''' </summary>
    Private msConfigID As String
    ''' <summary>
    ''' Returns the same prompt whatever the values, so a style never shows its colours or sizes as
    ''' text; only Equals tells two styles apart.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ''' <summary>
    ''' ObjectName and Category both return "Display Style" in all eight classes here, so neither
    ''' tells which style class an object is; only ObjectId differs, and per instance.
    ''' </summary>
    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' The propertyname argument is ignored, so False comes back for any name. IsEnabled below
    ''' likewise returns True for any name, so these two members treat every property of the class
    ''' alike.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Value equality over all nine style fields. AndAlso stops at the first mismatch, and a
    ''' Nothing argument or an object that TryCast cannot turn into this type gives False. Example:
    ''' two instances both built with (White, Black, 10, Bold, Gray, 1, 2, 3, 4) compare equal
    ''' although their ObjectId values differ; setting MarginLeft on one to 5 makes the result
    ''' False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StyleBgFcFszFstyBrdrMgn)
        If other IsNot Nothing _
                AndAlso other.FontSize.Equals(FontSize) _
                AndAlso other.FontStyle.Equals(FontStyle) _
                AndAlso Draw.ColorEqual(other.BackColor, BackColor) _
                AndAlso Draw.ColorEqual(other.FontColor, FontColor) _
                AndAlso Draw.ColorEqual(other.BorderColor, BorderColor) _
                AndAlso other.MarginTop.Equals(MarginTop) _
                AndAlso other.MarginRight.Equals(MarginRight) _
                AndAlso other.MarginBottom.Equals(MarginBottom) _
                AndAlso other.MarginLeft.Equals(MarginLeft) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Typed entry point for IEquatable. It hands other on as Object to the override above, so a
    ''' Nothing argument again yields False and both paths give the same answer.
    ''' </summary>
    Public Function Equals1(other As StyleBgFcFszFstyBrdrMgn) As Boolean Implements IEquatable(Of StyleBgFcFszFstyBrdrMgn).Equals
        Return Equals(other)
    End Function

End Class

''' <summary>
''' Colour-only style covering background, font and plot colours. All three are compared in Equals.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBgFcPc)))>
Public Class StyleBgFcPc
    Implements IConfigurable
    Implements IEquatable(Of StyleBgFcPc)

    ''' <summary>
    ''' Unlike the wider style above, this constructor fills every property: a white background, a
    ''' black font and a black plot colour.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
        BackColor = Color.White
        FontColor = Color.Black
        PlotColor = Color.Black
    End Sub

    ''' <summary>
    ''' Takes the three colours in property order and stores them unchecked; each call again draws a
    ''' fresh GUID for ObjectId.
    ''' </summary>
    Public Sub New(ByVal poBackColor As Color, ByVal poFontColor As Color, ByVal poPlotColor As Color)
        msConfigID = Guid.NewGuid.ToString
        BackColor = poBackColor
        FontColor = poFontColor
        PlotColor = poPlotColor
    End Sub

    <PropertyConfig("Background Color", "Change the background color.")>
    Public Property BackColor() As Color

    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor() As Color

    <PropertyConfig("Plot Color", "Change the plot color.")>
    Public Property PlotColor() As Color

    Private msConfigID As String
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Equal when all three colours match through Draw.ColorEqual, checked background first.
    ''' ObjectId is ignored, and Nothing or another type gives False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StyleBgFcPc)
        If other IsNot Nothing _
                AndAlso Draw.ColorEqual(other.BackColor, BackColor) _
                AndAlso Draw.ColorEqual(other.FontColor, FontColor) _
                AndAlso Draw.ColorEqual(other.PlotColor, PlotColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Delegates to the Object override, so typed and untyped comparisons cannot disagree.
    ''' </summary>
    Public Function Equals1(other As StyleBgFcPc) As Boolean Implements IEquatable(Of StyleBgFcPc).Equals
        Return Equals(other)
    End Function

End Class

''' <summary>
''' Holds a single border colour and nothing else besides the shared IConfigurable members.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleBrdr)))>
Public Class StyleBrdr
    Implements IConfigurable
    Implements IEquatable(Of StyleBrdr)

    ''' <summary>
    ''' BorderColor is not assigned here, so it keeps the default Color value, unlike StyleFc and
    ''' StylePc, whose parameterless constructors choose black.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
    End Sub

    Public Sub New(ByVal poBorderColor As Color)
        msConfigID = Guid.NewGuid.ToString
        BorderColor = poBorderColor
    End Sub

    <PropertyConfig("Border Color", "Change the border color.")>
    Public Property BorderColor() As Color

    Private msConfigID As String
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' With one field, the result is just Draw.ColorEqual on the two border colours, once the
    ''' argument is confirmed to be a StyleBrdr.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StyleBrdr)
        If other IsNot Nothing _
                AndAlso Draw.ColorEqual(other.BorderColor, BorderColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Equals1(other As StyleBrdr) As Boolean Implements IEquatable(Of StyleBrdr).Equals
        Return Equals(other)
    End Function

End Class

''' <summary>
''' Holds only a font colour.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleFc)))>
Public Class StyleFc
    Implements IConfigurable
    Implements IEquatable(Of StyleFc)

    ''' <summary>
    ''' Defaults FontColor to black, the same default the other parameterless constructors in this
    ''' file give a font colour.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
        FontColor = Color.Black
    End Sub

    Public Sub New(ByVal poFontColor As Color)
        msConfigID = Guid.NewGuid.ToString
        FontColor = poFontColor
    End Sub

    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor() As Color

    Private msConfigID As String
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' A single Draw.ColorEqual check decides the result; Nothing or another type gives False
    ''' before any colour is read.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StyleFc)
        If other IsNot Nothing _
                AndAlso Draw.ColorEqual(other.FontColor, FontColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Equals1(other As StyleFc) As Boolean Implements IEquatable(Of StyleFc).Equals
        Return Equals(other)
    End Function

End Class

''' <summary>
''' Font colour, size and style together, without background, border or margins.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleFcFszFsty)))>
Public Class StyleFcFszFsty
    Implements IConfigurable
    Implements IEquatable(Of StyleFcFszFsty)

    ''' <summary>
    ''' Only FontColor is set. FontSize starts at 0, below the attribute minimum of 4, and FontStyle
    ''' starts at Regular.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
        FontColor = Color.Black
    End Sub

    ''' <summary>
    ''' Example: New(Color.Red, 12, FontStyle.Bold) gives a red, size 12, bold style. A size of 30
    ''' would be stored just as readily, since the 24 limit sits only in the attribute.
    ''' </summary>
    Public Sub New(ByVal poFontColor As Color, ByVal piFontSize As Integer, ByVal penFontStyle As FontStyle)
        msConfigID = Guid.NewGuid.ToString
        FontColor = poFontColor
        FontSize = piFontSize
        FontStyle = penFontStyle
    End Sub

    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor() As Color

    <PropertyConfig("Font Size", "Change the font size.", CustomEditor:="CommitOnlyNumSpin", ValueIncrement:=1, DisplayDecimals:=0, MaxValue:=24, MinValue:=4)>
    Public Property FontSize() As Integer

    <PropertyConfig("Font Style", "Change the font style.")>
    Public Property FontStyle() As FontStyle

    Private msConfigID As String
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Checks colour first through Draw.ColorEqual, then size and style. The order differs from the
    ''' widest style, but the result does not, because all three must hold.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StyleFcFszFsty)
        If other IsNot Nothing _
            AndAlso Draw.ColorEqual(other.FontColor, FontColor) _
            AndAlso other.FontSize.Equals(FontSize) _
            AndAlso other.FontStyle.Equals(FontStyle) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Equals1(other As StyleFcFszFsty) As Boolean Implements IEquatable(Of StyleFcFszFsty).Equals
        Return Equals(other)
    End Function

End Class
''' <summary>
''' Font size and style only, with no colour, so Draw.ColorEqual plays no part in its comparison.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleFszFsty)))>
Public Class StyleFszFsty
    Implements IConfigurable
    Implements IEquatable(Of StyleFszFsty)

    ''' <summary>
    ''' Sets nothing beyond the id, so a default instance has FontSize 0 and FontStyle Regular, and
    ''' any two default instances compare equal.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
    End Sub

    Public Sub New(ByVal piFontSize As Integer, ByVal penFontStyle As FontStyle)
        msConfigID = Guid.NewGuid.ToString
        FontSize = piFontSize
        FontStyle = penFontStyle
    End Sub

    <PropertyConfig("Font Size", "Change the font size.", CustomEditor:="CommitOnlyNumSpin", ValueIncrement:=1, DisplayDecimals:=0, MaxValue:=24, MinValue:=4)>
    Public Property FontSize() As Integer

    <PropertyConfig("Font Style", "Change the font style.")>
    Public Property FontStyle() As FontStyle

    Private msConfigID As String
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Size and style are both compared with their own Equals, so Bold and Bold Or Italic count as
    ''' different styles.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StyleFszFsty)
        If other IsNot Nothing _
                AndAlso other.FontSize.Equals(FontSize) _
                AndAlso other.FontStyle.Equals(FontStyle) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Equals1(other As StyleFszFsty) As Boolean Implements IEquatable(Of StyleFszFsty).Equals
        Return Equals(other)
    End Function

End Class

''' <summary>
''' Extends the size and style pair with a text alignment, which takes part in Equals too.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleFszFstyAlgn)))>
Public Class StyleFszFstyAlgn
    Implements IConfigurable
    Implements IEquatable(Of StyleFszFstyAlgn)

    ''' <summary>
    ''' AlignmentStyle keeps its type's default value here, alongside FontSize 0 and Regular style.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
    End Sub

    Public Sub New(ByVal piFontSize As Integer, ByVal penFontStyle As FontStyle, ByVal penAlignmentStyle As TextAlignment)
        msConfigID = Guid.NewGuid.ToString
        FontSize = piFontSize
        FontStyle = penFontStyle
        AlignmentStyle = penAlignmentStyle
    End Sub

    <PropertyConfig("Font Size", "Change the font size.", CustomEditor:="CommitOnlyNumSpin", ValueIncrement:=1, DisplayDecimals:=0, MaxValue:=24, MinValue:=4)>
    Public Property FontSize() As Integer

    <PropertyConfig("Font Style", "Change the font style.")>
    Public Property FontStyle() As FontStyle

    ''' <summary>
    ''' The alignment attribute carries no range or editor options, unlike FontSize.
    ''' </summary>
    <PropertyConfig("Alignment", "Change the alignment style.")>
    Public Property AlignmentStyle() As TextAlignment

    Private msConfigID As String
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Three-way comparison in which the integer and both enums are compared by Equals. No colour
    ''' is involved, so Draw.ColorEqual is not called.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StyleFszFstyAlgn)
        If other IsNot Nothing _
                AndAlso other.FontSize.Equals(FontSize) _
                AndAlso other.FontStyle.Equals(FontStyle) _
                AndAlso other.AlignmentStyle.Equals(AlignmentStyle) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Equals1(other As StyleFszFstyAlgn) As Boolean Implements IEquatable(Of StyleFszFstyAlgn).Equals
        Return Equals(other)
    End Function

End Class

''' <summary>
''' Holds only a plot colour.
''' </summary>
<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StylePc)))>
Public Class StylePc
    Implements IConfigurable
    Implements IEquatable(Of StylePc)

    ''' <summary>
    ''' Defaults PlotColor to black, matching the plot colour default of the three-colour style
    ''' above.
    ''' </summary>
    Public Sub New()
        msConfigID = Guid.NewGuid.ToString
        PlotColor = Color.Black
    End Sub

    ''' <summary>
    ''' The parameter poPlottColor sets PlotColor and nothing else.
    ''' </summary>
    Public Sub New(ByVal poPlottColor As Color)
        msConfigID = Guid.NewGuid.ToString
        PlotColor = poPlottColor
    End Sub

    <PropertyConfig("Plot Color", "Change the plot color.")>
    Public Property PlotColor() As Color

    Private msConfigID As String
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Equal exactly when Draw.ColorEqual accepts the two plot colours, after TryCast has filtered
    ''' out Nothing and other types.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, StylePc)
        If other IsNot Nothing _
                AndAlso Draw.ColorEqual(other.PlotColor, PlotColor) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Typed IEquatable path, routed through the Object override like every other class in this
    ''' file.
    ''' </summary>
    Public Function Equals1(other As StylePc) As Boolean Implements IEquatable(Of StylePc).Equals
        Return Equals(other)
    End Function

End Class
