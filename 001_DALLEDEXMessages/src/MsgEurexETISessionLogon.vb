' Represents a session logon request as public fields and converts it between those fields, a
' versioned binary layout and an XML trace. BuildMessageBytes and ParseMessageBytes choose a
' layout from MessageVersion. They must visit the fields in exactly the same order and with the
' same widths, because the binary form has no field tags and only position identifies a value.
' Version 1 and every version in the large group share one layout, while version 150 carries only
' the first four fields. BuildMessageXML emits every field whatever the version, with the password
' masked.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Common
Imports T4.T4Tools
Imports T4.Config

<CLSCompliant(False)>
Public Class MsgEurexETISessionLogon : Inherits MsgEurexETIBase 

  ''' <summary>
  ''' Used to compose a logon for sending; the caller sets the public fields afterwards.
  ''' </summary>
  Sub New()
    MyBase.New(Messages.MessageType.EurexETISessionLogon, Messages.MessageCategory.Misc)
  End Sub

  ''' <summary>
  ''' Wraps received bytes by handing the version and data to the base constructor; MessageVersion
  ''' then decides which layout ParseMessageBytes applies.
  ''' </summary>
  Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(Messages.MessageType.EurexETISessionLogon, Messages.MessageCategory.Misc, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets every logon field to Nothing after the base fields, so each nullable number and string
  ''' starts out unset rather than zero or empty.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    HeartBtInt = Nothing
    PartyIDSessionID = Nothing
    DefaultCstmApplVerID = Nothing
    Password = Nothing
    ApplUsageOrders = Nothing
    ApplUsageQuotes = Nothing
    OrderRoutingIndicator = Nothing
    FIXEngineName = Nothing
    FIXEngineVersion = Nothing
    FIXEngineVendor = Nothing
    ApplicationSystemName = Nothing
    ApplicationSystemVersion = Nothing
    ApplicationSystemVendor = Nothing
  End Sub


  ''' <summary>
  ''' Writes the request header and then the fields into a memory stream in wire order. A
  ''' MessageVersion that matches no Case writes nothing, so an empty array is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lMsgStream As MemoryStream = New MemoryStream()
    Dim lWriter As BinaryWriter = New BinaryWriter(lMsgStream, Encoding.UTF8)
    Select Case Me.MessageVersion
      
        ' Version 1 and the next group produce identical bytes: two 32-bit values, the string
        ' fields at the widths given, three char fields, and 3 pad bytes at the end.
        Case 1
          WriteRequestHeader(lWriter)
          ETIWriteUInt32(lWriter, HeartBtInt)
          ETIWriteUInt32(lWriter, PartyIDSessionID)
          ' The number is the field width handed to the helper. The password gets 32 while the
          ' other strings get 30, and ParseMessageBytes must pass the same widths.
          ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
          ETIWriteTerminableString(lWriter, Password, 32)
          ETIWriteChar(lWriter, ApplUsageOrders)
          ETIWriteChar(lWriter, ApplUsageQuotes)
          ETIWriteChar(lWriter, OrderRoutingIndicator)
          ETIWriteTerminableString(lWriter, FIXEngineName, 30)
          ETIWriteTerminableString(lWriter, FIXEngineVersion, 30)
          ETIWriteTerminableString(lWriter, FIXEngineVendor, 30)
          ETIWriteTerminableString(lWriter, ApplicationSystemName, 30)
          ETIWriteTerminableString(lWriter, ApplicationSystemVersion, 30)
          ETIWriteTerminableString(lWriter, ApplicationSystemVendor, 30)
          ETIWritePad(lWriter, 3)

        Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141
          WriteRequestHeader(lWriter)
          ETIWriteUInt32(lWriter, HeartBtInt)
          ETIWriteUInt32(lWriter, PartyIDSessionID)
          ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
          ETIWriteTerminableString(lWriter, Password, 32)
          ETIWriteChar(lWriter, ApplUsageOrders)
          ETIWriteChar(lWriter, ApplUsageQuotes)
          ETIWriteChar(lWriter, OrderRoutingIndicator)
          ETIWriteTerminableString(lWriter, FIXEngineName, 30)
          ETIWriteTerminableString(lWriter, FIXEngineVersion, 30)
          ETIWriteTerminableString(lWriter, FIXEngineVendor, 30)
          ETIWriteTerminableString(lWriter, ApplicationSystemName, 30)
          ETIWriteTerminableString(lWriter, ApplicationSystemVersion, 30)
          ETIWriteTerminableString(lWriter, ApplicationSystemVendor, 30)
          ETIWritePad(lWriter, 3)

        ' Version 150 stops after the password and ends with 2 pad bytes instead of 3. The usage
        ' flags, routing indicator, and engine and application fields are not written even when
        ' they are set.
        Case 150
          WriteRequestHeader(lWriter)
          ETIWriteUInt32(lWriter, HeartBtInt)
          ETIWriteUInt32(lWriter, PartyIDSessionID)
          ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
          ETIWriteTerminableString(lWriter, Password, 32)
          ETIWritePad(lWriter, 2)

    End Select

    Return lMsgStream.ToArray()
  End Function

  ''' <summary>
  ''' Mirrors BuildMessageBytes field for field, so changing a width or the order in one method
  ''' without the other shifts every later value. For an unlisted version, no field is assigned.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim lMsgStream As MemoryStream = New MemoryStream(pbData)
    Dim lReader As BinaryReader = New BinaryReader(lMsgStream, Encoding.UTF8)
    Select Case Me.MessageVersion
      
        Case 1
          ReadRequestHeader(lReader)
          HeartBtInt = ETIReadUInt32(lReader)
          PartyIDSessionID = ETIReadUInt32(lReader)
          DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
          Password = ETIReadTerminableString(lReader, 32)
          ApplUsageOrders = ETIReadChar(lReader)
          ApplUsageQuotes = ETIReadChar(lReader)
          OrderRoutingIndicator = ETIReadChar(lReader)
          FIXEngineName = ETIReadTerminableString(lReader, 30)
          FIXEngineVersion = ETIReadTerminableString(lReader, 30)
          FIXEngineVendor = ETIReadTerminableString(lReader, 30)
          ApplicationSystemName = ETIReadTerminableString(lReader, 30)
          ApplicationSystemVersion = ETIReadTerminableString(lReader, 30)
          ApplicationSystemVendor = ETIReadTerminableString(lReader, 30)
          ETIReadPad(lReader, 3)

        Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141
          ReadRequestHeader(lReader)
          HeartBtInt = ETIReadUInt32(lReader)
          PartyIDSessionID = ETIReadUInt32(lReader)
          DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
          Password = ETIReadTerminableString(lReader, 32)
          ApplUsageOrders = ETIReadChar(lReader)
          ApplUsageQuotes = ETIReadChar(lReader)
          OrderRoutingIndicator = ETIReadChar(lReader)
          FIXEngineName = ETIReadTerminableString(lReader, 30)
          FIXEngineVersion = ETIReadTerminableString(lReader, 30)
          FIXEngineVendor = ETIReadTerminableString(lReader, 30)
          ApplicationSystemName = ETIReadTerminableString(lReader, 30)
          ApplicationSystemVersion = ETIReadTerminableString(lReader, 30)
          ApplicationSystemVendor = ETIReadTerminableString(lReader, 30)
          ETIReadPad(lReader, 3)

        ' Only four fields are read here, so the remaining fields keep whatever value they held
        ' before the parse.
        Case 150
          ReadRequestHeader(lReader)
          HeartBtInt = ETIReadUInt32(lReader)
          PartyIDSessionID = ETIReadUInt32(lReader)
          DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
          Password = ETIReadTerminableString(lReader, 32)
          ETIReadPad(lReader, 2)

    End Select

  End Sub

  ''' <summary>
  ''' Builds one element named after MessageType, holding the request header and one attribute per
  ''' field, including fields the current version does not carry.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lDoc As XmlDocument = New XmlDocument
    Dim lRoot As XmlNode = lDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lDoc.AppendChild(lRoot)
    TraceRequestHeader(lRoot)
    XMLUtil.SaveAttribute(lRoot, NameOf(HeartBtInt), HeartBtInt)
    XMLUtil.SaveAttribute(lRoot, NameOf(PartyIDSessionID), PartyIDSessionID)
    XMLUtil.SaveAttribute(lRoot, NameOf(DefaultCstmApplVerID), DefaultCstmApplVerID)
    ' The password text never reaches the trace: a set password appears as four asterisks, and an
    ' unset one is passed on as Nothing.
    XMLUtil.SaveAttribute(lRoot, NameOf(Password), If(Password Is Nothing, Nothing, "****"))
    XMLUtil.SaveAttribute(lRoot, NameOf(ApplUsageOrders), ApplUsageOrders)
    XMLUtil.SaveAttribute(lRoot, NameOf(ApplUsageQuotes), ApplUsageQuotes)
    XMLUtil.SaveAttribute(lRoot, NameOf(OrderRoutingIndicator), OrderRoutingIndicator)
    XMLUtil.SaveAttribute(lRoot, NameOf(FIXEngineName), FIXEngineName)
    XMLUtil.SaveAttribute(lRoot, NameOf(FIXEngineVersion), FIXEngineVersion)
    XMLUtil.SaveAttribute(lRoot, NameOf(FIXEngineVendor), FIXEngineVendor)
    XMLUtil.SaveAttribute(lRoot, NameOf(ApplicationSystemName), ApplicationSystemName)
    XMLUtil.SaveAttribute(lRoot, NameOf(ApplicationSystemVersion), ApplicationSystemVersion)
    XMLUtil.SaveAttribute(lRoot, NameOf(ApplicationSystemVendor), ApplicationSystemVendor)
    Return lRoot.OuterXml
  End Function

  ''' <summary>
  ''' Fixed True for every version.
  ''' </summary>
  Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Numeric fields are nullable so that Nothing can mean "not set", which is distinct from a real
  ''' zero.
  ''' </summary>
  Public HeartBtInt As System.Nullable(Of UInt32)
  Public PartyIDSessionID As System.Nullable(Of UInt32)
  Public DefaultCstmApplVerID As String
  Public Password As String
  Public ApplUsageOrders As System.Nullable(Of Char)
  Public ApplUsageQuotes As System.Nullable(Of Char)
  Public OrderRoutingIndicator As System.Nullable(Of Char)
  Public FIXEngineName As String
  Public FIXEngineVersion As String
  Public FIXEngineVendor As String
  Public ApplicationSystemName As String
  Public ApplicationSystemVersion As String
  Public ApplicationSystemVendor As String

End Class
