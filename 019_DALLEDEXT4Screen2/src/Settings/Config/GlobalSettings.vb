' Holds the application-wide preferences shown under the General category of the configuration UI,
' and reads and writes them as attributes of one XML node. Each public property carries a
' PropertyConfig attribute that gives its label, help HTML and group, and FilterProperty and
' IsEnabled let the UI hide or lock some of them by user role or build. Some properties keep their
' value in a private field, some also push changes into the host settings, and others only pass
' through to shared objects in GlobalCore or the APIPlus library. LoadSettings fills every
' property from the node and falls back to defaults. SaveSettings writes only values that differ
' from those defaults, so a missing attribute and a default value mean the same thing. Four
' ButtonValue properties wrap actions for changing the password and for saving or loading
' workspaces.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus

Namespace Settings.Config
    <Configurable("Global Settings")> _
    Public Class GlobalSettings
        Implements ISettings
        Implements IConfigurable

        ''' <summary>
        ''' Backing fields for properties whose setters react to changes. They start at the DEF_
        ''' constants, and LoadSettings then overwrites them from the XML node.
        ''' </summary>
        Private mblnUseHeldSettlement As Boolean = DEF_UseHeldSettlement
        Private mblnUseImpliedSettlement As Boolean = DEF_UseImpliedSettlement
        Private mblnTradeSummary As Boolean = DEF_TradeSummary
        Private mblnOpenOfficeDDE As Boolean = DEF_DDEOpenOffice
        Private mblnOwnerFormEnabled As Boolean = DEF_OwnerFormEnabled
        Private mblnTopMost As Boolean = DEF_TopMost
        ''' <summary>
        ''' The four display fields start from the current library-wide values, not from DEF_
        ''' constants. A fresh instance therefore reports what Price and APIPlus.Settings hold until
        ''' LoadSettings runs.
        ''' </summary>
        Private menPriceDisplay As PriceDisplayMode = Price.PriceDisplay
        Private menStrikeDisplay As PriceDisplayMode = Price.StrikeDisplay
        Private menContractDisplay As ContractDisplayMode = DALLEDEX.APIPlus.Settings.ContractDisplay
        Private menExpiryDisplay As ExpiryDisplayMode = DALLEDEX.APIPlus.Settings.ExpiryDisplay
        ''' <summary>
        ''' Each ButtonValue pairs a localized caption with the handler the UI invokes when the
        ''' button is pressed. Both load buttons share the "Load" caption and differ only in their
        ''' handler.
        ''' </summary>
        Private moChangePassword As New ButtonValue(GetResourceString(Me.GetType, "Change"), AddressOf OnChangePassword)
        Private moSaveSettingsToFile As New ButtonValue(GetResourceString(Me.GetType, "Save"), AddressOf OnSaveSettingsToFile)
        Private moLoadSettingsFromFile As New ButtonValue(GetResourceString(Me.GetType, "Load"), AddressOf OnLoadSettingsFromFile)
        Private moLoadSettingsFromUser As New ButtonValue(GetResourceString(Me.GetType, "Load"), AddressOf OnLoadSettingsFromUser)

