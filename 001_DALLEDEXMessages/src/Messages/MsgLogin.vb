Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Logs a user in: the application, its licence, the client machine and the credentials.
''' </summary>
Public Class MsgLogin
  Inherits Message

  ''' <summary>
  ''' The version this class writes. The constructor for received bytes passes it to the base next
  ''' to the version those bytes came with.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Firm As String
  Public AppName As String
  Public AppLicense As String
  Public Culture As String
  Public OSPlatform As String
  Public OSVersion As String
  Public Version As String
  Public AutoAccountSubscribe As Boolean
  Public UserSettingsFile As String
  Public ClientIP As String
  Public MACAddress As String
  Public VirtualMachine As Boolean
  ''' <summary>
  ''' Four ping counts sent with the login. InitMessageData and ReadFields each store a fresh
  ''' instance here, so WriteFields calls its Write without a null check.
  ''' </summary>
  Public InternetProviders As MsgLogin.InternetProviderPings
  Public Username As String
  Public Password As String
  Public NewPassword As String
  Public FirstLogin As Boolean
  Public AdditionalUser As Boolean
  Public APISystem As APISystem

  Public Sub New()
    MyBase.New(MessageType.Login, MessageCategory.Misc, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds the message from received bytes. piMessageVersion is the version those bytes were
  ''' written with, and mciMessageVersion is the one this class writes.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.Login, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Four integer counts, each sent as a 7-bit int in declared order. All start at 0, so a count
  ''' that was never set is sent as 0.
  ''' </summary>
  Public Class InternetProviderPings
    Public Internap As Integer = 0
    Public Level3 As Integer = 0
    Public Yipes As Integer = 0
    Public ATT As Integer = 0

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      Write7BitInt(w, Internap)
      Write7BitInt(w, Level3)
      Write7BitInt(w, Yipes)
      Write7BitInt(w, ATT)
    End Sub

    ''' <summary>
    ''' Must read the four counts in the same order Write sends them, or every later field of the
    ''' login is misread.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      Internap = Read7BitInt(r)
      Level3 = Read7BitInt(r)
      Yipes = Read7BitInt(r)
      ATT = Read7BitInt(r)
    End Sub

    ''' <summary>
    ''' Adds a child element named psName under poParent and puts the four counts on it as
    ''' attributes. In the login XML the pings therefore sit in their own element rather than as
    ''' attributes of the message.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "Internap", Internap)
      SaveAttribute(node, "Level3", Level3)
      SaveAttribute(node, "Yipes", Yipes)
      SaveAttribute(node, "ATT", ATT)
    End Sub
  End Class

    ''' <summary>
    ''' The bytes with the passwords hidden, for the connection log.
    ''' </summary>
    Public Overrides Function GetScrubbedBytes(ByVal pbData() As Byte) As Byte()
      ' Parses pbData into a separate MsgLogin at this message's version. The masking then touches
      ' only the copy, and this instance's fields keep their values.
      Dim loCopy As New MsgLogin(MessageVersion, pbData)
      ' With no password and no new password, the input array itself is returned and no rebuild is
      ' done.
      If loCopy.Password = "" AndAlso loCopy.NewPassword = "" Then Return pbData
      ' An empty password stays empty, so the log still shows whether one was sent. A set one
      ' becomes *** whatever its length.
      If loCopy.Password <> "" Then loCopy.Password = "***"
      If loCopy.NewPassword <> "" Then loCopy.NewPassword = "***"
      ' Marks the copy's bytes out of date after its fields changed, as each setter in
      ' MsgMarketDepthD does, so that Bytes reflects the masked values.
      loCopy.Unprepared()
      Return loCopy.Bytes
    End Function
  
  ''' <summary>
  ''' Gives every string an empty value and every flag False. The pings get a new object and
  ''' APISystem starts at None.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Firm = ""
    AppName = ""
    AppLicense = ""
    Culture = ""
    OSPlatform = ""
    OSVersion = ""
    Version = ""
    AutoAccountSubscribe = False
    UserSettingsFile = ""
    ClientIP = ""
    MACAddress = ""
    VirtualMachine = False
    InternetProviders = New MsgLogin.InternetProviderPings
    Username = ""
    Password = ""
    NewPassword = ""
    FirstLogin = False
    AdditionalUser = False
    APISystem = APISystem.None
  End Sub

  ''' <summary>
  ''' Wire layout of the login. ReadFields must read the same fields in the same order with the same
  ''' encodings, so a field added here must be added there at the same place. Strings go through
  ''' WriteShortString, flags through WriteBoolean, the pings through their own Write, and APISystem
  ''' as its integer value.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, Firm)
    WriteShortString(w, AppName)
    WriteShortString(w, AppLicense)
    WriteShortString(w, Culture)
    WriteShortString(w, OSPlatform)
    WriteShortString(w, OSVersion)
    WriteShortString(w, Version)
    WriteBoolean(w, AutoAccountSubscribe)
    WriteShortString(w, UserSettingsFile)
    WriteShortString(w, ClientIP)
    WriteShortString(w, MACAddress)
    WriteBoolean(w, VirtualMachine)
    InternetProviders.Write(w)
    WriteShortString(w, Username)
    WriteShortString(w, Password)
    WriteShortString(w, NewPassword)
    WriteBoolean(w, FirstLogin)
    WriteBoolean(w, AdditionalUser)
    Write7BitInt(w, CInt(APISystem))
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Firm = ReadShortString(r)
    AppName = ReadShortString(r)
    AppLicense = ReadShortString(r)
    Culture = ReadShortString(r)
    OSPlatform = ReadShortString(r)
    OSVersion = ReadShortString(r)
    Version = ReadShortString(r)
    AutoAccountSubscribe = ReadBoolean(r)
    UserSettingsFile = ReadShortString(r)
    ClientIP = ReadShortString(r)
    MACAddress = ReadShortString(r)
    VirtualMachine = ReadBoolean(r)
    ' A fresh instance is read into, so a pings object obtained before parsing keeps its old
    ' counts.
    InternetProviders = New MsgLogin.InternetProviderPings
    InternetProviders.Read(r, MessageVersion)
    Username = ReadShortString(r)
    Password = ReadShortString(r)
    NewPassword = ReadShortString(r)
    FirstLogin = ReadBoolean(r)
    AdditionalUser = ReadBoolean(r)
    ' CType from an integer doesn't check the enum, so a number the enum doesn't define is kept as
    ' that number.
    APISystem = CType(Read7BitInt(r), APISystem)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Firm", Firm)
    SaveAttribute(node, "AppName", AppName)
    SaveAttribute(node, "AppLicense", AppLicense)
    SaveAttribute(node, "Culture", Culture)
    SaveAttribute(node, "OSPlatform", OSPlatform)
    SaveAttribute(node, "OSVersion", OSVersion)
    SaveAttribute(node, "Version", Version)
    SaveAttribute(node, "AutoAccountSubscribe", AutoAccountSubscribe)
    SaveAttribute(node, "UserSettingsFile", UserSettingsFile)
    SaveAttribute(node, "ClientIP", ClientIP)
    SaveAttribute(node, "MACAddress", MACAddress)
    SaveAttribute(node, "VirtualMachine", VirtualMachine)
    InternetProviders.SaveXML(node, "InternetProviders")
    SaveAttribute(node, "Username", Username)
    SaveAttribute(node, "Password", Password)
    SaveAttribute(node, "NewPassword", NewPassword)
    SaveAttribute(node, "FirstLogin", FirstLogin)
    SaveAttribute(node, "AdditionalUser", AdditionalUser)
    ' In the XML, APISystem is saved by name rather than by the number used on the wire.
    SaveAttribute(node, "APISystem", APISystem.ToString)
  End Sub

  ''' <summary>
  ''' Writes the fields into an in-memory stream with UTF-8 string encoding and returns every byte
  ''' written.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named after MessageType, and only that element's OuterXml is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
