' Holds three account board options for the configuration UI and XML persistence: a change-account
' click flag, a risk warning fade flag, and how many extra decimal places average prices show. As
' in the other settings classes, the instance exposes a per-instance GUID id, a fixed name and
' category, no filtered properties and every property enabled. Each option maps to a short
' attribute: "RCCA", "RWF" and "APP". Saving writes only values that differ from their defaults,
' and loading supplies those same defaults. A minimal node therefore round-trips to the default
' state.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings
''' <summary>
''' class AccountBoardSettings
''' </summary>
<Configurable("Account Board Settings")> _
Public Class AccountBoardSettings
    Implements APIPlus.ISettings
    Implements IConfigurable

    ''' <summary>
    ''' New instance
    ''' </summary>
    Public Sub New()
        mConfigID = Guid.NewGuid.ToString()
    End Sub

    ''' <summary>
    ''' Generated fresh per instance and not persisted, so reloaded settings get a new id.
    ''' </summary>
    Private mConfigID As String

    ''' <summary>
    ''' ObjectId() implements IConfigurable
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property ObjectId() As String Implements T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    ''' <summary>
    ''' ObjectName() implements IConfigurable
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property ObjectName() As String Implements T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "Account Board"
        End Get
    End Property

    ''' <summary>
    ''' Category() implements IConfigurable
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property Category() As String Implements T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Windows.Account Board"
        End Get
    End Property

    ''' <summary>
    ''' FilterProperty() implements IConfigurable
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.FilterProperty
        ' False keeps every property of this class visible in the configuration view.
        Return False
    End Function

    ''' <summary>
    ''' IsEnabled() implements IConfigurable()
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' RightClickChangeAccount
    ''' </summary>
    <PropertyConfig("Single Click Change Account", "Bid color.")> _
    Public Property RightClickChangeAccount As Boolean = False

    ''' <summary>
    ''' RiskWarningFade
    ''' </summary>
    <PropertyConfig("Risk Warning Fade", "Risk warning fade.")> _
    Public Property RiskWarningFade As Boolean = False

    ''' <summary>
    ''' AveragePricePrecision
    ''' </summary>
    <PropertyConfig("Average Price Precision", "Average Price Precision. This is the number of additional decimal places to show on an average price.")> _
    Public Property AveragePricePrecision As Integer = 0

    ''' <summary>
    ''' LoadSettings
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        RightClickChangeAccount = GetAttribute(poNode, "RCCA", False)
        RiskWarningFade = GetAttribute(poNode, "RWF", False)
        ' A missing "APP" attribute yields 0, meaning no additional decimal places; a stored 2
        ' would add two places beyond the price's normal precision.
        AveragePricePrecision = GetAttribute(poNode, "APP", 0)
    End Sub

    ''' <summary>
    ''' SaveSettings
    ''' </summary>
    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        ' Both Boolean flags are written only when True; the False default is restored in
        ' LoadSettings when the attribute is absent.
        If RightClickChangeAccount Then SaveAttribute(poNode, "RCCA", RightClickChangeAccount)
        If RiskWarningFade Then SaveAttribute(poNode, "RWF", RiskWarningFade)
        ' Any nonzero value, negative included, is written; 0 is omitted and comes back as 0
        ' through the LoadSettings default.
        If AveragePricePrecision <> 0 Then SaveAttribute(poNode, "APP", AveragePricePrecision)
    End Sub

End Class
End Namespace
