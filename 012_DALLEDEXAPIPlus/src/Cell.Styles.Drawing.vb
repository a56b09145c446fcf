' Defines five display-style value classes for grid cells. They range from one background color up
' to colors, font, border and text margins. Each class exposes its settings as
' PropertyConfig-tagged properties for a configuration editor. Each also implements IConfigurable
' with fixed name and category text and a per-instance GUID as ObjectId. Equality compares only
' the style settings, with colors compared through Draw.ColorEqual and the ObjectId never
' compared, so two separately created styles with the same colors are equal even though their ids
' differ.
Imports System.Drawing
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' Style that holds only a background color, which defaults to white.
''' </summary>
<Configurable("Text Display Configurations"), TypeConverter(GetType(StyleTypeConverter(Of StyleBg)))>
Public Class StyleBg
    Implements IConfigurable, IEquatable(Of StyleBg)
    Public Sub New()
        BackColor = Color.White
        msConfigID = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' The white default is assigned first and the argument then replaces it. Each construction
    ''' draws a fresh GUID, so two styles built from the same color never share an ObjectId.
    ''' </summary>
    Public Sub New(ByVal poBackColor As Color)
        BackColor = Color.White
        msConfigID = Guid.NewGuid().ToString()

        BackColor = poBackColor
    End Sub

    <PropertyConfig("Background Color", "Change the background color.")> _
    Public Property BackColor() As Color

    ''' <summary>
    ''' Returns the same text whatever the colors are, so the string form cannot tell two styles
    ''' apart and Equals must be used for that.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    ''' <summary>
    ''' Set once in the constructor and never changed afterwards, because ObjectId has no setter.
    ''' </summary>
    Private msConfigID As String
    ''' <summary>
    ''' ObjectName and Category return the same fixed text in all five style classes.
    ''' </summary>
    Public ReadOnly Property [ObjectName]() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property [ObjectId]() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property [Category]() As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' Neither answer depends on the name passed, which may even be Nothing: FilterProperty is
    ''' always False and IsEnabled is always True.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Returns False for Nothing and for any object that is not a StyleBg, because TryCast then
    ''' yields Nothing. Otherwise the result is whatever Draw.ColorEqual gives for the two
    ''' background colors.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim poOther As StyleBg = TryCast(obj, StyleBg)

        If poOther IsNot Nothing Then
            If Draw.ColorEqual(poOther.BackColor, BackColor) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Typed IEquatable entry point that widens the argument to Object and reuses the Equals
    ''' override, so both paths always give the same answer.
    ''' </summary>
    Public Function Equals1(ByVal other As StyleBg) As Boolean Implements IEquatable(Of StyleBg).Equals
        Return Equals(DirectCast(other, Object))
    End Function
End Class

''' <summary>
''' Style with a background color and an alternate background color.
''' </summary>
<Configurable("Text Display Configurations"), TypeConverter(GetType(StyleTypeConverter(Of StyleBgAltBg)))>
Public Class StyleBgAltBg
    Implements IConfigurable, IEquatable(Of StyleBgAltBg)
    ''' <summary>
    ''' AlternateBackColor is not assigned here, so it keeps the Color structure's default,
    ''' Color.Empty, until it is set.
    ''' </summary>
    Public Sub New()
        BackColor = Color.White
        msConfigID = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Both arguments replace the defaults as given, so an alternate color of Color.Empty is stored
    ''' unchanged.
    ''' </summary>
    Public Sub New(ByVal poBackColor As Color, ByVal poAltBackColor As Color)
        BackColor = Color.White
        msConfigID = Guid.NewGuid().ToString()

        BackColor = poBackColor
        AlternateBackColor = poAltBackColor
    End Sub

    <PropertyConfig("Background Color", "Change the background color.")> _
    Public Property BackColor() As Color

    <PropertyConfig("Alternate Background Color", "Change the alternate background color.")> _
    Public Property AlternateBackColor() As Color

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Private msConfigID As String
    Public ReadOnly Property [ObjectName]() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property [ObjectId]() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property [Category]() As String Implements IConfigurable.Category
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
    ''' Both colors must match, and AndAlso skips the alternate-color check once the background
    ''' colors differ.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim poOther As StyleBgAltBg = TryCast(obj, StyleBgAltBg)

        If poOther IsNot Nothing Then
            If Draw.ColorEqual(poOther.BackColor, BackColor) AndAlso _
                Draw.ColorEqual(poOther.AlternateBackColor, AlternateBackColor) Then

                Return True
            End If
        End If

        Return False
    End Function

    Public Function Equals1(ByVal other As StyleBgAltBg) As Boolean Implements IEquatable(Of StyleBgAltBg).Equals
        Return Equals(DirectCast(other, Object))
    End Function
End Class

