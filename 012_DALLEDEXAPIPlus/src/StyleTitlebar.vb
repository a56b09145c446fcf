' Holds three title bar colors and makes them editable through the IConfigurable contract and a
' string-based TypeConverter. Equality compares the colors through Draw.ColorEqual and ignores the
' per-instance ObjectId. StyleTypeConverter creates a new T and fills its public properties from a
' comma-separated name=value string, using reflection.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports DALLEDEX.T4Grid.Configuration

<Configurable("Text Display Configurations")>
<TypeConverter(GetType(StyleTypeConverter(Of StyleTitlebar)))>
Public Class StyleTitlebar
    Implements IConfigurable, IEquatable(Of StyleTitlebar)

    ''' <summary>
    ''' This leaves all three colors empty, so IsEmpty is True. The parameterless form also
    ''' satisfies the New constraint that StyleTypeConverter needs.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal poBackColor As Color, ByVal poFontColor As Color, poBorderColor As Color)
        MyBase.New()

        BackColor = poBackColor
        FontColor = poFontColor
        BorderColor = poBorderColor

    End Sub


    <PropertyConfig("Background Color", "Change the background color.")>
    <DefaultValue(GetType(Color), "")>
    Public Property BackColor As Color = Color.Empty

    <PropertyConfig("Font Color", "Change the font color.")>
    Public Property FontColor As Color = Color.Empty

    <PropertyConfig("Border Color", "Change the border color.")>
    Public Property BorderColor As Color = Color.Empty

    ''' <summary>
    ''' True only when no color is set; any single assigned color makes it False.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return (BackColor.IsEmpty AndAlso FontColor.IsEmpty AndAlso BorderColor.IsEmpty)
    End Function

    ''' <summary>
    ''' Returns a fixed prompt whatever the colors are, so the text does not describe the style's
    ''' values.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Click to edit..."
    End Function

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display Style"
        End Get
    End Property


    ''' <summary>
    ''' A new GUID is created for each instance, so two styles with equal colors still report
    ''' different ids.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid.ToString
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property


    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Style"
        End Get
    End Property

    ''' <summary>
    ''' No property is hidden and every property stays enabled, whatever name is passed.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Nothing, or an object of any other type, gives False; otherwise all three colors must
    ''' compare equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim oFonce As StyleTitlebar = TryCast(obj, StyleTitlebar)
        If ((oFonce IsNot Nothing) AndAlso Draw.ColorEqual(oFonce.BackColor, BackColor) AndAlso _
            Draw.ColorEqual(oFonce.FontColor, FontColor) AndAlso Draw.ColorEqual(oFonce.BorderColor, BorderColor)) Then
            Return True
        End If

        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The same text Draw.ColorEqual compares, so equal styles hash alike.
        Return (ColorTranslator.ToHtml(BackColor) & ColorTranslator.ToHtml(FontColor) & ColorTranslator.ToHtml(BorderColor)).GetHashCode()
    End Function

    ''' <summary>
    ''' This routes through Equals(Object), so typed comparison follows the same rule, including
    ''' False for Nothing.
    ''' </summary>
    Function Equals1(ByVal other As StyleTitlebar) As Boolean Implements IEquatable(Of StyleTitlebar).Equals
        Return Equals(CType(other, Object))
    End Function
End Class

Public Class StyleTypeConverter(Of T As New)
    Inherits TypeConverter

    ''' <summary>
    ''' A value that is Nothing or not a string still produces a new default T with empty colors.
    ''' </summary>
    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Dim result As T = New T

        If ((value IsNot Nothing) AndAlso (TypeOf value Is String)) Then
            SetProperties(result, DirectCast(value, String))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Example: "BackColor = Red, FontColor=White" splits into two items whose trimmed names and
    ''' values are applied in order. "Border" without "=", or "A=B=C", does not give exactly two
    ''' parts and is skipped.
    ''' </summary>
    Public Shared Sub SetProperties(ByVal poValue As Object, ByVal psSpec As String)
        Try
            Dim loItems() As String = Split(psSpec, ",")
            If (loItems.Length > 0) Then
                For Each lsItem As String In loItems
                    Dim loPair() As String = Split(lsItem, "=")

                    If (loPair.Length = 2) Then
                        loPair(0) = loPair(0).Trim
                        loPair(1) = loPair(1).Trim

                        ' Each item has its own handler, so one failing property does not stop the
                        ' rest from being applied.
                        Try
                            ' GetProperty matches public properties by exact, case-sensitive name;
                            ' an unknown name is logged and skipped.
                            Dim poInfo As Reflection.PropertyInfo = poValue.GetType.GetProperty(loPair(0).Trim)
                            If (poInfo IsNot Nothing) Then
                                Dim loVal As Object = DALLEDEX.T4Grid.Configuration.XmlUtil.DecodeXmlValue(poInfo.PropertyType, loPair(1))
                                ' When decoding yields Nothing, the property keeps its current
                                ' value and the failure is traced.
                                If (loVal IsNot Nothing) Then
                                    poInfo.SetValue(poValue, loVal)
                                Else
                                    Tracing.ErrorTrace("StyleTypeConverter.SetProperties(), Failed to decode '{0}' into a value of type '{1}' for property '{2}.{3}'", loPair(1), poInfo.PropertyType.Name, poValue.GetType.Name, poInfo.Name)
                                End If
                            Else
                                Tracing.ErrorTrace("StyleTypeConverter.SetProperties(), Property '{0}' does not exist on type '{1}'", loPair(0), poValue.GetType.Name)
                            End If
                        Catch ex As Exception
                            Trace.WriteLineIf(modTrace.goSwitchTrace.TraceError, String.Format("DisplayStyleTypeConverter::SetProperties Error:{0}", ex.ToString))
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLineIf(modTrace.goSwitchTrace.TraceError, String.Format("DisplayStyleTypeConverter::SetProperties Error:{0}", ex.ToString))
        End Try
    End Sub
End Class
