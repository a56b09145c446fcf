' Holds per-underlying strike filtering settings for an option sheet and exposes them to a
' configuration editor through IConfigurable and property attributes. The strike bounds are stored
' as decimals and handed out as Price values. The multiple whitelist is stored both as parsed
' Price values and as a cleaned comma string, with parsing done in its setter. The underlying
' contract is resolved from market data by exchange and contract ID, lazily when it was not yet
' available at construction, and it supplies the editor category. CopyFrom moves settings between
' instances through the same setters, so the whitelist is reparsed.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus

Namespace OptionSheet.Config
''' <summary>
''' Option Sheet filtering configs per underlying contract
''' </summary>
<ConfigurableAttribute("Filtering Configurations")>
Public Class FilteringConfig
    Implements IConfigurable

    Private moUnderlyingContract As Contract
    Private msExchangeID As String
    Private msContractID As String
    ''' <summary>
    ''' The bounds start very wide, so a config built from a contract or from IDs accepts a broad
    ''' strike range until they are set.
    ''' </summary>
    Private mdecHighStrike As Decimal = 999999999
    Private mdecLowStrike As Decimal = -999999999
    Private msStrikeMultipleWhitelist As String
    Private _IsUserHighStrike As Boolean = False
    Private _IsUserLowStrike As Boolean = False
    ''' <summary>
    ''' Parsed whitelist. It stays Nothing under the contract and ID constructors until the
    ''' whitelist setter stores a list, so readers must allow for Nothing.
    ''' </summary>
    Private moStrikeFilter As List(Of Price)
    Private mConfigId As Guid = Guid.NewGuid()

    ''' <summary>
    ''' The contract must not be Nothing, because its IDs are read immediately.
    ''' </summary>
    Sub New(ByVal poUnderlingContract As Contract)
        moUnderlyingContract = poUnderlingContract
        msExchangeID = moUnderlyingContract.ExchangeID
        msContractID = moUnderlyingContract.ContractID
    End Sub

    Sub New(ByVal sExchangeID As String, ByVal sContractID As String)
        msExchangeID = sExchangeID
        msContractID = sContractID
        'the CICS can come over after the Configs, some Configs may have ID BEFORE security info it is imported
        moUnderlyingContract = GlobalCore.Host.MarketData.GetContract(sExchangeID, sContractID)
    End Sub

    ''' <summary>
    ''' Blank Constructor used in classes that use FilteringConfigs as Filter (Strike Price Filter)
    ''' </summary>
    Public Sub New()
        msExchangeID = String.Empty
        msContractID = String.Empty
        moUnderlyingContract = Nothing
        ' Replaces the wide defaults with Price(0) values assigned through Price's conversion to
        ' Decimal, so a blank filter starts with both bounds at that price.
        mdecHighStrike = New Price(0)
        mdecLowStrike = New Price(0)
        moStrikeFilter = New List(Of Price)
        msStrikeMultipleWhitelist = String.Empty
    End Sub


    <PropertyConfig("Underlying Contract ExchangeID", "ExchangeID for underlying contract ")>
    Public Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get

        Set(ByVal value As String)
            msExchangeID = value
        End Set
    End Property


    <PropertyConfig("Underlying Contract ExchangeID", "ExchangeID for underlying contract ")>
    Public Property ContractID() As String
        Get
            Return msContractID
        End Get

        Set(ByVal value As String)
            msContractID = value
        End Set
    End Property

    <PropertyConfig("High Strike", "Highest strike to display on this option sheet with this group's underlying underlying ", CustomGroup:="Strike Filter", CustomEditor:="CommitOnlyNumSpin")>
    Public Property HighStrike() As Decimal
        Get
            Return mdecHighStrike
        End Get

        Set(ByVal value As Decimal)
            If mdecHighStrike <> value Then
                mdecHighStrike = value
            End If
        End Set
    End Property

    <PropertyConfig("Low Strike", "Lowest strike to display on this option sheet with this group's underlying underlying ", CustomGroup:="Strike Filter", CustomEditor:="CommitOnlyNumSpin")>
    Public Property LowStrike() As Decimal
        Get
            Return mdecLowStrike
        End Get

        Set(ByVal value As Decimal)
            If mdecLowStrike <> value Then
                mdecLowStrike = value
            End If
        End Set
    End Property

    <PropertyConfig("Strike Multiple Whitelist", "<h4>Strike Multiple Whitelist</h4><hr><p>Comma separated white list of strikes price multiples to display (e.g. 25,2,10). This setting can be used to filter out strike prices you do not want to see. A value in this list is white listed if the strike price is a multiple of the value i.e. strike price mod value = 0.</p><p>For example, if you would want to see all strikes that end in 25, you will need to enter 25. If you want to see all strikes that are multiples of 10 and 25, enter 25,10 as the value.</p>", CustomGroup:="Strike Filter", CustomEditor:="CommitOnlyTxt")>
    Public Property StrikeMultipleWhitelist() As String
        Get
            ' The text is rebuilt from the parsed list through Price.ToString, not from the stored
            ' string, so what is shown follows Price's own formatting of each value.
            If moStrikeFilter Is Nothing OrElse moStrikeFilter.Count = 0 Then Return String.Empty
            Return String.Join(",", moStrikeFilter.Select(Function(p) p.ToString()))
        End Get
        Set(value As String)
            If value Is Nothing Then value = String.Empty
            ' The comparison is against the cleaned string, so entering an already cleaned value
            ' does nothing, while the same values typed with spaces are reparsed to the same
            ' result. VB treats Nothing and an empty string as equal, so clearing a whitelist that
            ' was never set leaves moStrikeFilter as Nothing.
            If msStrikeMultipleWhitelist <> value Then
                Dim vals = value.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim keepList As New List(Of Price)
                Dim keepStrings As New List(Of String)
                For Each val As String In vals
                    Dim cleaned = val.Trim()
                    Dim decVal As Decimal
                    ' Only entries that parse, in the current culture's number format, as positive
                    ' decimals are kept. For example, " 25, abc,-5,0,10" keeps 25 and 10, stores
                    ' "25,10", and silently drops the rest.
                    If Decimal.TryParse(cleaned, decVal) AndAlso decVal > 0 Then
                        keepList.Add(New Price(decVal))
                        keepStrings.Add(cleaned)
                    End If
                Next

                moStrikeFilter = keepList
                msStrikeMultipleWhitelist = String.Join(",", keepStrings)
            End If
        End Set
    End Property

    <PropertyConfig("High Strike User", "Did the user set the high strike for this option sheet?", CustomGroup:="Strike Filter")>
    Public Property IsUserHighStrike() As Boolean
        Get
            Return _IsUserHighStrike
        End Get
        Set(ByVal value As Boolean)

            _IsUserHighStrike = value
        End Set
    End Property

    <PropertyConfig("Low Strike User", "Did the user set the low strike for this option sheet?", CustomGroup:="Strike Filter")>
    Public Property IsUserLowStrike() As Boolean
        Get
            Return _IsUserLowStrike
        End Get
        Set(ByVal value As Boolean)

            _IsUserLowStrike = value
        End Set
    End Property

    Public ReadOnly Property UnderlyingContract() As Contract
        Get
            ' While the contract is still missing, each read retries the market data lookup, which
            ' covers configs created before contract data arrived. Once found, the contract is
            ' cached.
            If moUnderlyingContract Is Nothing Then moUnderlyingContract = GlobalCore.Host.MarketData.GetContract(msExchangeID, msContractID)
            Return moUnderlyingContract
        End Get
    End Property

    ''' <summary>
    ''' Strike Filter Whitelist 
    ''' </summary>
    Public ReadOnly Property StrikePriceMultipleWhitelist() As List(Of Price)
        Get
            ' When no list was parsed, each call returns a fresh empty list that is not stored, so
            ' adding to it changes nothing in the config.
            Return If(moStrikeFilter, New List(Of Price))
        End Get
    End Property

    Public ReadOnly Property HighStrikePrice() As Price
        Get
            ' Each read wraps the current decimal in a new Price.
            Return New Price(mdecHighStrike)
        End Get

    End Property

    Public ReadOnly Property LowStrikePrice() As Price
        Get
            Return New Price(mdecLowStrike)
        End Get

    End Property

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Option Sheet Filtering Configs"
        End Get
    End Property

    <PropertyConfig("Unique Config Id", "Unique Config Id")>
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            ' A new Guid is made for each instance, and CopyFrom does not carry it over, so copies
            ' keep their own ID.
            Return mConfigId.ToString()
        End Get
    End Property

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Dim oContract As Contract = UnderlyingContract
            ' An unresolved contract gives an empty category instead of an error.
            If oContract Is Nothing Then Return String.Empty
            Return oContract.Display.Description(True)
        End Get
    End Property

    ''' <summary>
    ''' This function allows the control to check if the property field specified should be displayed.
    ''' Return true if the property should be displayed, false if hidden
    ''' </summary>
    ''' <param name="propertyname">The name of the property field to be filtered</param>
    ''' <returns>If the property is shown or hidden</returns>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        ' True is returned for exactly the two user-set flags and the two contract ID properties.
        ' Every other name, including the strike bounds and the whitelist, gets False.
        Dim result As Boolean = False

        Select Case propertyname
            Case "IsUserHighStrike", "IsUserLowStrike", "ExchangeID", "ContractID"
                result = True
        End Select

        Return result

    End Function


    ''' <summary>
    ''' Checks if the field is enabled (will this prevent the value from changing)
    ''' Return true if the property should be editable, false if disabled
    ''' </summary>
    ''' <param name="propertyname">The name of the property field to be filtered</param>
    ''' <returns>Whether the property is enabled or disabled</returns>
    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' Every property is reported as editable, whatever its name.
        Return True
    End Function

    Public Sub CopyFrom(source As FilteringConfig)
        ' A Nothing source leaves this config unchanged. Values are copied through the property
        ' setters, so bounds that are already equal are skipped by the setters' inequality checks.
        If source IsNot Nothing Then
            ExchangeID = source.ExchangeID
            ContractID = source.ContractID
            LowStrike = source.LowStrike
            HighStrike = source.HighStrike
            IsUserLowStrike = source.IsUserLowStrike
            IsUserHighStrike = source.IsUserHighStrike
            ' the values will be sanitized in the getter/setter
            StrikeMultipleWhitelist = source.StrikeMultipleWhitelist
        End If

    End Sub
End Class
End Namespace