''' <summary>
''' Adds a font color to the two background colors. The font color defaults to black and the
''' background to white.
''' </summary>
<Configurable("Text Display Configurations"), TypeConverter(GetType(StyleTypeConverter(Of StyleBgAltBgFc)))>
Public Class StyleBgAltBgFc
    Implements IConfigurable, IEquatable(Of StyleBgAltBgFc)
    ''' <summary>
    ''' As in StyleBgAltBg, AlternateBackColor stays Color.Empty because nothing sets it here.
    ''' </summary>
    Public Sub New()
        BackColor = Color.White
        FontColor = Color.Black
        msConfigID = Guid.NewGuid().ToString()
    End Sub

    Public Sub New(ByVal poBackColor As Color, ByVal poAltBackColor As Color, ByVal poFontColor As Color)
        BackColor = Color.White
        FontColor = Color.Black
        msConfigID = Guid.NewGuid().ToString()

        BackColor = poBackColor
        AlternateBackColor = poAltBackColor
        FontColor = poFontColor
    End Sub

    <PropertyConfig("Background Color", "Change the background color.")> _
    Public Property BackColor() As Color

    <PropertyConfig("Alternate Background Color", "Change the alternate background color.")> _
    Public Property AlternateBackColor() As Color

    <PropertyConfig("Font Color", "Change the font color.")> _
    Public Property FontColor() As Color

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Private msConfigID As String
    Public ReadOnly Property [ObjectName]() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property [ObjectId]() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property [Category]() As String Implements IConfigurable.Category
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
    ''' Equal only when all three colors match through Draw.ColorEqual, checked in the order
    ''' background, alternate, then font.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim poOther As StyleBgAltBgFc = TryCast(obj, StyleBgAltBgFc)

        If poOther IsNot Nothing Then
            If Draw.ColorEqual(poOther.BackColor, BackColor) AndAlso _
                Draw.ColorEqual(poOther.AlternateBackColor, AlternateBackColor) AndAlso _
                Draw.ColorEqual(poOther.FontColor, FontColor) Then

                Return True
            End If
        End If

        Return False
    End Function

    Public Function Equals1(ByVal other As StyleBgAltBgFc) As Boolean Implements IEquatable(Of StyleBgAltBgFc).Equals
        Return Equals(DirectCast(other, Object))
    End Function
End Class

''' <summary>
''' The fullest style: the three colors plus font size, font style, border color and four text
''' margins.
''' </summary>
<Configurable("Text Display Configurations"), TypeConverter(GetType(StyleTypeConverter(Of StyleBgAltBgFcFszFstyBrdrMgn)))>
Public Class StyleBgAltBgFcFszFstyBrdrMgn
    Implements IConfigurable, IEquatable(Of StyleBgAltBgFcFszFstyBrdrMgn)
    ''' <summary>
    ''' Only FontColor gets a default. The other colors stay Color.Empty, FontSize and every margin
    ''' stay 0, and FontStyle stays its zero value, Regular. A FontSize of 0 lies outside the 4 to
    ''' 24 range declared for the editor.
    ''' </summary>
    Public Sub New()
        FontColor = Color.Black
        msConfigID = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Every argument is stored as given with no range checks, so a font size of 30 or a negative
    ''' margin is kept.
    ''' </summary>
    Public Sub New(ByVal poBackColor As Color, ByVal poAlternateBackColor As Color, ByVal poFontColor As Color, ByVal piFontSize As Int32, ByVal penFontStyle As FontStyle, ByVal poBorderColor As Color, ByVal piMarginTop As Int32, ByVal piMarginRight As Int32, ByVal piMarginBottom As Int32, ByVal piMarginLeft As Int32)
        FontColor = Color.Black
        msConfigID = Guid.NewGuid().ToString()

        BackColor = poBackColor
        AlternateBackColor = poAlternateBackColor
        FontColor = poFontColor
        FontSize = piFontSize
        FontStyle = penFontStyle
        BorderColor = poBorderColor
        MarginTop = piMarginTop
        MarginRight = piMarginRight
        MarginBottom = piMarginBottom
        MarginLeft = piMarginLeft
    End Sub

    <PropertyConfig("Background Color", "Change the background color.")> _
    Public Property BackColor() As Color

    <PropertyConfig("Alternate Background Color", "Change the alternate background color.")> _
    Public Property AlternateBackColor() As Color

    <PropertyConfig("Font Color", "Change the font color.")> _
    Public Property FontColor() As Color

    ''' <summary>
    ''' The limits, decimals and step describe the editor control only, and the setter accepts any
    ''' Int32.
    ''' </summary>
    <PropertyConfig("Font Size", "Change the font size.", DisplayDecimals:=0, MaxValue:=24, MinValue:=4, ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin")> _
    Public Property FontSize() As Int32

    <PropertyConfig("Font Style", "Change the font style.")> _
    Public Property FontStyle() As FontStyle

    <PropertyConfig("Border Color", "Change the border color.")> _
    Public Property BorderColor() As Color

    ''' <summary>
    ''' All four margins share the same editor range of 0 to 24 in whole steps.
    ''' </summary>
    <PropertyConfig("Text Top Margin", "Cell text top margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)> _
    Public Property MarginTop() As Int32

    <PropertyConfig("Text Right Margin", "Cell text right margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)> _
    Public Property MarginRight() As Int32

    <PropertyConfig("Text Left Margin", "Cell text left margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)> _
    Public Property MarginLeft() As Int32

    <PropertyConfig("Text Bottom Margin", "Cell text bottom margin.", DisplayDecimals:=0, MaxValue:=24, MinValue:=0, ValueIncrement:=1)> _
    Public Property MarginBottom() As Int32

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Private msConfigID As String
    Public ReadOnly Property [ObjectName]() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property [ObjectId]() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property [Category]() As String Implements IConfigurable.Category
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
    ''' Compares ten settings. Font size and style come first, then four colors through
    ''' Draw.ColorEqual, then the margins in the order top, right, bottom, left. The first mismatch
    ''' ends the chain, and Nothing or an object of another type gives False.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim poOther As StyleBgAltBgFcFszFstyBrdrMgn = TryCast(obj, StyleBgAltBgFcFszFstyBrdrMgn)

        If poOther IsNot Nothing Then
            ' FontSize and FontStyle are compared by value: a size of 12 matches 12, but Bold does
            ' not match Bold Or Italic.
            If poOther.FontSize.Equals(FontSize) AndAlso _
                poOther.FontStyle.Equals(FontStyle) AndAlso _
                Draw.ColorEqual(poOther.BackColor, BackColor) AndAlso _
                Draw.ColorEqual(poOther.AlternateBackColor, AlternateBackColor) AndAlso _
                Draw.ColorEqual(poOther.FontColor, FontColor) AndAlso _
                Draw.ColorEqual(poOther.BorderColor, BorderColor) AndAlso _
                poOther.MarginTop.Equals(MarginTop) AndAlso _
                poOther.MarginRight.Equals(MarginRight) AndAlso _
                poOther.MarginBottom.Equals(MarginBottom) AndAlso _
                poOther.MarginLeft.Equals(MarginLeft) Then

                Return True
            End If
        End If

        Return False
    End Function

    Public Function Equals1(ByVal other As StyleBgAltBgFcFszFstyBrdrMgn) As Boolean Implements IEquatable(Of StyleBgAltBgFcFszFstyBrdrMgn).Equals
        Return Equals(DirectCast(other, Object))
    End Function
End Class

''' <summary>
''' Adds a plot color to the background, alternate background and font colors. Plot and font colors
''' default to black, the background to white and the alternate background to Color.Empty.
''' </summary>
<Configurable("Text Display Configurations"), TypeConverter(GetType(StyleTypeConverter(Of StyleBgAltBgFcPc)))>
Public Class StyleBgAltBgFcPc
    Implements IConfigurable, IEquatable(Of StyleBgAltBgFcPc)
    Public Sub New()
        BackColor = Color.White
        FontColor = Color.Black
        PlotColor = Color.Black
        msConfigID = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' All four color arguments replace the defaults, and the fresh GUID is the only value not
    ''' supplied by the caller.
    ''' </summary>
    Public Sub New(ByVal poBackColor As Color, ByVal poAltBackColor As Color, ByVal poFontColor As Color, ByVal poPlotColor As Color)
        BackColor = Color.White
        FontColor = Color.Black
        PlotColor = Color.Black
        msConfigID = Guid.NewGuid().ToString()

        BackColor = poBackColor
        AlternateBackColor = poAltBackColor
        FontColor = poFontColor
        PlotColor = poPlotColor
    End Sub

    <PropertyConfig("Background Color", "Change the background color.")> _
    Public Property BackColor() As Color

    <PropertyConfig("Alternate Background Color", "Change the alternate background color.")> _
    Public Property AlternateBackColor() As Color

    <PropertyConfig("Font Color", "Change the font color.")> _
    Public Property FontColor() As Color

    <PropertyConfig("Plot Color", "Change the plot color.")> _
    Public Property PlotColor() As Color

    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Private msConfigID As String
    Public ReadOnly Property [ObjectName]() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property

    Public ReadOnly Property [ObjectId]() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property [Category]() As String Implements IConfigurable.Category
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
    ''' All four colors must match, and ObjectId, ObjectName and Category play no part in the
    ''' comparison.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim poOther As StyleBgAltBgFcPc = TryCast(obj, StyleBgAltBgFcPc)

        If poOther IsNot Nothing Then
            If Draw.ColorEqual(poOther.BackColor, BackColor) AndAlso _
                Draw.ColorEqual(poOther.AlternateBackColor, AlternateBackColor) AndAlso _
                Draw.ColorEqual(poOther.FontColor, FontColor) AndAlso _
                Draw.ColorEqual(poOther.PlotColor, PlotColor) Then

                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' The same delegation as in the other style classes, so Nothing reaches the override and gives
    ''' False.
    ''' </summary>
    Public Function Equals1(ByVal other As StyleBgAltBgFcPc) As Boolean Implements IEquatable(Of StyleBgAltBgFcPc).Equals
        Return Equals(DirectCast(other, Object))
    End Function
End Class
