' Bundles one volatility profile's six setting objects, built once in the constructor, and
' implements IModelSettings with them. Load, save and reset each pass every object, plus the skew
' settings' Increments, to ConfigUtil in a fixed sequence against the same XML node. Each sequence
' sits inside one Try, so an exception is traced and ends that sequence early. TryGetFromObj lets
' a caller that holds an untyped object get the bundle back.
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionSheet.Config

Namespace OptionSheet.Config
<Configurable("Profile", "User configurable settings.")> Friend Class ProfileConfig
    Implements IModelSettings

    Private moProfile As VolatilityProfileBase
    Private moGeneralConfig As ProfileGeneralConfig
    Private moFuturesConfig As ProfileFuturesConfig
    Private moAdvConfig As ProfileAdvancedConfig
    Private moSkewConfig As VolatilitySkewConfig
    Private moHeatMapConfig As ProfileHeatMapConfig
    Private moClickTradingConfig As ProfileClickTradingConfig


    ''' <summary>
    ''' Only the general and advanced sections receive the profile. The other four are built without
    ''' it.
    ''' </summary>
    Public Sub New(profile As VolatilityProfileBase)

        ' Rejects Nothing before any section is built, so a ProfileConfig that exists always has
        ' all six sections.
        If profile Is Nothing Then Throw New Exception("ModelConfig::New() Profile can not be nothing.")

        moProfile = profile

        moGeneralConfig = New ProfileGeneralConfig(moProfile)
        moFuturesConfig = New ProfileFuturesConfig
        moAdvConfig = New ProfileAdvancedConfig(moProfile)
        moSkewConfig = New VolatilitySkewConfig
        moHeatMapConfig = New ProfileHeatMapConfig
        moClickTradingConfig = New ProfileClickTradingConfig
    End Sub

    ''' <summary>
    ''' The backing fields are private and assigned only in New, so the same section instances last
    ''' for the object's lifetime. References that callers keep stay valid across load and reset.
    ''' </summary>
    Public ReadOnly Property General As ProfileGeneralConfig
        Get
            Return moGeneralConfig
        End Get
    End Property

    Public ReadOnly Property FuturesConfig As ProfileFuturesConfig
        Get
            Return moFuturesConfig
        End Get
    End Property

    Public ReadOnly Property AdvConfig As ProfileAdvancedConfig
        Get
            Return moAdvConfig
        End Get
    End Property

    Public ReadOnly Property SkewConfig As VolatilitySkewConfig
        Get
            Return moSkewConfig
        End Get
    End Property

    Public ReadOnly Property HeatMapConfig As ProfileHeatMapConfig
        Get
            Return moHeatMapConfig
        End Get
    End Property

    Public ReadOnly Property ClickTradingConfig As ProfileClickTradingConfig
        Get
            Return moClickTradingConfig
        End Get
    End Property

    Public Sub LoadSettings(poNode As XmlNode) Implements IModelSettings.LoadSettings
        Try

            ' Nothing is checked for poNode here. If any restore call throws, the catch traces it
            ' and the sections after it keep their current values. For example, a failure while
            ' restoring SkewConfig leaves HeatMapConfig, ClickTradingConfig and FuturesConfig
            ' unchanged.
            ConfigUtil.RestoreConfigSettings(General, poNode, False, ConfigContext.Default)
            ConfigUtil.RestoreConfigSettings(AdvConfig, poNode, False, ConfigContext.Default)
            ConfigUtil.RestoreConfigSettings(SkewConfig, poNode, False, ConfigContext.Default)
            ' Increments is restored as a config object of its own from the same node, separately
            ' from SkewConfig itself.
            ConfigUtil.RestoreConfigSettings(SkewConfig.Increments, poNode, False, ConfigContext.Default)
            ConfigUtil.RestoreConfigSettings(HeatMapConfig, poNode, False, ConfigContext.Default)
            ConfigUtil.RestoreConfigSettings(ClickTradingConfig, poNode, False, ConfigContext.Default)
            ConfigUtil.RestoreConfigSettings(FuturesConfig, poNode, False, ConfigContext.Default)


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub SaveSettings(poNode As XmlNode) Implements IModelSettings.SaveSettings
        Try
            ' With no node, the method returns before writing anything.
            If poNode Is Nothing Then Exit Sub

            ConfigUtil.SaveConfigSettings(General, poNode, False, False, ConfigContext.Default, True)
            ConfigUtil.SaveConfigSettings(AdvConfig, poNode, False, False, ConfigContext.Default, True)
            ' SkewConfig is the only call that passes False as the last argument. Every other save
            ' passes True.
            ConfigUtil.SaveConfigSettings(SkewConfig, poNode, False, False, ConfigContext.Default, False)
            ConfigUtil.SaveConfigSettings(SkewConfig.Increments, poNode, False, False, ConfigContext.Default, True)
            ConfigUtil.SaveConfigSettings(HeatMapConfig, poNode, False, False, ConfigContext.Default, True)
            ConfigUtil.SaveConfigSettings(ClickTradingConfig, poNode, False, False, ConfigContext.Default, True)
            ConfigUtil.SaveConfigSettings(FuturesConfig, poNode, False, False, ConfigContext.Default, True)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub SetToDefaultSettings() Implements IModelSettings.SetToDefaultSettings
        Try

            ' Resets this object first, then each section, in the same order as load and save.
            ConfigUtil.ResetConfigDefaults(Me)

            ConfigUtil.ResetConfigDefaults(General)
            ConfigUtil.ResetConfigDefaults(AdvConfig)
            ConfigUtil.ResetConfigDefaults(SkewConfig)
            ConfigUtil.ResetConfigDefaults(SkewConfig.Increments)
            ConfigUtil.ResetConfigDefaults(HeatMapConfig)
            ConfigUtil.ResetConfigDefaults(ClickTradingConfig)
            ConfigUtil.ResetConfigDefaults(FuturesConfig)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True and assigns value only when obj is a ProfileConfig. Otherwise the caller's
    ''' variable keeps whatever it held before. For example, passing a String returns False and
    ''' leaves value untouched.
    ''' </summary>
    Public Shared Function TryGetFromObj(obj As Object, ByRef value As ProfileConfig) As Boolean
        Dim tbled As Boolean = False, res As ProfileConfig = Nothing

        If obj IsNot Nothing Then
            ' TryCast yields Nothing instead of throwing when obj is of another type.
            res = TryCast(obj, ProfileConfig)
            If res IsNot Nothing Then
                tbled = True
                value = res
            End If
        End If

        Return tbled
    End Function
End Class
End Namespace
