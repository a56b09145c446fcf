' Presents a firm's auto-liquidation setup as a settings page: three margin percentages, a policy
' link button and six on/off trigger flags. LoadSettings finds the signed-in user's firm in the
' host's account data and copies its margin values and policy URL into the properties. It then
' switches on each flag whose trigger type appears in a firm-level trigger context. FilterProperty
' reports, per trigger property, whether that trigger is off. The policy button opens whatever
' PolicyURL holds at the moment it is clicked.
Option Strict On
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings.Config

Namespace Settings.Config
    <Configurable("Auto Liquidation Settings")>
    Public Class AutoLiquidationSettings
        Implements IConfigurable
        Implements ISettings
        ''' <summary>
        ''' A new GUID is drawn for each instance and is never stored, so ObjectId differs between
        ''' instances and between runs.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid().ToString()

        Public Sub New()
            ' The lambda reads the PolicyURL field at click time rather than capturing it now, so
            ' a URL assigned later by LoadSettings is the one opened. UseShellExecute = True hands
            ' the string to the operating shell, which opens a URL in its default handler instead
            ' of trying to run it as an executable.
            moPolicyURLButton = New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Open URL"), Sub()
                                                                                                    Dim myProcess As New Process()

                                                                                                    myProcess.StartInfo.FileName = PolicyURL
                                                                                                    myProcess.StartInfo.UseShellExecute = True
                                                                                                    myProcess.Start()
                                                                                                End Sub)
        End Sub

        <PropertyConfig("Status",
                       "This user has account(s) in  mode 'AutoLiq' mode. Open the account board to see all auto liquidation account(s) margin status.",
                        CustomEditor:="StatusEnabled")>
        Public Property Status As Boolean = True
        <PropertyConfig("Pre-Trade Margin",
                        "This is the percentage of the exchange margin value that is required for an order to pass through pre-trade risk checks. This is usually set to a higher value than the Day Trading Margin % in order to avoid immediate auto liquidation upon an order being filled.",
                        CustomGroup:="Firm Settings",
                        CustomEditor:="PercentageDisplay", DisplayDecimals:=2)>
        Public Property PreTradeMarginPC As Decimal = 1

        <PropertyConfig("Day Trading Margin",
                        "This is the percentage of the exchange margin value that will be applied during the day trading period. This period is configurable at the contract level.",
                        CustomGroup:="Firm Settings",
                        CustomEditor:="PercentageDisplay", DisplayDecimals:=2)>
        Public Property DayTradingMarginPC As Decimal = 1

        <PropertyConfig("Overnight Margin",
                        "This is the percentage of the exchange margin value that will be applied during the Alert Period. This is typically set to 100% so that full margin is applied prior to the close. The Alert Period is configurable at the contract level.",
                        CustomGroup:="Firm Settings", CustomEditor:="PercentageDisplay", DisplayDecimals:=2)>
        Public Property OvernightMarginPC As Decimal = 1

        Private moPolicyURLButton As ButtonValue

        <PropertyConfig("Policy",
                        "Click to read your firm's auto liquidation policy",
                        CustomGroup:="Firm Settings")>
        Public Property PolicyURLButton As ButtonValue
            Get
                Return moPolicyURLButton
            End Get
            Set(value As ButtonValue)
                moPolicyURLButton = value
            End Set
        End Property

        ''' <summary>
        ''' This default is replaced by LoadSettings whenever the firm is found, by the firm's own
        ''' policy URL or else the firm admin URL. It stays in use only if LoadSettings has not run
        ''' or the firm is missing.
        ''' </summary>
        Private PolicyURL As String = "https://www.tradingfirm.example"

        <PropertyConfig("Insufficient Margin",
                        "If an account's Total Cash value ever drops below 0, the account will be auto liquidated for Insufficient Margin. This may occur because of negative P&L, changes to account balance, changes to margin e.g. moving from day margin to full margin, etc.",
                        CustomEditor:="StatusEnabled", CustomGroup:="Firm Triggers")>
        Public Property InsufficientMargin As Boolean = False

        <PropertyConfig("Loss Limit Exceeded",
                        "If an account’s configured Loss Limit is exceeded, the account will be auto liquidated.",
                        CustomEditor:="StatusEnabled", CustomGroup:="Firm Triggers")>
        Public Property LossLimitExceeded As Boolean = False

        <PropertyConfig("Minimum Equity",
                        "If an account’s Total Cash value ever drops below its Minimum Net Equity Warning level, the account will be auto liquidated. This may occur because of negative P&L, changes to account balance, changes to margin e.g. moving from day margin to full margin, etc.",
                        CustomEditor:="StatusEnabled", CustomGroup:="Firm Triggers")>
        Public Property MinimumEquity As Boolean = False

        <PropertyConfig("Market Close",
                        "If a contract is configured to not allow carrying a position overnight, then that position will be auto liquidated for any accounts with auto liquidation enabled that have orders or positions in that contract. This time is configurable at the contract level.",
                        CustomEditor:="StatusEnabled", CustomGroup:="Firm Triggers")>
        Public Property MarketClose As Boolean = False

        <PropertyConfig("Market Expiration",
                        "If a contract is configured to not allow new positions within X hours of expiration, then that position will be auto liquidated for any accounts with auto liquidation enabled that have orders or positions in that contract. This time is configurable at the contract and the account level.",
                        CustomEditor:="StatusEnabled", CustomGroup:="Firm Triggers")>
        Public Property MarketExpiration As Boolean = False

        <PropertyConfig("Daily Price Limits",
                        "If a contract is configured to not allow long (short) positions too close to limit down (up), then that position will be auto liquidated for any accounts with auto liquidation enabled that have the appropriate orders or positions in that contract when the price is within X ticks of limit up or down. This tick range is configurable at the contract level.",
                        CustomEditor:="StatusEnabled", CustomGroup:="Firm Triggers")>
        Public Property DailyPriceLimits As Boolean = False

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Auto Liquidation"
            End Get
        End Property


        ''' <summary>
        ''' For the six trigger property names, this returns True exactly when that trigger is off;
        ''' every other name returns False. For example, after loading a firm whose only firm
        ''' trigger is MarketClose, "MarketClose" gives False and "LossLimitExceeded" gives True.
        ''' The names must match exactly, because Select Case compares strings with case sensitivity
        ''' under the default Option Compare Binary.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Select Case propertyname
                Case "InsufficientMargin"
                    Return Not InsufficientMargin
                Case "LossLimitExceeded"
                    Return Not LossLimitExceeded
                Case "MinimumEquity"
                    Return Not MinimumEquity
                Case "MarketClose"
                    Return Not MarketClose
                Case "MarketExpiration"
                    Return Not MarketExpiration
                Case "DailyPriceLimits"
                    Return Not DailyPriceLimits
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Every property is reported as enabled, whatever its name or value.
        ''' </summary>
        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID.ToString
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Auto Liquidation"
            End Get
        End Property

        Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        End Sub

        ''' <summary>
        ''' The poNode argument is not read; all values come from the host's live firm and user
        ''' data.
        ''' </summary>
        Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
            'our firm level actions were stored under the firmData object
            Try
                ' The firm match ignores case. The first matching firm wins, and later duplicates
                ' are ignored.
                Dim userFirm As String = modMain.GlobalCore.Host.UserData.Firm
                Dim firmData As DALLEDEX.APIPlus.Firm = Nothing
                'Search firm data for user's firm
                For Each fd As DALLEDEX.APIPlus.Firm In modMain.GlobalCore.Host.AccountData.Firms
                    If String.Equals(fd.iu, userFirm, StringComparison.OrdinalIgnoreCase) Then
                        firmData = fd
                        Exit For
                    End If
                Next
                If firmData IsNot Nothing Then
                    Dim oAutoLiq As FirmAutoLiq = firmData.AutoLiq
                    ' CDec throws if a value cannot be converted. The Catch below then ends the
                    ' load, leaving any properties already assigned with their new values and the
                    ' rest with their old ones.
                    PreTradeMarginPC = CDec(oAutoLiq.PreTradeMarginPC)
                    DayTradingMarginPC = CDec(oAutoLiq.DayTradingMarginPC)
                    OvernightMarginPC = CDec(oAutoLiq.OvernightMarginPC)
                    ' In VB, Nothing compares equal to "", so a missing policy URL and an empty
                    ' one both fall back to the firm admin URL.
                    If oAutoLiq.PolicyURL <> "" Then
                        PolicyURL = oAutoLiq.PolicyURL
                    Else
                        PolicyURL = modMain.GlobalCore.Host.UserData.FirmAdminURL
                    End If
                    ' Only firm-type contexts feed the flags; any other context type is skipped. A
                    ' trigger type listed more than once simply sets the same flag to True again.
                    For Each oContext In firmData.TriggerActions.Contexts
                        If oContext.ContextType = TriggerContextType.Firm Then

                            'Load firm triggers into grid
                            For Each oTrigger As Trigger In oContext.Triggers
                                ' Trigger types outside these six cases fall through without
                                ' effect.
                                Select Case oTrigger.TriggerType
                                    Case TriggerType.InsufficientMargin : InsufficientMargin = True
                                    Case TriggerType.LossLimit : LossLimitExceeded = True
                                    Case TriggerType.MinimumEquity : MinimumEquity = True
                                    Case TriggerType.MarketClose : MarketClose = True
                                    Case TriggerType.MarketExpiration : MarketExpiration = True
                                    Case TriggerType.DailyPriceLimits : DailyPriceLimits = True
                                End Select
                            Next

                        End If
                    Next
                Else
                    ' When the firm is not found, every property keeps its current value and only
                    ' this trace records the miss.
                    Tracing.ErrorTrace($"AutoLiquidationSettings::LoadSettings - Firm {userFirm} not found in firm list")
                End If
            Catch ex As Exception
                ' Any failure during the load is logged here and not rethrown, so callers cannot
                ' tell a failed load from a successful one.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
    End Class
End Namespace
