' Holds the display-related user settings and exposes them to a configuration system through
' ISettings and IConfigurable. LoadSettings and SaveSettings pass the whole object to ConfigUtil,
' which restores or writes its properties against an XML node. Saving first records
' SoftwareVersion from the host. The price display choice lives in one enum field, mePriceFormat.
' The PriceFormatType, PriceFormat and PriceFormatString properties all read or set that field,
' and the enum setter also copies the choice into the host's user data.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus

<Configurable("Display Settings", "Display Settings")>
Public Class DisplaySettings
    Implements ISettings, IConfigurable

    Public ReadOnly Property Config As New ThemeConfig
    Public ReadOnly Property Styles As New ThemeStyles

    Public ReadOnly Property SheetFormats As New OptionSheet.Config.Formats.SheetFormatsConfig
    Public ReadOnly Property OptionsGlobalHeatMap As New Options.GlobalConfig.HeatMap

    Private mePriceFormat As PriceFormatType = PriceFormatType.PriceFormat0P
    Private moImageBackStyle As ImageBackgroundStyle = ImageBackgroundStyle.Stretched

    Property ImageBackStyle As ImageBackgroundStyle
        Get
            Return moImageBackStyle
        End Get
        Set(value As ImageBackgroundStyle)
            moImageBackStyle = value
        End Set
    End Property

    <DefaultValue("")>
    <PropertyConfig("The version at the time of the last save.", "", CustomGroup:="General")>
    Property SoftwareVersion() As String = "0.0.0.0"

    <DefaultValue(GetType(PriceFormatType), "0")>
    <PropertyConfig("Price Format", "<h4>Price Format</h4><hr><p>Whether or not to display cents.</p>", CustomGroup:="Prices", Restorable:=False)>
    Public Property PriceFormatType() As PriceFormatType
        Get
            Return mePriceFormat
        End Get
        Set(ByVal value As PriceFormatType)
            ' An undefined value, for example an out-of-range integer cast to the enum, is not
            ' stored; it falls back to PriceFormat0P.
            If [Enum].IsDefined(GetType(PriceFormatType), value) Then
                mePriceFormat = value
            Else
                mePriceFormat = PriceFormatType.PriceFormat0P
            End If
            ' This runs for both accepted and fallback values, so host user data matches the
            ' stored field after every set through this property.
            GlobalCore.Host.UserData.PriceFormatType = mePriceFormat
        End Set
    End Property

    <DefaultValue("#,###,##0")>
    <PropertyConfigAttribute("Price Format Value", "", CustomGroup:="Display")>
    Public Property PriceFormat() As String 'save value to config file
        Get
            ' This is the raw pattern written to the config file, picked by using the enum's
            ' integer value as the array index.
            Return moPriceSaveFormats(CInt(mePriceFormat))
        End Get
        Set(ByVal value As String)
            ' Only an exact match with the two-decimal pattern selects PriceFormat2. Any other
            ' string, including an empty one, maps to PriceFormat0P. Unlike the enum setter, this
            ' path does not update host user data.
            If Me.moPriceSaveFormats(CInt(PriceFormatType.PriceFormat2)) = value Then
                mePriceFormat = PriceFormatType.PriceFormat2
            Else
                mePriceFormat = PriceFormatType.PriceFormat0P
            End If
        End Set
    End Property

    Public ReadOnly Property PriceFormatString() As String
        Get
            ' The enum's integer is clamped to 0..1, so a value of 3 uses index 1 (two decimals)
            ' and a negative value uses index 0.
            Dim iIndex As Integer = Math.Max(Math.Min(CInt(Me.PriceFormatType), 1), 0)
            Return moPriceFormats(iIndex)
        End Get
    End Property

    ''' <summary>
    ''' These are composite format strings for String.Format, paired index by index with the raw
    ''' patterns in moPriceSaveFormats.
    ''' </summary>
    Private moPriceFormats() As String = {"{0:#,###,##0}", "{0:#,###,##0.00}"}
    Private moPriceSaveFormats() As String = {"#,###,##0", "#,###,##0.00"}

    <DefaultValue(20)>
    Property TickerScrollInterval() As Integer = 20

    <DefaultValue(1)>
    Property TickerScrollMovement() As Integer = 1

    <DefaultValue(CInt(5000))>
    Property NotificationTime() As Integer = 5000



    ''' <summary>
    ''' A new GUID is generated per instance, so ObjectId differs each time the class is
    ''' constructed.
    ''' </summary>
    Private mConfigID As String = Guid.NewGuid.ToString


    Public Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        ConfigUtil.RestoreConfigSettings(Me, poNode, False, ConfigContext.Default)
    End Sub

    Public Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        SoftwareVersion = GlobalCore.Host.Settings.Version 'to show when config was last saved with at least this version
        ConfigUtil.SaveConfigSettings(Me, poNode, False, False, ConfigContext.Default, New DisplayThemeDefaultValueFilter(Config.ThemeName), True)
    End Sub

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        'Each tab should specify the properties it is interested in
        Dim blnOK As Boolean = False
        ' Only the names listed here return True; any other name falls through and returns False.
        Select Case propertyname
            Case "Theme",
                 "PriceFormat",
                 "GridFont",
                 "TFB",
                 "GFB",
                 "SoftwareVersion"
                blnOK = True


        End Select
        Return blnOK
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' Every property is reported as enabled, whatever its name.
        Return True
    End Function

    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Display"
        End Get
    End Property

End Class