#Region "File Actions"
        ''' <summary>
        ''' Restorable:=False appears on every button and on the current-workspace name, since none
        ''' of these are preferences with a value to reset.
        ''' </summary>
        <PropertyConfig("Change Password", "<h4>Change Password</h4><hr>Change your current login password.</p>", CustomGroup:="Password", Restorable:=False)>
        Public Property ChangePassword As ButtonValue
            Get
                Return moChangePassword
            End Get
            Set(value As ButtonValue)
                moChangePassword = value
            End Set
        End Property

        ''' <summary>
        ''' Delegates the whole password dialog to the host's user data. Any exception is traced
        ''' rather than rethrown, so a failure never escapes the button click.
        ''' </summary>
        Private Sub OnChangePassword()
            Try
                GlobalCore.Host.UserData.ChangePassword(Nothing)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        <PropertyConfig("Save Workspace to File", "<h4>Save Workspace to File</h4><hr>Save your current workspace to a local xml file for later use and/or personal backup.</p>", CustomGroup:="Workspaces", Restorable:=False)>
        Public Property SaveSettingsToFile As ButtonValue
            Get
                Return moSaveSettingsToFile
            End Get
            Set(value As ButtonValue)
                moSaveSettingsToFile = value
            End Set
        End Property

        ''' <summary>
        ''' CheckCacheFolder runs first so the Cache folder under the data path exists before the
        ''' dialog opens there. Saving happens only when the user confirms with a file name that is
        ''' not blank. Exceptions are traced, not rethrown.
        ''' </summary>
        Private Sub OnSaveSettingsToFile()
            Try
                GlobalCore.CheckCacheFolder()
                Dim loSave As New SaveFileDialog
                loSave.Filter = "XML (*.XML)|*.XML"
                loSave.DefaultExt = "XML"
                loSave.InitialDirectory = GlobalCore.Host.GetDataPath & "\Cache"
                If loSave.ShowDialog = DialogResult.OK AndAlso Trim(loSave.FileName) <> "" Then
                    GlobalCore.SaveLocalUserSettings(loSave.FileName)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        <PropertyConfig("Load Workspace From File", "<h4>Load Workspace From File</h4><hr>Load a previously saved workspace from a local xml file.</p>", CustomGroup:="Workspaces", Restorable:=False)>
        Public Property LoadSettingsFromFile As ButtonValue
            Get
                Return moLoadSettingsFromFile
            End Get
            Set(value As ButtonValue)
                moLoadSettingsFromFile = value
            End Set
        End Property

        ''' <summary>
        ''' Picks a loader by extension: a name ending in "zip" in any case goes to
        ''' LoadZipFileSettings. Every other choice, XML or T4Settings, is loaded as a LocalFile
        ''' workspace with the main form as the owner, so "settings.zip" and "settings.ZIP" both
        ''' take the zip path.
        ''' </summary>
        Private Sub OnLoadSettingsFromFile()
            Try
                GlobalCore.CheckCacheFolder()
                Dim loFileDialog As New OpenFileDialog
                loFileDialog.Filter = "XML (*.XML)|*.XML|T4 Client User Settings (*.T4Settings)|*.T4Settings|Zip File (*.zip)|*.zip"
                loFileDialog.DefaultExt = "XML"
                loFileDialog.InitialDirectory = GlobalCore.Host.GetDataPath & "\Cache"
                If loFileDialog.ShowDialog = DialogResult.OK AndAlso Trim(loFileDialog.FileName) <> "" Then
                    If loFileDialog.FileName.ToLower.EndsWith("zip") Then
                        GlobalCore.LoadZipFileSettings(loFileDialog.FileName)
                    Else
                        GlobalCore.LoadUserSettings(UserSettingsType.LocalFile, loFileDialog.FileName, GlobalCore.Forms.MainForm)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        <PropertyConfig("Load Workspace From User", "<h4>Load Workspace From User</h4><hr>Load a previously saved workspace by username.</p>", CustomGroup:="Workspaces", Restorable:=False)>
        Public Property LoadSettingsFromUser As ButtonValue
            Get
                Return moLoadSettingsFromUser
            End Get
            Set(value As ButtonValue)
                moLoadSettingsFromUser = value
            End Set
        End Property

        ''' <summary>
        ''' Shows the load-by-user form against the main property form. Only when
        ''' TryLoadUserSettings returns True is the entered user name sent to RequestExUserSettings.
        ''' FilterProperty hides this button from users who are not in the InRoleCTSAdmin role.
        ''' </summary>
        Private Sub OnLoadSettingsFromUser()
            Dim foLoadForm As frmUserSettingsLoadEx
            Dim ulUserSettingsType As UserSettingsType
            Try
                foLoadForm = New frmUserSettingsLoadEx
                Dim lsUserName As String = ""
                If foLoadForm.TryLoadUserSettings(GlobalCore.Forms.MainPropertyForm, lsUserName, ulUserSettingsType) Then
                    GlobalCore.RequestExUserSettings(lsUserName)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Holds no local state. Reads and writes go straight to GlobalCore.DualLayout, so the
        ''' value is shared with everything else that uses that flag.
        ''' </summary>
        <PropertyConfig("Dual Workspace", "<h4>Dual Workspace</h4><hr>Enable an additional server-side workspace.</p><p> More than two work spaces can be used but any more than two must be saved locally on the client PC.</p>", CustomGroup:="Workspaces")>
        Public Property DualLayout As Boolean
            Get
                Return GlobalCore.DualLayout
            End Get
            Set(value As Boolean)
                GlobalCore.DualLayout = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the display name of the active workspace from the mode in GlobalCore. For a local
        ''' file it strips the Cache folder prefix and the ".xml" suffix. For example, with data
        ''' path "D:\T4" and LastLocalName "D:\T4\Cache\Desk.xml", the result is "Desk". Replace
        ''' compares case-sensitively, so a ".XML" suffix would stay in the name. Any other mode
        ''' yields an empty string.
        ''' </summary>
        Private Function GetCurrentSettingsName() As String
            Select Case GlobalCore.UserSettingsMode
                Case UserSettingsType.LocalFile
                    Return Replace(Replace(GlobalCore.LastLocalName, $"{GlobalCore.Host.GetDataPath}\Cache\", ""), ".xml", "")
                Case UserSettingsType.Primary
                    Return $"(Primary) - {GlobalCore.PrimaryName}"
                Case UserSettingsType.Secondary
                    Return $"(Secondary) - {GlobalCore.SecondaryName}"
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' The getter returns the name built by GetCurrentSettingsName. The setter loads a
        ''' workspace immediately instead of storing anything, which is why the value is not
        ''' restorable.
        ''' </summary>
        <PropertyConfig("Current Workspace", "<h4>Current Workspace</h4><hr>This is your current active workspace.</p>", CustomGroup:="Workspaces", CustomEditor:="Layout", Restorable:=False)>
        Public Property SettingsName As String
            Get
                Return GetCurrentSettingsName()
            End Get
            Set(value As String)
                ' The Primary initial value is overwritten in every branch. The workspace type
                ' comes only from the text prefix, and "Desk" becomes LocalFile.
                Dim eType As UserSettingsType = UserSettingsType.Primary
                Select Case True
                    Case value.StartsWith("(Primary) -")
                        eType = UserSettingsType.Primary
                    Case value.StartsWith("(Secondary) -")
                        eType = UserSettingsType.Secondary
                    Case Else
                        eType = UserSettingsType.LocalFile
                End Select
                ' The path is always built as the Cache folder plus the value plus ".xml",
                ' whatever type was chosen. For example, "Desk" loads "<data
                ' path>\Cache\Desk.xml".
                GlobalCore.LoadUserSettings(eType, $"{GlobalCore.Host.GetDataPath}\Cache\{value}.xml")
            End Set
        End Property

