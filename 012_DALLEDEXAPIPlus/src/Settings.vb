' Holds the settings for one API connection, plus display options shared by every instance. The
' constructor fetches the server configuration at once. It tries each internet provider in turn
' until one returns parseable XML, and it throws unless that XML yields a T4API configuration. The
' server URL of the provider that answered is kept for later branding downloads. The version
' properties compare the running assembly's file version with version strings from the loaded
' configuration. After login, InitialiseConnectionData replaces the default brand, server-version
' and password-policy values with those the server reports. It then sends the server a
' connection-settings message.
Imports System.Reflection
Imports System.Security.Cryptography
Imports BestInternetProvider

Public Class Settings

    Private moHost As Host

    ''' <summary>
    ''' GetServerFile overwrites this with each provider's URL as it tries them. After construction
    ''' it holds the provider that answered, or the last one tried if none did. ServerURL and the
    ''' branding downloads build on it.
    ''' </summary>
    Private msServerURL As String
    Public ReadOnly ServerType As APIServerType
    Friend ReadOnly SpecificServer As String

    Private moConfig As APIConfiguration

    Public Shared MouseDownTrading As Boolean = False

    Public Shared ContractDisplay As ContractDisplayMode = ContractDisplayMode.Short
    Public Shared ExpiryDisplay As ExpiryDisplayMode = ExpiryDisplayMode.Code
    Public Shared StopLimitDisplay As StopLimitDisplayType = StopLimitDisplayType.Both
    ''' <summary>
    ''' Kept within 0 to 3 by the VolumePricePadding setter. It starts at 1 so that it agrees with
    ''' the initial PaddedAmpersand, which has one space on each side.
    ''' </summary>
    Private Shared miVolumePricePadding As Integer = 1
    ''' <summary>
    ''' Rebuilt by the VolumePricePadding setter whenever the padding changes. Assigning it directly
    ''' lets it drift out of step with the padding value.
    ''' </summary>
    Public Shared PaddedAmpersand As String = " @ "

    Private moLogo As Image = Nothing
    ''' <summary>
    ''' Cleared after the first load attempt. A logo that fails to download leaves moLogo as
    ''' Nothing, and this flag stops it being fetched again on every access.
    ''' </summary>
    Private mbLogo As Boolean = True
    Private moIcon As Icon = Nothing
    ''' <summary>
    ''' Plays the same one-attempt role for the icon that mbLogo plays for the logo.
    ''' </summary>
    Private mbIcon As Boolean = True
    Public UPLCalculation As UPLCalculationType = UPLCalculationType.BestBidOffer
    Public Enum UPLCalculationType
        BestBidOffer
        LastTrade
    End Enum
    Public LastTradeSpd As Boolean = False
    Public LastTradeTotalVolume As Boolean = True

    Public ImpliedPriceDisplay As ImpliedPriceType = ImpliedPriceType.German
    Public Property ImpliedSpreadPositions As Boolean = True
    Public Enum AvgPriceCalculationType
        <ComponentModel.Description("Open Trades")> Open
        <ComponentModel.Description("All Trades")> Total
        <ComponentModel.Description("Open Trades Until Closed")> OpenUntilClosed
        <ComponentModel.Description("Current Day Trades")> Day
        ' Names the front-end and the spreader use for the same calculations.
        FifoMatch = Open
        ''' <summary>
        ''' Each alias has the same underlying value as its target, so comparisons and Select Case
        ''' treat, for example, Average and Total as one member. Only the four primary members carry
        ''' a Description.
        ''' </summary>
        TickSpruch = Open
        Average = Total
        DayAverage = Day
        LastTradeUntilMatch = OpenUntilClosed
    End Enum
    Public AvgPriceCalculation As AvgPriceCalculationType = AvgPriceCalculationType.Open
    Public UseHeldSettlement As Boolean = False
    Public UseImpliedSettlement As Boolean = False
    ''' <summary>
    ''' Server version packed into a number by GetVersion. It stays 0 until InitialiseConnectionData
    ''' runs after login.
    ''' </summary>
    Private mlServerVersion As Long = 0
    Public TradeSummary As Boolean = True
    Public ReferencePrice As UseReferencePrice = UseReferencePrice.DateOrPriorSettlement

    Public Shared Property VolumePricePadding As Integer
        Get
            Return miVolumePricePadding
        End Get
        Set(value As Integer)
            Dim iOld = miVolumePricePadding
            ' Clamps to the range 0 to 3. For example, 5 becomes 3 and gives "   @   ", while -2
            ' becomes 0 and gives "@".
            miVolumePricePadding = Math.Min(Math.Max(value, 0), 3)
            ' PaddedAmpersand is rebuilt only when the clamped value actually changes.
            If iOld <> miVolumePricePadding Then
                Dim sSpace = New String(" "c, miVolumePricePadding)
                PaddedAmpersand = String.Format($"{sSpace}@{sSpace}")
            End If
        End Set
    End Property

    Private Shared moTimeZoneInfo As TimeZoneInfo = Nothing
    Public Shared Property TimeZoneInfo As TimeZoneInfo
        Get
            Return moTimeZoneInfo
        End Get
        Set(value As TimeZoneInfo)
            moTimeZoneInfo = value
            ' Mirrored into DateTimeDisplaySettings so that its formatting uses the same zone.
            ' Assigning Nothing clears both.
            DateTimeDisplaySettings.TimeZoneInfo = value
        End Set
    End Property

    Public Const TimeZoneSystem As String = "( system )"
    Public Const TimeZoneLocal As String = "( local )"

    Public Shared Function AddCaptionTimeZoneSuffix(caption As String) As String
        Dim sCaption As String = caption
        ' With no zone set, the caption is returned unchanged.
        If Not TimeZoneInfo Is Nothing Then
            ' For any zone whose Id is not "Central Standard Time", a space and the localized
            ' string found under the key "(CT)" are appended.
            If TimeZoneInfo.Id <> "Central Standard Time" Then
                sCaption &= " " & ResourceManager.GetResourceString(GetType(Settings), "(CT)")
            End If
        End If
        Return sCaption
    End Function

    Public ReadOnly Property ServerURL As String
        Get
            ' Falls back to a fixed login address while no provider URL has been recorded.
            If String.IsNullOrWhiteSpace(msServerURL) Then
                Return "https://www.login.example"
            End If
            Return msServerURL
        End Get
    End Property

    ''' <summary>
    ''' Never Nothing once construction succeeds, because GetServerConfig throws whenever no
    ''' configuration was loaded.
    ''' </summary>
    Friend ReadOnly Property Config As APIConfiguration
        Get
            Return moConfig
        End Get
    End Property

    Friend ReadOnly Property ReplayConnectionLog As String
        Get
            ' Read from the application config file on every call; a missing key gives Nothing.
            Return System.Configuration.ConfigurationManager.AppSettings("ReplayConnectionLog")
        End Get
    End Property

    Public ReadOnly Property FirmURL As String
        Get
            Return Config.URL
        End Get
    End Property

    Public ReadOnly Property Version As String
        Get
            Const UNKNOWN_NUMBER As String = "0.0.0.0"
            Dim oAssembly As Reflection.Assembly = Assembly.GetExecutingAssembly()
            Dim sVersion As String = UNKNOWN_NUMBER
            For Each oAttribute In Attribute.GetCustomAttributes(oAssembly)
                If TypeOf oAttribute Is System.Reflection.AssemblyFileVersionAttribute Then
                    Dim oAssemblyFileVersionAttribute = DirectCast(oAttribute, System.Reflection.AssemblyFileVersionAttribute)
                    sVersion = oAssemblyFileVersionAttribute.Version
                    Exit For
                End If
            Next
            Return sVersion

        End Get
    End Property

    Public ReadOnly Property NewVersion As String
        Get
            Return CStr(Config.NewVersion("Version"))
        End Get
    End Property
    Public ReadOnly Property NewVersionLatest As String
        Get
            Return CStr(Config.NewVersion("LatestVersion"))
        End Get
    End Property
    Public ReadOnly Property NewVersionBetaLatest As String
        Get
            Return CStr(Config.NewVersion("BetaLatestVersion"))
        End Get
    End Property

    Public ReadOnly Property SupportDetails As SupportConfiguration
        Get
            Return Config.SupportDetails
        End Get
    End Property

    Public ReadOnly Property NewVersionURL As String
        Get
            Try
                Dim sURL As String = CStr(Config.NewVersion("URL"))
                ' A relative path from the configuration is made absolute with the firm URL. For
                ' example, "/setup" with Config.URL "U" becomes "U/setup".
                If sURL.StartsWith("/") Then
                    sURL = Config.URL & sURL
                End If
                Return sURL
            Catch
                ' Any failure reading or converting the entry yields an empty string instead of an
                ' exception.
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property NewVersionBetaURL As String
        Get
            Try
                Dim sURL As String = CStr(Config.NewVersion("BetaURL"))
                If sURL.StartsWith("/") Then
                    sURL = Config.URL & sURL
                End If
                Return sURL
            Catch
                Return ""
            End Try
        End Get
    End Property
    Friend ReadOnly Property NewVersionUpgradeURL As String
        Get
            Try
                Dim sURL As String = CStr(Config.NewVersion("UpgradeURL"))
                If sURL.StartsWith("/") Then
                    sURL = Config.URL & sURL
                End If
                Return sURL
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property NewVersionAvailable As Boolean
        Get
            Dim sNewVersion As String = CStr(Config.NewVersion("Version"))
            ' True only if the configured version parses and is later than the running assembly's
            ' file version.
            Return IsNewerVersion(sNewVersion)
        End Get
    End Property
    Public ReadOnly Property NewVersionLatestAvailable As Boolean
        Get
            Dim sNewVersion As String = CStr(Config.NewVersion("LatestVersion"))
            Return IsNewerVersion(sNewVersion)
        End Get
    End Property
    Public ReadOnly Property NewVersionBetaLatestAvailable As Boolean
        Get
            Dim sNewVersion As String = CStr(Config.NewVersion("BetaLatestVersion"))
            Return IsNewerVersion(sNewVersion)
        End Get
    End Property

    Public ReadOnly Property NewVersionRequired As Boolean
        Get
            Dim sNewVersion As String = CStr(Config.NewVersion("MinVersion"))
            ' MinVersion is the oldest version the server accepts. When it is newer than the
            ' running build, an upgrade is required.
            Return IsNewerVersion(sNewVersion)
        End Get
    End Property

    Public Function IsNewerVersion(psNewVersion As String) As Boolean
        Try
            Dim sNewVersion As String = psNewVersion

            ' The new version needs at least three dot-separated numbers, and a fourth (build) is
            ' optional. Fewer parts or a non-numeric part throws and ends in False.
            Dim asNewVersionSplit() As String = Split(sNewVersion, ".")
            Dim iNewMajor As Integer = Convert.ToInt32(asNewVersionSplit(0))
            Dim iNewMinor As Integer = Convert.ToInt32(asNewVersionSplit(1))
            Dim iNewRevision As Integer = Convert.ToInt32(asNewVersionSplit(2))
            Dim iNewBuild As Integer = 0
            If asNewVersionSplit.Length > 3 Then
                iNewBuild = Convert.ToInt32(asNewVersionSplit(3))
            End If

            Const UNKNOWN_NUMBER As String = "0.0.0.0"
            Dim oAssembly As Reflection.Assembly = Assembly.GetExecutingAssembly()
            Dim sVersion As String = UNKNOWN_NUMBER
            For Each oAttribute In Attribute.GetCustomAttributes(oAssembly)
                If TypeOf oAttribute Is System.Reflection.AssemblyFileVersionAttribute Then
                    Dim oAssemblyFileVersionAttribute = DirectCast(oAttribute, System.Reflection.AssemblyFileVersionAttribute)
                    sVersion = oAssemblyFileVersionAttribute.Version
                    Exit For
                End If
            Next

            Dim asVersionSplit() As String = Split(sVersion, ".")
            Dim iCurrentMajor As Integer = Convert.ToInt32(asVersionSplit(0))
            Dim iCurrentMinor As Integer = Convert.ToInt32(asVersionSplit(1))
            Dim iCurrentRevision As Integer = Convert.ToInt32(asVersionSplit(2))
            Dim iCurrentBuild As Integer = 0
            ' A three-part assembly version has no element 3. The exception is swallowed here so
            ' the current build counts as 0.
            Try
                iCurrentBuild = Convert.ToInt32(asVersionSplit(3))
            Catch ex As Exception
            End Try

            If iNewMajor > iCurrentMajor Then Return True
            If iNewMajor = iCurrentMajor AndAlso iNewMinor > iCurrentMinor Then Return True
            If iNewMajor = iCurrentMajor AndAlso iNewMinor = iCurrentMinor AndAlso iNewRevision > iCurrentRevision Then Return True
            If iNewMajor = iCurrentMajor AndAlso iNewMinor = iCurrentMinor AndAlso iNewRevision = iCurrentRevision AndAlso iNewBuild > iCurrentBuild Then Return True
            Return False
        Catch
            ' Any parse error in either version reports "not newer", so a missing or malformed
            ' configured version never triggers an upgrade.
            Return False
        End Try
    End Function

    Public ReadOnly Property Logo As Image
        Get
            ' Loads on first access only. A failed download is not retried, because the flag is
            ' cleared either way.
            If moLogo Is Nothing AndAlso mbLogo Then
                moLogo = GetBrandingImage("logo.jpg")
                mbLogo = False
            End If
            Return moLogo
        End Get
    End Property
    Public ReadOnly Property Icon As Icon
        Get
            If moIcon Is Nothing AndAlso mbIcon Then
                moIcon = GetBrandingIcon("icon.ico")
                mbIcon = False
            End If
            Return moIcon
        End Get
    End Property

    Private msBrandName As String = ""
    Private msServerName As String = ""
    Private msServerVersion As String = ""
    Public ReadOnly Property BrandName As String
        Get
            Return msBrandName
        End Get
    End Property
    Public ReadOnly Property ServerName As String
        Get
            Return msServerName
        End Get
    End Property
    Friend ReadOnly Property ServerVersion As String
        Get
            Return msServerVersion
        End Get
    End Property
    Public Function IsServerVersionAtLeast(psVersion As String) As Boolean
        ' Compares packed numbers from GetVersion. Before login mlServerVersion is 0, so this is
        ' False for any version that packs above 0.
        Return mlServerVersion >= GetVersion(psVersion)
    End Function

    ''' <summary>
    ''' Defaults that apply until InitialiseConnectionData copies the server's password policy.
    ''' </summary>
    Private mbPwdComplexity As Boolean = True
    Private miPwdExpireDays As Integer = 90
    Private miPwdHistoryDays As Integer = 90
    Public ReadOnly Property PwdComplexity As Boolean
        Get
            Return mbPwdComplexity
        End Get
    End Property
    Public ReadOnly Property PwdExpireDays As Integer
        Get
            Return miPwdExpireDays
        End Get
    End Property
    Public ReadOnly Property PwdHistoryDays As Integer
        Get
            Return miPwdHistoryDays
        End Get
    End Property
    Public Function CheckPasswordComplexity(psUsername As String, psNewPassword As String) As String
        ' Argument order differs from this method's own: Password.CheckComplexity takes the
        ' password first, then the username.
        Return Password.CheckComplexity(psNewPassword, psUsername, PwdComplexity)
    End Function
    Public Function GetPasswordComplexityDescription() As Xml.XmlDocument
        Return Password.ComplexityDescription(PwdComplexity, PwdExpireDays, PwdHistoryDays)
    End Function
    Friend Function GetPasswordComplexityDescriptionDisplay() As String
        Return Password.ComplexityDescriptionDisplay(PwdComplexity, PwdExpireDays, PwdHistoryDays)
    End Function
    Public Shared Function IsAlpha() As Boolean
        Dim sON As String = System.Configuration.ConfigurationManager.AppSettings("Beta")
        ' Only the value "ALPHA", in any letter case, enables alpha. An unset or empty setting
        ' returns False.
        Select Case UCase(sON)
            Case ""
                Return False
            Case "ALPHA"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Public Shared Function IsBeta() As Boolean
        Dim sON As String = System.Configuration.ConfigurationManager.AppSettings("Beta")
        ' Any non-empty value enables beta, "ALPHA" included, so alpha always implies beta.
        Select Case UCase(sON)
            Case ""
                Return False
            Case "ALPHA"
                Return True
            Case Else
                Return True
        End Select
    End Function
    Public Shared Function IsUPLTheoBeta() As Boolean
        Return IsBeta()
    End Function
    Public Property SubmissionRevisionDisabled As Boolean

    Friend Sub New(poHost As Host, penServerType As APIServerType, psSpecificServer As String)
        moHost = poHost
        ServerType = penServerType
        SpecificServer = psSpecificServer
        ' Alpha is tested first because IsBeta is also True whenever alpha is on.
        If IsAlpha() Then
            Trace.WriteLine("Host::Settings ALPHA is enabled", "Error")
        ElseIf IsBeta() Then
            Trace.WriteLine("Host::Settings BETA is enabled", "Error")
        Else
            Trace.WriteLine("Host::Settings BETA is disabled", "T4APIPlus")
        End If
        ' Throws on any configuration failure, so a Settings object is never constructed without a
        ' loaded configuration.
        GetServerConfig()
    End Sub
    Private Sub GetServerConfig()
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("Settings::GetServerConfig", "T4APIPlus")
        Try
            Dim sFirm As String = System.Web.HttpUtility.UrlEncode(moHost.UserData.Firm)
            Dim sUsername As String = System.Web.HttpUtility.UrlEncode(moHost.UserData.Username)
            Dim sAppName As String = System.Web.HttpUtility.UrlEncode(moHost.UserData.AppName)
            ' Firm, user and app are URL-encoded before going into the query, and the server type
            ' is sent as its integer value.
            Dim oXMLConfig As Xml.XmlDocument = GetServerFile($"GetServers.aspx?firm={sFirm}&user={sUsername}&app={sAppName}&sys={CInt(ServerType)}")
            If Not oXMLConfig Is Nothing Then
                ' Only top-level elements are examined, and a loaded XML document has a single
                ' root element.
                For Each oNode As Xml.XmlNode In oXMLConfig.ChildNodes
                    If oNode.NodeType = Xml.XmlNodeType.Element Then
                        Select Case oNode.Name
                            Case "T4API"
                                Dim sFailReason As String = XMLUtil.GetAttribute(oNode, "FailReason", "")
                                ' An empty FailReason means the server accepted the request and
                                ' the node holds the configuration. A non-empty reason aborts with
                                ' that reason.
                                If String.IsNullOrEmpty(sFailReason) Then
                                    moConfig = New APIConfiguration
                                    moConfig.Load(Me, oNode)
                                Else
                                    Trace.WriteLine("Settings::GetServerConfig Config file request failed: " & sFailReason, "Error")
                                    Throw New Exception("Unable to get server configuration: " & sFailReason)
                                End If
                            ' An html root means a web page came back instead of configuration.
                            ' Its text in the paragraph with id "apimsg" becomes the exception
                            ' message. Without that paragraph, the missing-T4API check below
                            ' raises the error.
                            Case "html"
                                Dim oField As Xml.XmlNode = oXMLConfig.SelectSingleNode("//p[@id='apimsg']")
                                If oField IsNot Nothing Then
                                    Dim sMsg As String = oField.InnerText.Trim
                                    Trace.WriteLine("Host::GetServerConfig HTML: " & sMsg, "Error")
                                    Throw New Exception(sMsg)
                                End If
                        End Select
                    End If
                Next
                If Not moConfig Is Nothing Then
                    If goSwitchTrace.TraceInfo Then
                        Trace.WriteLine("Settings::GetServerConfig NewVersionAvailable: " & NewVersionAvailable & ", NewVersionRequired: " & NewVersionRequired, "T4APIPlus")
                    End If
                Else
                    Trace.WriteLine("Settings::GetServerConfig No T4API node", "Error")
                    ' Reached when the document held no usable T4API node, including an html page
                    ' without the expected message.
                    Throw New Exception("Unable to process server configuration")
                End If
            Else
                Trace.WriteLine("Settings::GetServerConfig Config file not found", "Error")
                Throw New Exception("Unable to connect to server")
            End If
        Catch ex As Exception
            Trace.WriteLine("Settings::GetServerConfig Error: " & ex.ToString, "Error")
            ' Rethrows after tracing, so the original exception reaches the constructor's caller.
            Throw
        End Try
    End Sub

    Private Function GetServerFile(psFilename As String) As Xml.XmlDocument

        Dim oXML As Xml.XmlDocument = Nothing
        Dim sXML As String = ""
        ' Providers are tried in list order, and the first one whose response parses as XML wins.
        For Each oProvider As BestInternetProvider.InternetProvider In BestInternetProvider.GetInternetProviderList(True)
            msServerURL = oProvider.GetServerURL(ServerType)
            Dim sFileURL As String = $"{msServerURL}/Servers/{psFilename}"
            sXML = GetServerConfigFile(sFileURL, True)
            If sXML <> "" Then
                Try
                    ' Cuts everything after the first closing T4API tag. Trailing content would
                    ' otherwise make LoadXml reject the document.
                    Dim iIndex As Integer = sXML.IndexOf("</T4API>")
                    If iIndex > 0 Then
                        If iIndex + "</T4API>".Length < sXML.Length Then
                            Dim sCapture As String = sXML.Substring(0, iIndex + "</T4API>".Length)
                            Trace.WriteLine("Settings::GetServerFile Removing content after closing </T4API> tag: " & sXML.Substring(iIndex + "</T4API>".Length), "Warning")
                            sXML = sCapture
                        End If
                    End If
                    Dim oXMLConfig As New Xml.XmlDocument
                    oXMLConfig.LoadXml(sXML)
                    Tracing.InfoTrace($"Settings::GetServerFile Received:{Environment.NewLine}{XMLUtil.FormatXML(sXML)}")
                    oXML = oXMLConfig
                    ' Stops at the first parsed document, leaving msServerURL set to that
                    ' provider's URL.
                    Exit For
                Catch ex As Exception
                    ' A parse failure is traced and the next provider is tried.
                    Trace.WriteLine($"Settings::GetServerFile [{sFileURL}], XML: [{sXML}], Error: {ex.ToString}", "Error")
                End Try
            Else
                Trace.WriteLine($"Settings::GetServerFile [{sFileURL}] returned nothing", "T4APIPlus")
            End If
        Next
        ' Nothing when every provider returned nothing or unparseable XML.
        Return oXML

    End Function

    Private Function GetServerConfigFile(psURL As String, pbImportant As Boolean) As String
        Dim sResponse As String = ""
        Try
            Dim oWebStream As IO.MemoryStream = GetWebServerData(psURL, pbImportant)
            If oWebStream IsNot Nothing Then
                Dim oStreamReader As New IO.StreamReader(oWebStream)
                ' The response is trimmed. An empty string comes back when there is no stream or
                ' any error occurs, and GetServerFile treats that as "returned nothing".
                sResponse = oStreamReader.ReadToEnd.Trim
            Else
                Trace.WriteLine($"Settings::GetServerConfigFile [{psURL}] returned nothing", "T4APIPlus")
            End If
        Catch ex As Exception
            Trace.WriteLine($"Settings::GetServerConfigFile [{psURL}] Error: {ex.ToString}", "Error")
        End Try
        Return sResponse
    End Function
    Private Function GetWebServerData(psURL As String, pbImportant As Boolean) As IO.MemoryStream
        Dim oWebStream As IO.MemoryStream = Nothing
        Dim oWebResponse As System.Net.WebResponse = Nothing
        Dim oDataStream As IO.Stream = Nothing
        Try
            ' The dt parameter is joined with "&" if the URL already has a query, otherwise with
            ' "?".
            If psURL.Contains("?") Then
                psURL &= "&"
            Else
                psURL &= "?"
            End If
            ' The tick count makes each request URL distinct, so an earlier cached response is not
            ' reused.
            psURL &= $"dt={HighResolutionDateTime.Now.Ticks}"
            Trace.WriteLine("Settings::GetWebServerData URL: [" & psURL & "]", "T4APIPlus")

            Dim oRequest = System.Net.WebRequest.Create(psURL)
            ' Ten-second timeout, in milliseconds.
            oRequest.Timeout = 10000
            oWebResponse = oRequest.GetResponse()
            oDataStream = oWebResponse.GetResponseStream()

            Dim iLength As Integer = 10 * 1024
            ' VB array bounds are inclusive, so this allocates iLength + 1 bytes. Each read asks
            ' for at most iLength of them.
            Dim aiBytes(iLength) As Byte
            oWebStream = New IO.MemoryStream
            Do
                Dim iRead As Integer = oDataStream.Read(aiBytes, 0, iLength)
                If iRead > 0 Then
                    Trace.WriteLine($"Settings::GetWebServerData Read [{iRead}], url: {psURL}", "T4APIPlus")
                    oWebStream.Write(aiBytes, 0, iRead)
                Else
                    Exit Do
                End If
            Loop
            ' Rewound so that callers read the copied data from the start.
            oWebStream.Seek(0, IO.SeekOrigin.Begin)

        Catch ex As Exception
            ' The flag only chooses the trace category. Either way the error is swallowed, and a
            ' failure before the memory stream is created returns Nothing.
            If pbImportant Then
                Trace.WriteLine("Settings::GetWebServerData [" & psURL & "] Error: " & ex.ToString, "Error")
            Else
                Trace.WriteLine("Settings::GetWebServerData [" & psURL & "] Error: " & ex.ToString, "T4APIPlus")
            End If
        Finally
            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch ex As Exception
                End Try
            End If
            If Not oWebResponse Is Nothing Then
                Try
                    oWebResponse.Close()
                Catch ex As Exception
                End Try
            End If
        End Try
        Return oWebStream
    End Function

    Public Function GetBrandingImage(psFilename As String) As Image
        Dim oImage As Image = Nothing
        Try
            ' Branding files are fetched per firm from the provider URL chosen during
            ' construction.
            Dim sBrandingURL As String = $"{msServerURL}/Branding/{moHost.UserData.Firm}/{psFilename}"
            Dim oFileStream As IO.MemoryStream = GetWebServerData(sBrandingURL, False)
            If oFileStream IsNot Nothing Then
                oImage = Image.FromStream(oFileStream)
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("Brand::GetBrandingImage [" & psFilename & "] not found", "T4APIPlus")
            End If
        Catch ex As Exception
            Trace.WriteLine("Brand::GetBrandingImage Error: " & ex.ToString, "Error")
        End Try
        Return oImage
    End Function
    Public Function GetBrandingIcon(psFilename As String) As Icon
        Dim oIcon As Icon = Nothing
        Try
            Dim sBrandingURL As String = $"{msServerURL}/Branding/{moHost.UserData.Firm}/{psFilename}"
            Dim oFileStream As IO.MemoryStream = GetWebServerData(sBrandingURL, False)
            If oFileStream IsNot Nothing Then
                ' Any decoding failure is caught below and yields Nothing.
                oIcon = New Icon(oFileStream)
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("Brand::GetBrandingIcon [" & psFilename & "] not found", "T4APIPlus")
            End If
        Catch ex As Exception
            Trace.WriteLine("Brand::GetBrandingIcon Error: " & ex.ToString, "Error")
        End Try
        Return oIcon
    End Function

    ''' <summary>
    ''' Called with the login response. It fills the values that until now held defaults, then tells
    ''' the server which application is connected.
    ''' </summary>
    Friend Sub InitialiseConnectionData(poMessage As DALLEDEX.Messages.MsgLoginResponse2)
        msBrandName = poMessage.BrandName
        msServerName = poMessage.ServerName
        msServerVersion = poMessage.ServerVersion
        mbPwdComplexity = poMessage.PwdComplexity
        miPwdExpireDays = poMessage.PwdExpireDays
        miPwdHistoryDays = poMessage.PwdHistoryDays
        ' Packed once here so that IsServerVersionAtLeast compares plain numbers.
        mlServerVersion = GetVersion(poMessage.ServerVersion)

        Dim oMessage As New DALLEDEX.Messages.MsgConnectionSettings
        oMessage.Application = Messages.Application.T4APIPlus
        moHost.SendMessage(oMessage, False)

    End Sub

    Private Function GetVersion(psVersion As String) As Long
        Dim asVersion() As String = psVersion.Split("."c)
        If asVersion.Length < 3 Then
            Return 0
        End If
        ' Packs the first three parts as five-digit fields and ignores a fourth. For example,
        ' "3.12.7" gives "000030001200007", which is 30001200007. Fewer than three parts gives 0.
        Return Convert.ToInt64(Format(Convert.ToInt32(asVersion(0)), "00000") &
                               Format(Convert.ToInt32(asVersion(1)), "00000") &
                               Format(Convert.ToInt32(asVersion(2)), "00000"))
    End Function
End Class

Public Class SnapshotResponse
    Public Property ConnectionId As String = ""
    Public Property Success As Boolean
    Public Property Message As String = ""

    Public Overrides Function ToString() As String
        Return $"ConnectionId: {ConnectionId}, Success: {Success}, Message: {Message}"
    End Function
End Class
