' Holds one profile's static futures settings: the number of ticks used to move the static
' futures, and an optional per-month count of static futures price levels. These are exposed
' through attributed properties for the configuration framework. The defaults are written twice,
' once as field initializers and once as literal DefaultValue arguments, so changing one requires
' changing the other to match. The IConfigurable members give a fixed name, the "Futures"
' category, a per-instance id, and fixed filter and enable answers.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.ModelManagement

Namespace OptionSheet.Config
<Configurable("Profile Futures", "User configurable settings.")> Friend Class ProfileFuturesConfig
    Implements IConfigurable

    Private mintProfileCurrentFuturesTie As Integer = 1
    Private mintProfileCurrentFutures As Integer = 1
    Private mintProfileFuturesIncrement As Integer = 1
    Private mblnProfileStaticFuturesPricePromptLevelsEnabled As Boolean = False
    ''' <summary>
    ''' The starting value 3 must match DefaultValue(3) on the property below.
    ''' </summary>
    Private mintProfileStaticFuturesPricePromptLevels As Integer = 3      'MAT-544
    Private menProfileDisableFuturesType As DiasableFuturesFeedType = DiasableFuturesFeedType.Undefined
    Private mblnProfileStaticFuturesModeEnabled As Boolean = False
    ''' <summary>
    ''' Nullable, so Nothing stands for no value held rather than zero.
    ''' </summary>
    Private mdblProfileStaticFuturesPriceCash As Double? = Nothing

    '->Futures
    <PropertyConfig("Futures Increment", "<h4>NUMBER OF FUTURES INCREMENT</h4><hr> Set the number of ticks to move the static futues for this month.",
                 MinValue:=1, MaxValue:=5000, ValueIncrement:=1, CustomGroup:="Settings"),
    DefaultValue(1), SeriesChange(modOptions.SeriesChange.Futures)>
    Public Property ProfileFuturesIncrement As Integer
        Get
            Return mintProfileFuturesIncrement
        End Get
        Set(value As Integer)
            ' MinValue 1 is only editor metadata. A 0 or negative value assigned from code is
            ' stored unchanged.
            mintProfileFuturesIncrement = value
        End Set
    End Property

    ''' <summary>
    ''' The enabled flag and the level count are stored separately. IsEnabled does not tie the count
    ''' to this flag.
    ''' </summary>
    <PropertyConfig("Enabled", "<h4>ENABLE THIS MONTH'S STATIC FUTURE'S PRICE PROMPT LEVELS</h4><hr>Use this month's static futures levels instead of the global static futures levels. " &
                               " <ul>" &
                               "<li>Global click trading settings are found on the main window's properties button under click trading.</li>" &
                               "</ul>",
                    CustomGroup:="Static Futures Levels"),
     DefaultValue(False), SeriesChange(modOptions.SeriesChange.Futures)>
    Public Property ProfileStaticFuturesPricePromptLevelsEnabled As Boolean
        Get
            Return mblnProfileStaticFuturesPricePromptLevelsEnabled
        End Get
        Set(value As Boolean)
            mblnProfileStaticFuturesPricePromptLevelsEnabled = value
        End Set
    End Property

    'MAT-544  Begin
    <PropertyConfig("Futures Levels", "<h4>NUMBER OF STATIC FUTURES LEVELS</h4><hr> Set the number of visible price levels for the static futures pop out form.",
                 MinValue:=1, MaxValue:=5000, ValueIncrement:=1,
                 CustomGroup:="Static Futures Levels"),
    DefaultValue(3), SeriesChange(modOptions.SeriesChange.Futures)>
    Public Property ProfileStaticFuturesPricePromptLevels As Integer
        Get
            Return mintProfileStaticFuturesPricePromptLevels
        End Get
        Set(value As Integer)
            ' Accepts any Integer, and the 1 to 5000 range from the attribute is not enforced
            ' here.
            mintProfileStaticFuturesPricePromptLevels = value
        End Set
    End Property
    'MAT-544  End

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            ' Every instance reports the same category.
            Return "Futures"
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so Visual Basic returns False for every property name.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty

    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' Returns True for any name, so no setting here is disabled because of another's value.
        Return True
    End Function

    ''' <summary>
    ''' A new Guid is made for each instance, so the id is not stable across runs.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            ' A fixed literal that does not follow the class name.
            Return "VolatilityProfileFuturesConfig"
        End Get
    End Property
End Class
End Namespace