#End Region

#Region "Windows Behavior"
        <PropertyConfig("Force Right Click", "<h4>Force Right Click</h4><hr><p>Displays a toggle on the main window that when checked causes the next left click to be treated as a right click.</p>", CustomGroup:="Windows Behavior")>
        Public Property ForceRightClickEnabled As Boolean = DEF_ForceRightClickEnabled

        ''' <summary>
        ''' The setter acts only on a real change and then calls DisplayForms so open windows pick
        ''' up the new TopMost state. Assigning the same value again does nothing.
        ''' </summary>
        <PropertyConfig("Top Most", "<h4>Top Most</h4><hr><p>Whether T4 windows should be set to TopMost to stay on top of other applications.</p>", CustomGroup:="Windows Behavior")>
        Public Property TopMost As Boolean
            Get
                Return mblnTopMost
            End Get
            Set(value As Boolean)
                If mblnTopMost <> value Then
                    mblnTopMost = value
                    GlobalCore.Forms.DisplayForms()
                End If
            End Set
        End Property

        ''' <summary>
        ''' As with TopMost, ApplyOwnerForm runs only when the value actually changes.
        ''' </summary>
        <PropertyConfig("Owner Form Enabled", "<h4>Owner Form Enabled</h4><hr><p>Whether or not the main form is concidered the owner of all the other forms.</p>", CustomGroup:="Windows Behavior")>
        Public Property OwnerFormEnabled As Boolean
            Get
                Return mblnOwnerFormEnabled
            End Get
            Set(value As Boolean)
                If mblnOwnerFormEnabled <> value Then
                    mblnOwnerFormEnabled = value
                    GlobalCore.Forms.ApplyOwnerForm()
                End If
            End Set
        End Property


#End Region

#Region "Market Data"
        <PropertyConfig("Use Market by Order (MBO)", "<h4>Use Market by Order</h4><hr><p>Whether to use Market by Order when supported by the market. (Currently supported by most CME markets.)</p>", CustomGroup:="Market Data")>
        Public Property UseMarketByOrder As Boolean = DEF_UseMarketByOrder

        <PropertyConfig("Last Trade Includes Spreads", "<h4>Last Trade Includes Spreads</h4><hr><p>Whether or not last trade details include spread data or not.</p>", CustomGroup:="Market Data")>
        Public Property LastTradeSPD As Boolean = DEF_LastTradeSPD

        <PropertyConfig("Implied Price Display", "<h4>Implied Price Display</h4><hr><p>How the frontend displays implied prices.</p>", CustomGroup:="Market Data")>
        Public Property ImpliedPriceDisplay As ImpliedPriceType = ImpliedPriceType.ShowOutOfTriangleImplieds

        ''' <summary>
        ''' DefaultValue(False) matches both the initializer and the rule in SaveSettings that
        ''' writes this flag only when it is True.
        ''' </summary>
        <PropertyConfig("Implied Spread Positions", "<h4>Implied Spread Positions</h4><hr><p>Whether to disply implied net position for spread markets or not.</p>", CustomGroup:="Market Data"), DefaultValue(False)>
        Public Property ImpliedSpreadPositions As Boolean = False

        ''' <summary>
        ''' The local field is always updated. The host setting is written only if it differs, so
        ''' repeated assignments of the same value do not touch the host.
        ''' </summary>
        <PropertyConfig("Use Held Settlement", "<h4>Use Held Settlement</h4><hr><p>Some markets broadcast their settlements after market open.  If enabled the late settlement will instantly be used in calculations.</p>", CustomGroup:="Market Data")>
        Public Property UseHeldSettlement As Boolean
            Get
                Return mblnUseHeldSettlement
            End Get
            Set(value As Boolean)
                mblnUseHeldSettlement = value
                If GlobalCore.Host.Settings.UseHeldSettlement <> mblnUseHeldSettlement Then
                    GlobalCore.Host.Settings.UseHeldSettlement = mblnUseHeldSettlement
                End If
            End Set
        End Property

        ''' <summary>
        ''' Follows the same pattern as UseHeldSettlement: store locally, then push to
        ''' GlobalCore.Host.Settings only on a difference.
        ''' </summary>
        <PropertyConfig("Use Implied Settlement", "<h4>Use Implied Settlement</h4><hr><p>Some strategy markets do not get settlement prices from the exchange. Enabling this allows the display of settlement prices impled from the strategy legs when there is no exchange provided settlement price.</p>", CustomGroup:="Market Data")>
        Public Property UseImpliedSettlement As Boolean
            Get
                Return mblnUseImpliedSettlement
            End Get
            Set(value As Boolean)
                mblnUseImpliedSettlement = value
                If GlobalCore.Host.Settings.UseImpliedSettlement <> mblnUseImpliedSettlement Then
                    GlobalCore.Host.Settings.UseImpliedSettlement = mblnUseImpliedSettlement
                End If
            End Set
        End Property

        ''' <summary>
        ''' A pass-through to the contract settings held by GlobalCore, with no local copy.
        ''' </summary>
        <PropertyConfig("Depth Buffer", "<h4>Depth Buffer</h4><hr><p>Adjusts the market data refresh rate.  Depending on market conditions and the buffer settings the refresh rate can go from 1 update a second to 20+ updates a second.</p><p>Fast buffer requires advanced charting role.</p>", CustomGroup:="Market Data")>
        Public Property DepthBuffer As DepthBuffer
            Get
                Return GlobalCore.Settings.ContractSettings.DepthBuffer
            End Get
            Set(value As DepthBuffer)
                GlobalCore.Settings.ContractSettings.DepthBuffer = value
            End Set
        End Property

        ''' <summary>
        ''' Same store-then-sync pattern as the settlement flags. The host value is replaced only
        ''' when it disagrees with the new local value.
        ''' </summary>
        <PropertyConfig("Trade Summary", "<h4>Trade Summary</h4><hr><p>Some markets broadcast both the trade summary and a breakdown of individual order volumes that were part of the trade.  If enabled only the summary volume is used. If disabled then the individual volumes that made up that trade are used.</p><p>e.g. a 10 lot trades against two 5 lots. Trade Summary enabled will show a 10 lot trade. Trade Summary disabled will show two 5 lot trades.</p><p>You may need to restart the application to see this change take full effect.</p>", CustomGroup:="Market Data")>
        Public Property TradeSummary As Boolean
            Get
                Return mblnTradeSummary
            End Get
            Set(value As Boolean)
                mblnTradeSummary = value
                If GlobalCore.Host.Settings.TradeSummary <> mblnTradeSummary Then
                    GlobalCore.Host.Settings.TradeSummary = mblnTradeSummary
                End If
            End Set
        End Property
