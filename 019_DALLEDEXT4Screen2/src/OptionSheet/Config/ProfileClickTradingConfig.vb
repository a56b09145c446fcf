' Holds one profile's click trading settings in plain fields and exposes them through properties.
' Each property's PropertyConfig, DefaultValue and SeriesChange attributes give the configuration
' framework its label, help text, group, range and default. Each public default constant feeds
' both a field initializer and a DefaultValue attribute, so one edit changes both places. The
' IConfigurable members supply a fixed name and category, a per-instance id, and per-property
' enable and filter answers. ProfileConfig builds one instance per profile and hands it to
' ConfigUtil for load, save and reset.
Imports System.ComponentModel
Imports DALLEDEX.T4Screen2.ModelManagement
Imports DALLEDEX.T4Grid.Configuration
Namespace OptionSheet.Config
<Configurable("Profile Click Trading", "User configurable settings.")> Friend Class ProfileClickTradingConfig
    Implements IConfigurable

    'User Configurable Options
    Public Const ClickTradingDefault As Boolean = False
    Public Const ViewOnlyDefault As Boolean = False
    Public Const ClickTradingQuantitiesEnabledDefault As Boolean = False
    Public Const UseProfilePricePromptLevelsDefault As Boolean = False
    ''' <summary>
    ''' Price prompt levels default to 4 for both options and futures, while quantities default to
    ''' 0. These are Const values, so the compiler copies them into the field initializers and
    ''' attribute arguments that use them.
    ''' </summary>
    Public Const ProfileOptionPricePromptLevelsDefault As Integer = 4
    Public Const ProfileFuturePricePromptLevelsDefault As Integer = 4
    Public Const ProfileOptionQuantityDefault As Integer = 0
    Public Const ProfileFutureQuantityDefault As Integer = 0

    ''' <summary>
    ''' Because every field starts from its constant, a newly built instance already holds the
    ''' defaults without a reset call.
    ''' </summary>
    Private mblnClickTrading As Boolean = ClickTradingDefault
    Private mblnViewOnly As Boolean = ViewOnlyDefault
    Private mblnClickTradingQuantitiesEnabled As Boolean = ClickTradingQuantitiesEnabledDefault
    Private mintProfileOptionQuantity As Integer = ProfileOptionQuantityDefault
    Private mintProfileFutureQuantity As Integer = ProfileFutureQuantityDefault
    Private mblnUseProfilePricePromptLevels As Boolean = UseProfilePricePromptLevelsDefault
    Private mintProfileOptionPricePromptLevels As Integer = ProfileOptionPricePromptLevelsDefault
    Private mintProfileFuturePricePromptLevels As Integer = ProfileFuturePricePromptLevelsDefault

    ''' <summary>
    ''' A fresh Guid is made for each instance and is not stored here, so ObjectId differs between
    ''' instances and between runs.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            ' The name is a fixed literal, not taken from the class name, so renaming the class
            ' leaves it unchanged.
            Return "VolatilityClickTradingConfig"
        End Get
    End Property

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            ' Every instance reports the same category.
            Return "Advanced"
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so Visual Basic returns the Boolean default False for every property
    ''' name.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty

    End Function

    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' Returns True for any name, whatever the other settings hold. For example, the quantity
        ' fields stay editable even while ClickTradingQuantitiesEnabled is False.
        Return True
    End Function

    ''' <summary>
    ''' Every property in this class carries the same SeriesChange value, so a change to any of them
    ''' is tagged with the same change kind.
    ''' </summary>
    <PropertyConfig("View Only", "<h4>VIEW ONLY</h4><hr>Whether this month is view only or click tradable.",
                    CustomGroup:="Click Trading"),
     DefaultValue(ViewOnlyDefault),
     SeriesChange(modOptions.SeriesChange.ClickTrading)> ' MAT-388
    Public Property ViewOnly As Boolean
        Get
            Return mblnViewOnly
        End Get
        Set(value As Boolean)
            mblnViewOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The label "Enabled" is also used by UseProfilePricePromptLevels, and "Options" and "Futures"
    ''' also appear twice. The CustomGroup value is what tells each pair apart in the settings view.
    ''' </summary>
    <PropertyConfig("Enabled", "<h4>ENABLE THIS MONTH'S DEFAULT QUANTITIES</h4><hr>Use click trading quantities associated with this month instead of the global quantities. " &
                              "<ul><li>" &
                              "  <ul>" &
                              "<li>Global click trading settings are found on the main window's properties button under click trading.</li>" &
                              "</ul>" &
                              " .</li>" &
                              "</ul>.",
                    CustomGroup:="Click Trading Quantities"),
     DefaultValue(ClickTradingQuantitiesEnabledDefault),
     SeriesChange(modOptions.SeriesChange.ClickTrading)> ' MAT-388
    Public Property ClickTradingQuantitiesEnabled As Boolean
        Get
            Return mblnClickTradingQuantitiesEnabled
        End Get
        Set(value As Boolean)
            mblnClickTradingQuantitiesEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' MinValue, MaxValue and ValueIncrement are only metadata for the editor. The setter below
    ''' does not check them.
    ''' </summary>
    <PropertyConfig("Options", "<h4>THIS MONTH'S OPTION DEFAULT QUANTITY</h4><hr>Option's default quantity for this month. " &
                               "  " &
                               "<ul>" &
                               "<li>Global click trading settings are found on the main window's properties button under click trading.</li>" &
                               "</ul>" &
                               " ",
                    MaxValue:=5000, MinValue:=0, ValueIncrement:=1,
                    CustomGroup:="Click Trading Quantities"),
     DefaultValue(ProfileOptionQuantityDefault),
     SeriesChange(modOptions.SeriesChange.ClickTrading)> ' MAT-388
    Public Property ProfileOptionQuantity As Integer
        Get
            Return mintProfileOptionQuantity
        End Get
        Set(value As Integer)
            ' Any Integer is stored as given, so a value such as -1 or 9000 assigned from code is
            ' kept unchanged.
            mintProfileOptionQuantity = value
        End Set
    End Property

    <PropertyConfig("Futures", "<h4>THIS MONTH'S FUTURE DEFAULT QUANTITY</h4><hr>Future's default quantity for this month. " &
                               "<ul><li>" &
                               "  <ul>" &
                               "<li>Global click trading settings are found on the main window's properties button under click trading.</li>" &
                               "</ul>" &
                               " .</li>" &
                               "</ul>",
                    MaxValue:=5000, MinValue:=0, ValueIncrement:=1,
                    CustomGroup:="Click Trading Quantities"),
     DefaultValue(ProfileFutureQuantityDefault),
     SeriesChange(modOptions.SeriesChange.ClickTrading)> ' MAT-388
    Public Property ProfileFutureQuantity As Integer
        Get
            Return mintProfileFutureQuantity
        End Get
        Set(value As Integer)
            ' Like the option quantity, this accepts any Integer without clamping to the 0 to 5000
            ' range declared above.
            mintProfileFutureQuantity = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the two level counts below are stored independently, and changing the flag
    ''' does not touch the counts.
    ''' </summary>
    <PropertyConfig("Enabled", "<h4>ENABLE THIS MONTH'S PRICE PROMPT LEVELS</h4><hr>The number of visible price levels for the price prompt for this month instead of the global number of levels for the price prompt. " &
                               "<ul><li>" &
                               "  <ul>" &
                               "<li>Global click trading settings are found on the main window's properties button under click trading.</li>" &
                               "</ul>" &
                               " .</li>" &
                               "</ul>",
                    CustomGroup:="Price Prompt Levels"),
     DefaultValue(UseProfilePricePromptLevelsDefault),
     SeriesChange(modOptions.SeriesChange.ClickTrading)> ' MAT-388
    Public Property UseProfilePricePromptLevels As Boolean
        Get
            Return mblnUseProfilePricePromptLevels
        End Get
        Set(value As Boolean)
            mblnUseProfilePricePromptLevels = value
        End Set
    End Property


    ''' <summary>
    ''' MinValue 0 lets the editor offer zero levels, below the default of 4.
    ''' </summary>
    <PropertyConfig("Options", "<h4>THIS MONTH'S OPTIONS PRICE LEVELS</h4><hr>The number of visible price levels for options price prompt order entry.  " &
                               "<ul><li>" &
                               "  <ul>" &
                               "<li>Global click trading settings are found on the main window's properties button under click trading.</li>" &
                               "</ul>" &
                               " .</li>" &
                               "</ul>",
                    MaxValue:=5000, MinValue:=0, ValueIncrement:=1,
                    CustomGroup:="Price Prompt Levels"),
     DefaultValue(ProfileOptionPricePromptLevelsDefault),
     SeriesChange(modOptions.SeriesChange.ClickTrading)> ' MAT-388
    Public Property ProfileOptionPricePromptLevels As Integer
        Get
            Return mintProfileOptionPricePromptLevels
        End Get
        Set(value As Integer)
            ' Stored without range checks, like the other setters here.
            mintProfileOptionPricePromptLevels = value
        End Set
    End Property

    <PropertyConfig("Futures", "<h4>THIS MONTH'S FUTURES PRICE LEVELS</h4><hr>The number of visible price levels for futures price prompt order entry.  " &
                               " <ul>" &
                               "<li>Global click trading settings are found on the main window's properties button under click trading.</li>" &
                               "</ul>",
                    MaxValue:=5000, MinValue:=0, ValueIncrement:=1,
                    CustomGroup:="Price Prompt Levels"),
     DefaultValue(ProfileFuturePricePromptLevelsDefault),
     SeriesChange(modOptions.SeriesChange.ClickTrading)> ' MAT-388
    Public Property ProfileFuturePricePromptLevels As Integer
        Get
            ' A value set here is kept whether or not UseProfilePricePromptLevels is True.
            Return mintProfileFuturePricePromptLevels
        End Get
        Set(value As Integer)
            mintProfileFuturePricePromptLevels = value
        End Set
    End Property
End Class
End Namespace