#End Region

#Region "Price Display"
        ''' <summary>
        ''' The setter only stores the mode locally. The library-wide Price.PriceDisplay is assigned
        ''' in LoadSettings, so a change made here reaches display code only after the settings are
        ''' saved and loaded again at the next start.
        ''' </summary>
        <PropertyConfig("Price Display (restart required)", "<h4>Price Display</h4><hr><p>How to display prices:</p><h5>Price Format and Decimal</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 210825<br />Japanese Yen = 9304.5<br /><h5>Decimal</h5>Corn = 427.25<br />E-Mini S&amp;P 500 = 210825<br />Japanese Yen = 9304.5<br /><h5>Real</h5>Corn = 427.25<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><h5>Clearing</h5>Corn = 4.2725<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><h5>Price Format and Real</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><h5>Price Format and Clearing</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><p><b>You must save settings and restart the application to see this change take effect.</b></p>", CustomGroup:="Price Display")>
        Public Property PriceDisplay As PriceDisplayMode
            Get
                Return menPriceDisplay
            End Get
            Set(value As PriceDisplayMode)
                menPriceDisplay = value
            End Set
        End Property

        ''' <summary>
        ''' Like PriceDisplay, this is stored locally. Price.StrikeDisplay is set only in
        ''' LoadSettings.
        ''' </summary>
        <PropertyConfig("Strike Display (restart required)", "<h4>Strike Display</h4><hr><p>How to display strikes:</p><h5>Price Format and Decimal</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 210825<br />Japanese Yen = 9304.5<br /><h5>Decimal</h5>Corn = 427.25<br />E-Mini S&amp;P 500 = 210825<br />Japanese Yen = 9304.5<br /><h5>Real</h5>Corn = 427.25<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><h5>Clearing</h5>Corn = 4.2725<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><h5>Price Format and Real</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><h5>Price Format and Clearing</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br /><p><b>You must restart the application to see this change take effect.</b></p>", CustomGroup:="Price Display")>
        Public Property StrikeDisplay As PriceDisplayMode
            Get
                Return menStrikeDisplay
            End Get
            Set(value As PriceDisplayMode)
                menStrikeDisplay = value
            End Set
        End Property

        ''' <summary>
        ''' The PropertyConfig limits the editor to the range 0 to 3. The value itself lives in
        ''' APIPlus.Settings, and SaveSettings treats 1 as the default.
        ''' </summary>
        <PropertyConfig("Volume @ Price Padding (restart required)", "<h4>Volume @ Price Padding</h4><hr><p>How much padding exists between volume and price 1@10000 vs. 1 @ 10000 for example.</p>", CustomGroup:="Price Display", MinValue:=0, MaxValue:=3)>
        Public Property VolumePricePadding As Integer
            Get
                Return DALLEDEX.APIPlus.Settings.VolumePricePadding
            End Get
            Set(value As Integer)
                DALLEDEX.APIPlus.Settings.VolumePricePadding = value
            End Set
        End Property
#End Region

#Region "Contract Display"
        ''' <summary>
        ''' Stored locally. LoadSettings copies it into APIPlus.Settings.ContractDisplay, so a
        ''' change takes effect after a save and restart.
        ''' </summary>
        <PropertyConfig("Contract Display (restart required)", "<h4>Contract Display</h4><hr><p>How to display contract names:</p><h5>Description</h5>Corn = Corn<br />E-Mini S&amp;P 500 = E-Mini S&amp;P 500<br />Japanese Yen = Japanese Yen<br /><h5>Contract Code</h5>Corn = ZC<br />E-Mini S&amp;P 500 = ES<br />Japanese Yen = 6J<br /><h5>Clearing Code</h5>Corn = C<br />E-Mini S&amp;P 500 = ES<br />Japanese Yen = J1<br /><p><b>You must save settings and restart the application to see this change take effect.</b></p>", CustomGroup:="Contract Display")>
        Public Property ContractDisplay As ContractDisplayMode
            Get
                Return menContractDisplay
            End Get
            Set(value As ContractDisplayMode)
                menContractDisplay = value
            End Set
        End Property

        ''' <summary>
        ''' Same handling as ContractDisplay: the library value APIPlus.Settings.ExpiryDisplay is
        ''' only updated inside LoadSettings.
        ''' </summary>
        <PropertyConfig("Expiry Display (restart required)", "<h4>Expiry Display</h4><hr><p>How to display expiry dates:</p><h5>Short name and 2 digit year</h5>Sep16 = Sep16<br />25Mar17 = 25Mar17<br /><h5>Month code and 1 digit year</h5>Sep16 = U6<br />25Mar17 = 25H7<br /><h5>Month code and 2 digit year</h5>Sep16 = U16<br />25Mar17 = 25H17<br /><p><b>You must save settings and restart the application to see this change take effect.</b></p>", CustomGroup:="Contract Display")>
        Public Property ExpiryDisplay As ExpiryDisplayMode
            Get
                Return menExpiryDisplay
            End Get
            Set(value As ExpiryDisplayMode)
                menExpiryDisplay = value
            End Set
        End Property
#End Region

#Region "Account Display"
        ''' <summary>
        ''' Auto-properties with DEF_ initial values. LoadSettings reads them from the node as
        ''' integers, because their defaults are passed through CInt, and SaveSettings writes them
        ''' back as integers.
        ''' </summary>
        <PropertyConfig("Account Display", "<h4>Account Display</h4><hr><p>Whether keyboard accounts are displayed as account, name or displayname.</p>", CustomGroup:="Account Display")>
        Public Property AccountDisplay As AccountDisplayType = DEF_AccountDisplay

        <PropertyConfig("Account Search", "<h4>Account Search</h4><hr><p>Defines the account search criteria.  The three available fields are name, number and description.</p>", CustomGroup:="Account Display")>
        Public Property AccountSearch As AccountSearchType = DEF_AccountSearch
#End Region

#Region "Account Data"
        ''' <summary>
        ''' IsEnabled returns False for this property unless the user is in the InRoleCTSAdmin role.
        ''' </summary>
        <PropertyConfig("Account Messaging", "<h4>Account Messaging</h4><hr><p>Whether or not account specific system messaging has been supressed by the user.</p>", CustomGroup:="Account Data")>
        Public Property AccountMessaging As Boolean = DEF_AccountMessaging

        <PropertyConfig("Bid/Offer P&L Display", "<h4>Bid/Offer P&amp;L Display</h4><hr><p>When enabled P&amp;L is calculated and displayed off of bid/offer.  Otherwise last trade is used.</p>", CustomGroup:="Account Data")>
        Public Property PLDisplay As Boolean = DEF_PLDisplay
#End Region

        ''' <summary>
        ''' Reads each attribute with its DEF_ constant as the fallback, so a node that lacks an
        ''' attribute resets that preference to its default rather than keeping the old value. Most
        ''' assignments go through the property setters, so settlement and trade-summary flags reach
        ''' the host, OwnerFormEnabled reapplies owners when it changes, and TimeZone updates the
        ''' library time zone.
        ''' </summary>
        Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
            ForceRightClickEnabled = GetAttribute(poNode, "FRC", DEF_ForceRightClickEnabled)
            PLDisplay = GetAttribute(poNode, "PLD", DEF_PLDisplay)
            UseMarketByOrder = GetAttribute(poNode, "MBO", DEF_UseMarketByOrder)
            LastTradeSPD = GetAttribute(poNode, "LTSPD", DEF_LastTradeSPD)
            OwnerFormEnabled = GetAttribute(poNode, "OF", DEF_OwnerFormEnabled)
            ' Assigns the field directly instead of the TopMost property, so loading does not call
            ' DisplayForms. The windows are not refreshed here even if the value changed.
            mblnTopMost = GetAttribute(poNode, "TOP", DEF_TopMost)
            AccountDisplay = GetAttribute(poNode, "KACT", CInt(DEF_AccountDisplay))
            AccountSearch = GetAttribute(poNode, "AccountSearch", CInt(DEF_AccountSearch))
            UseHeldSettlement = GetAttribute(poNode, "UHSP", DEF_UseHeldSettlement)
            UseImpliedSettlement = GetAttribute(poNode, "UISP", DEF_UseImpliedSettlement)
            TradeSummary = GetAttribute(poNode, "TRDSUM", DEF_TradeSummary)
            ' Enum-valued settings are read as integers and converted back. Each display mode is
            ' stored in the property first and then copied into the library-wide setting, so later
            ' display code sees the loaded mode.
            PriceDisplay = GetAttribute(poNode, "PD", CInt(DEF_PriceDisplay))
            Price.PriceDisplay = PriceDisplay
            StrikeDisplay = GetAttribute(poNode, "SD", CInt(DEF_StrikeDisplay))
            Price.StrikeDisplay = StrikeDisplay
            ContractDisplay = GetAttribute(poNode, "CD", CInt(DEF_ContractDisplay))
            DALLEDEX.APIPlus.Settings.ContractDisplay = ContractDisplay
            ExpiryDisplay = GetAttribute(poNode, "ED", CInt(DEF_ExpiryDisplay))
            DALLEDEX.APIPlus.Settings.ExpiryDisplay = ExpiryDisplay
            AccountMessaging = GetAttribute(poNode, "AM", DEF_AccountMessaging)
            ' A non-empty CSIMP attribute takes precedence and IPD is then not read at all. Its
            ' text is converted to Boolean implicitly: a true value selects ShowAllImplieds and a
            ' false one selects ShowOutOfTriangleImplieds. Text that cannot convert to Boolean
            ' throws.
            Dim lsCSIMP As String = GetAttribute(poNode, "CSIMP", "")
            If Not String.IsNullOrEmpty(lsCSIMP) Then
                If lsCSIMP Then
                    ImpliedPriceDisplay = ImpliedPriceType.ShowAllImplieds
                Else
                    ImpliedPriceDisplay = ImpliedPriceType.ShowOutOfTriangleImplieds
                End If
            Else
                ' Without CSIMP, IPD decides the mode, with ShowOutOfTriangleImplieds as the
                ' default. That is also the value SaveSettings skips writing.
                ImpliedPriceDisplay = GetAttribute(poNode, "IPD", CInt(ImpliedPriceType.ShowOutOfTriangleImplieds))
            End If

            ' These defaults are strings, "0" or "( system )". The string "0" converts implicitly
            ' to False for the Boolean properties.
            ImpliedSpreadPositions = GetAttribute(poNode, "IMPLSPRDPOS", "0")

            ' Assigning TimeZone runs its setter, which also sets APIPlus.Settings.TimeZoneInfo
            ' from the stored text.
            TimeZone = GetAttribute(poNode, "TimeZone", "( system )")
            TwelveHourFormat = GetAttribute(poNode, "TwelveHourFormat", "0")

            ' Passing the property ByRef to TryParse writes the parsed number through the setter.
            ' On failure TryParse writes 0, which the next line replaces with 1. For example, "2"
            ' gives 2, while "x" gives 0 and then 1.
            Dim lsVolPP As String = GetAttribute(poNode, "VolumePricePadding", "1")
            If Not Integer.TryParse(lsVolPP, VolumePricePadding) Then
                VolumePricePadding = 1
            End If

            ' Writes straight into GlobalCore.Host through the property setter.
            ConnectionLogsEnabled = GetAttribute(poNode, "ConnectionLogsEnabled", "0")
        End Sub

        ''' <summary>
        ''' Writes only values that differ from their defaults. Together with the default fallbacks
        ''' in LoadSettings, this makes a save followed by a load reproduce the same state. Each
        ''' attribute name and default here must match the one used in LoadSettings, or a value
        ''' would be lost or misread on reload.
        ''' </summary>
        Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            If ForceRightClickEnabled <> DEF_ForceRightClickEnabled Then
                SaveAttribute(poNode, "FRC", ForceRightClickEnabled)
            End If
            If PLDisplay <> DEF_PLDisplay Then
                SaveAttribute(poNode, "PLD", PLDisplay)
            End If
            If UseMarketByOrder <> DEF_UseMarketByOrder Then
                SaveAttribute(poNode, "MBO", UseMarketByOrder)
            End If
            If LastTradeSPD <> DEF_LastTradeSPD Then
                SaveAttribute(poNode, "LTSPD", LastTradeSPD)
            End If
            If OwnerFormEnabled <> DEF_OwnerFormEnabled Then
                SaveAttribute(poNode, "OF", OwnerFormEnabled)
            End If
            ' Reads the TopMost property rather than the field. Both return the same value.
            If TopMost <> DEF_TopMost Then
                SaveAttribute(poNode, "TOP", TopMost)
            End If
            If AccountDisplay <> DEF_AccountDisplay Then
                SaveAttribute(poNode, "KACT", CInt(AccountDisplay))
            End If
            If AccountSearch <> DEF_AccountSearch Then
                SaveAttribute(poNode, "AccountSearch", CInt(AccountSearch))
            End If
            If UseHeldSettlement <> DEF_UseHeldSettlement Then
                SaveAttribute(poNode, "UHSP", UseHeldSettlement)
            End If
            If UseImpliedSettlement <> DEF_UseImpliedSettlement Then
                SaveAttribute(poNode, "UISP", UseImpliedSettlement)
            End If
            If TradeSummary <> DEF_TradeSummary Then
                SaveAttribute(poNode, "TRDSUM", TradeSummary)
            End If
            If PriceDisplay <> DEF_PriceDisplay Then
                SaveAttribute(poNode, "PD", CInt(PriceDisplay))
            End If
            If StrikeDisplay <> DEF_StrikeDisplay Then
                SaveAttribute(poNode, "SD", CInt(StrikeDisplay))
            End If
            If ContractDisplay <> DEF_ContractDisplay Then
                SaveAttribute(poNode, "CD", CInt(ContractDisplay))
            End If
            If ExpiryDisplay <> DEF_ExpiryDisplay Then
                SaveAttribute(poNode, "ED", CInt(ExpiryDisplay))
            End If
            If AccountMessaging <> DEF_AccountMessaging Then
                SaveAttribute(poNode, "AM", AccountMessaging)
            End If
            ' Only IPD is ever written. CSIMP is read in LoadSettings but never saved, so once a
            ' node is saved from here it carries the mode as IPD.
            If ImpliedPriceDisplay <> ImpliedPriceType.ShowOutOfTriangleImplieds Then
                SaveAttribute(poNode, "IPD", CInt(ImpliedPriceDisplay))
            End If
            ' The Boolean flags here are written only when True, matching their False defaults in
            ' LoadSettings. CInt of True is -1 in Visual Basic, so the attribute holds "-1", which
            ' converts back to True on load.
            If ImpliedSpreadPositions Then
                SaveAttribute(poNode, "IMPLSPRDPOS", CInt(ImpliedSpreadPositions))
            End If

            If TimeZone <> "( system )" Then
                SaveAttribute(poNode, "TimeZone", TimeZone)
            End If

            If TwelveHourFormat Then
                SaveAttribute(poNode, "TwelveHourFormat", CInt(TwelveHourFormat))
            End If

            ' 1 is the default that both LoadSettings and this check use. Any other padding is
            ' written as its decimal text.
            If VolumePricePadding <> 1 Then
                SaveAttribute(poNode, "VolumePricePadding", VolumePricePadding.ToString)
            End If

            If ConnectionLogsEnabled Then
                SaveAttribute(poNode, "ConnectionLogsEnabled", ConnectionLogsEnabled)
            End If
        End Sub

        ''' <summary>
        ''' DefaultValue(False) matches the initializer and the "0" fallback in LoadSettings.
        ''' </summary>
        <PropertyConfig("12 Hour Format (restart required)", "<h4>12 Hour Format</h4><hr><p>If True then converts all times to 12 hour format (10:30 pm vs 22:30)</p>", CustomGroup:="Time Display"), DefaultValue(False)>
        Public Property TwelveHourFormat As Boolean = False

        ''' <summary>
        ''' Holds the text the user chose. The resolved TimeZoneInfo lives separately in
        ''' APIPlus.Settings and is derived from this text by the setter.
        ''' </summary>
        Dim msTimeZone As String = "( system )"
        <PropertyConfig("Time Zone (restart required)", "<h4>Time Zone</h4><hr><p>The time zone to convert times to.  Certain fields holding exchange times will not be converted.</p>", CustomGroup:="Time Display", CustomEditor:="TimeZone"), DefaultValue("( system )")>
        Public Property TimeZone As String
            Get
                Return msTimeZone
            End Get
            Set(value As String)
                msTimeZone = value
                ' The Central Standard Time lookup runs on every assignment, before the special
                ' cases are checked, even though only "( local )" uses it.
                Dim defaultTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time")
                Select Case msTimeZone
                    ' "( system )" clears the library time zone to Nothing. "( local )" maps to
                    ' the Central Standard Time zone found above. Both cases return before the
                    ' search below.
                    Case "( system )"
                        DALLEDEX.APIPlus.Settings.TimeZoneInfo = Nothing
                        Return
                    Case "( local )"
                        DALLEDEX.APIPlus.Settings.TimeZoneInfo = defaultTimeZone
                        Return
                End Select

                ' Any other value is matched against each system zone's ToString text, which is
                ' its display name. If no zone matches, the library TimeZoneInfo keeps its
                ' previous value while msTimeZone holds the new text.
                Dim foTimeZone As TimeZoneInfo = Nothing
                For Each foTimeZone In TimeZoneInfo.GetSystemTimeZones
                    If foTimeZone.ToString = value Then
                        DALLEDEX.APIPlus.Settings.TimeZoneInfo = foTimeZone
                        Exit For
                    End If
                Next
            End Set
        End Property


        ''' <summary>
        ''' A pass-through to APIPlus.Settings with no local copy. Neither LoadSettings nor
        ''' SaveSettings reads or writes it.
        ''' </summary>
        <PropertyConfig("Stop Limit Display", "<h4>Stop Limit Display</h4><hr><p>Whether to display stop limits as Limit then Stop or Stop then Limit.</p>", CustomGroup:="Order Display")>
        Public Property StopLimitDisplay As StopLimitDisplayType
            Get
                Return DALLEDEX.APIPlus.Settings.StopLimitDisplay
            End Get
            Set(value As StopLimitDisplayType)
                DALLEDEX.APIPlus.Settings.StopLimitDisplay = value
            End Set
        End Property

        ''' <summary>
        ''' Stored only on GlobalCore.Host. SaveSettings writes it when True and LoadSettings reads
        ''' it with a "0" fallback.
        ''' </summary>
        <PropertyConfig("Connection Logs (restart required)", "<h4>Connection Logs Enabled</h4><hr><p>Whether or not connection logging is enabled.</p>", CustomGroup:="Connection Logs")>
        Public Property ConnectionLogsEnabled As Boolean
            Get
                Return GlobalCore.Host.ConnectionLogsEnable
            End Get
            Set(value As Boolean)
                GlobalCore.Host.ConnectionLogsEnable = value
            End Set
        End Property

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "General"
            End Get
        End Property

        ''' <summary>
        ''' Returns True for LoadSettingsFromUser when the user is not in the InRoleCTSAdmin role,
        ''' and for TwelveHourFormat and TimeZone when APIPlus.Settings.IsBeta is False. Every other
        ''' property name returns False.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If propertyname = "LoadSettingsFromUser" AndAlso Not GlobalCore.Host.UserData.InRoleCTSAdmin Then
                Return True
            ElseIf (propertyname = "TwelveHourFormat" OrElse propertyname = "TimeZone") AndAlso Not DALLEDEX.APIPlus.Settings.IsBeta Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns False only for AccountMessaging when the user is not in the InRoleCTSAdmin role.
        ''' Every other case returns True.
        ''' </summary>
        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            If propertyname = "AccountMessaging" AndAlso Not GlobalCore.Host.UserData.InRoleCTSAdmin Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' A new GUID is generated per instance, so two GlobalSettings objects never share an
        ''' ObjectId and the identifier changes on every run.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid.ToString

        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                Return "General"
            End Get
        End Property
    End Class
End Namespace
