' Holds the session logon response and converts it between public fields, a versioned binary
' layout and an XML trace. BuildMessageBytes and ParseMessageBytes switch on MessageVersion across
' six Case groups. Version 1 and versions 2–40 share one layout, version 50 adds MarketID, and
' 60–110 add DefaultCstmApplVerSubID. Versions 111–131 add the key sequence number, key length and
' key, and 140–150 add PartitionID. The key's width comes from PublicKeyLen, so that field must be
' set before building, and it is read ahead of the key when parsing. The XML trace lists every
' field regardless of version.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Common
Imports T4.T4Tools
Imports T4.Config

<CLSCompliant(False)>
Public Class MsgEurexETISessionLogonResponse : Inherits MsgEurexETIBase 

  ''' <summary>
  ''' Used to compose a response; the caller fills the public fields before the bytes are built.
  ''' </summary>
  Sub New()
    MyBase.New(Messages.MessageType.EurexETISessionLogonResponse, Messages.MessageCategory.Misc)
  End Sub

  ''' <summary>
  ''' Hands the received version and bytes to the base constructor; MessageVersion selects the
  ''' layout ParseMessageBytes uses.
  ''' </summary>
  Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(Messages.MessageType.EurexETISessionLogonResponse, Messages.MessageCategory.Misc, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Also clears PartitionID, which only the 140–150 layouts write and read.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    ThrottleTimeInterval = Nothing
    ThrottleNoMsgs = Nothing
    ThrottleDisconnectLimit = Nothing
    HeartBtInt = Nothing
    SessionInstanceID = Nothing
    TradSesMode = Nothing
    DefaultCstmApplVerID = Nothing
    DefaultCstmApplVerSubID = Nothing
    MarketID = Nothing
    LatestPublicKeySeqNo = Nothing
    PublicKeyLen = Nothing
    PublicKey = Nothing
    PartitionID = Nothing
  End Sub


  ''' <summary>
  ''' Writes the response header, then the fields in wire order. For a version matching no Case
  ''' nothing is written, and an empty array is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lMsgStream As MemoryStream = New MemoryStream()
    Dim lWriter As BinaryWriter = New BinaryWriter(lMsgStream, Encoding.UTF8)
    Select Case Me.MessageVersion
      
        ' Versions 1 and 2–40 write the same bytes: a 64-bit interval, four 32-bit values, one
        ' byte for TradSesMode, a 30-wide string and 1 pad byte.
        Case 1
          WriteResponseHeader(lWriter)
          ETIWriteInt64(lWriter, ThrottleTimeInterval)
          ETIWriteUInt32(lWriter, ThrottleNoMsgs)
          ETIWriteUInt32(lWriter, ThrottleDisconnectLimit)
          ETIWriteUInt32(lWriter, HeartBtInt)
          ETIWriteUInt32(lWriter, SessionInstanceID)
          ETIWriteUInt8(lWriter, TradSesMode)
          ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
          ETIWritePad(lWriter, 1)

        Case 2, 25, 30, 40
          WriteResponseHeader(lWriter)
          ETIWriteInt64(lWriter, ThrottleTimeInterval)
          ETIWriteUInt32(lWriter, ThrottleNoMsgs)
          ETIWriteUInt32(lWriter, ThrottleDisconnectLimit)
          ETIWriteUInt32(lWriter, HeartBtInt)
          ETIWriteUInt32(lWriter, SessionInstanceID)
          ETIWriteUInt8(lWriter, TradSesMode)
          ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
          ETIWritePad(lWriter, 1)

        ' From version 50, a 16-bit MarketID sits between SessionInstanceID and TradSesMode, and
        ' the trailing pad grows to 7 bytes.
        Case 50
            WriteResponseHeader(lWriter)
            ETIWriteInt64(lWriter, ThrottleTimeInterval)
            ETIWriteUInt32(lWriter, ThrottleNoMsgs)
            ETIWriteUInt32(lWriter, ThrottleDisconnectLimit)
            ETIWriteUInt32(lWriter, HeartBtInt)
            ETIWriteUInt32(lWriter, SessionInstanceID)
            ETIWriteUInt16(lWriter, MarketID)
            ETIWriteUInt8(lWriter, TradSesMode)
            ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
            ETIWritePad(lWriter, 7)

        ' Adds the 5-wide DefaultCstmApplVerSubID right after the 30-wide application version id,
        ' written with ETIWriteString rather than the terminable helper. The trailing pad shrinks
        ' to 2 bytes.
        Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110
          WriteResponseHeader(lWriter)
          ETIWriteInt64(lWriter, ThrottleTimeInterval)
          ETIWriteUInt32(lWriter, ThrottleNoMsgs)
          ETIWriteUInt32(lWriter, ThrottleDisconnectLimit)
          ETIWriteUInt32(lWriter, HeartBtInt)
          ETIWriteUInt32(lWriter, SessionInstanceID)
          ETIWriteUInt16(lWriter, MarketID)
          ETIWriteUInt8(lWriter, TradSesMode)
          ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
          ETIWriteString(lWriter, DefaultCstmApplVerSubID, 5)
          ETIWritePad(lWriter, 2)

        ' LatestPublicKeySeqNo and PublicKeyLen are placed before MarketID, while the key itself
        ' comes last, so the length field written early and the key width used later are the same
        ' value.
        Case 111, 120, 121, 130, 131
          WriteResponseHeader(lWriter)
          ETIWriteInt64(lWriter, ThrottleTimeInterval)
          ETIWriteUInt32(lWriter, ThrottleNoMsgs)
          ETIWriteUInt32(lWriter, ThrottleDisconnectLimit)
          ETIWriteUInt32(lWriter, HeartBtInt)
          ETIWriteUInt32(lWriter, SessionInstanceID)
          ETIWriteUInt32(lWriter, LatestPublicKeySeqNo)
          ETIWriteUInt16(lWriter, PublicKeyLen)
          ETIWriteUInt16(lWriter, MarketID)
          ETIWriteUInt8(lWriter, TradSesMode)
          ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
          ETIWriteString(lWriter, DefaultCstmApplVerSubID, 5)
          ' PublicKeyLen.Value throws InvalidOperationException when PublicKeyLen is Nothing, so
          ' these versions need it set. For example, PublicKeyLen 400 writes 400 in the length
          ' field and passes 400 as the key width.
          ETIWriteString(lWriter, PublicKey, PublicKeyLen.Value)
          ETIWritePad(lWriter, 6)


                  ' A 16-bit PartitionID is inserted between the sub id and the key, and no
                  ' trailing pad follows the key.
                  Case 140, 141, 150
                      WriteResponseHeader(lWriter)
                      ETIWriteInt64(lWriter, ThrottleTimeInterval)
                      ETIWriteUInt32(lWriter, ThrottleNoMsgs)
                      ETIWriteUInt32(lWriter, ThrottleDisconnectLimit)
                      ETIWriteUInt32(lWriter, HeartBtInt)
                      ETIWriteUInt32(lWriter, SessionInstanceID)
                      ETIWriteUInt32(lWriter, LatestPublicKeySeqNo)
                      ETIWriteUInt16(lWriter, PublicKeyLen)
                      ETIWriteUInt16(lWriter, MarketID)
                      ETIWriteUInt8(lWriter, TradSesMode)
                      ETIWriteTerminableString(lWriter, DefaultCstmApplVerID, 30)
                      ETIWriteString(lWriter, DefaultCstmApplVerSubID, 5)
                      ETIWriteUInt16(lWriter, PartitionID)
                      ETIWriteString(lWriter, PublicKey, PublicKeyLen.Value)

          End Select

          Return lMsgStream.ToArray()
      End Function

      ''' <summary>
      ''' Reads the same layouts in the same order and widths as BuildMessageBytes. Fields outside
      ''' the chosen layout are not assigned here, and an unlisted version assigns none.
      ''' </summary>
      Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
          Dim lMsgStream As MemoryStream = New MemoryStream(pbData)
          Dim lReader As BinaryReader = New BinaryReader(lMsgStream, Encoding.UTF8)
          Select Case Me.MessageVersion
              
        Case 1
          ReadResponseHeader(lReader)
          ThrottleTimeInterval = ETIReadInt64(lReader)
          ThrottleNoMsgs = ETIReadUInt32(lReader)
          ThrottleDisconnectLimit = ETIReadUInt32(lReader)
          HeartBtInt = ETIReadUInt32(lReader)
          SessionInstanceID = ETIReadUInt32(lReader)
          TradSesMode = ETIReadUInt8(lReader)
          DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
          ETIReadPad(lReader, 1)

        Case 2, 25, 30, 40
          ReadResponseHeader(lReader)
          ThrottleTimeInterval = ETIReadInt64(lReader)
          ThrottleNoMsgs = ETIReadUInt32(lReader)
          ThrottleDisconnectLimit = ETIReadUInt32(lReader)
          HeartBtInt = ETIReadUInt32(lReader)
          SessionInstanceID = ETIReadUInt32(lReader)
          TradSesMode = ETIReadUInt8(lReader)
          DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
          ETIReadPad(lReader, 1)

        Case 50
            ReadResponseHeader(lReader)
            ThrottleTimeInterval = ETIReadInt64(lReader)
            ThrottleNoMsgs = ETIReadUInt32(lReader)
            ThrottleDisconnectLimit = ETIReadUInt32(lReader)
            HeartBtInt = ETIReadUInt32(lReader)
            SessionInstanceID = ETIReadUInt32(lReader)
            MarketID = ETIReadUInt16(lReader)
            TradSesMode = ETIReadUInt8(lReader)
            DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
            ETIReadPad(lReader, 7)

        Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110
          ReadResponseHeader(lReader)
          ThrottleTimeInterval = ETIReadInt64(lReader)
          ThrottleNoMsgs = ETIReadUInt32(lReader)
          ThrottleDisconnectLimit = ETIReadUInt32(lReader)
          HeartBtInt = ETIReadUInt32(lReader)
          SessionInstanceID = ETIReadUInt32(lReader)
          MarketID = ETIReadUInt16(lReader)
          TradSesMode = ETIReadUInt8(lReader)
          DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
          DefaultCstmApplVerSubID = ETIReadString(lReader, 5)
          ETIReadPad(lReader, 2)

        ' PublicKeyLen is read well before the key, so its value is already known when the key
        ' width is needed; a received length of 0 passes 0 as that width.
        Case 111, 120, 121, 130, 131
          ReadResponseHeader(lReader)
          ThrottleTimeInterval = ETIReadInt64(lReader)
          ThrottleNoMsgs = ETIReadUInt32(lReader)
          ThrottleDisconnectLimit = ETIReadUInt32(lReader)
          HeartBtInt = ETIReadUInt32(lReader)
          SessionInstanceID = ETIReadUInt32(lReader)
          LatestPublicKeySeqNo = ETIReadUInt32(lReader)
          PublicKeyLen = ETIReadUInt16(lReader)
          MarketID = ETIReadUInt16(lReader)
          TradSesMode = ETIReadUInt8(lReader)
          DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
          DefaultCstmApplVerSubID = ETIReadString(lReader, 5)
          PublicKey = ETIReadString(lReader, PublicKeyLen.Value)
          ETIReadPad(lReader, 6)

                  ' The same order as the 111–131 reads, with PartitionID read just before the key
                  ' and no trailing pad read.
                  Case 140, 141, 150
                      ReadResponseHeader(lReader)
                      ThrottleTimeInterval = ETIReadInt64(lReader)
                      ThrottleNoMsgs = ETIReadUInt32(lReader)
                      ThrottleDisconnectLimit = ETIReadUInt32(lReader)
                      HeartBtInt = ETIReadUInt32(lReader)
                      SessionInstanceID = ETIReadUInt32(lReader)
                      LatestPublicKeySeqNo = ETIReadUInt32(lReader)
                      PublicKeyLen = ETIReadUInt16(lReader)
                      MarketID = ETIReadUInt16(lReader)
                      TradSesMode = ETIReadUInt8(lReader)
                      DefaultCstmApplVerID = ETIReadTerminableString(lReader, 30)
                      DefaultCstmApplVerSubID = ETIReadString(lReader, 5)
                      PartitionID = ETIReadUInt16(lReader)
                      PublicKey = ETIReadString(lReader, PublicKeyLen.Value)

          End Select

      End Sub

      ''' <summary>
      ''' Writes every field as an attribute, including ones the current version never carries, such
      ''' as MarketID or PublicKey for version 1.
      ''' </summary>
      Protected Overrides Function BuildMessageXML() As String
          Dim lDoc As XmlDocument = New XmlDocument
          Dim lRoot As XmlNode = lDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
          lDoc.AppendChild(lRoot)
          TraceResponseHeader(lRoot)
          XMLUtil.SaveAttribute(lRoot, NameOf(ThrottleTimeInterval), ThrottleTimeInterval)
          XMLUtil.SaveAttribute(lRoot, NameOf(ThrottleNoMsgs), ThrottleNoMsgs)
          XMLUtil.SaveAttribute(lRoot, NameOf(ThrottleDisconnectLimit), ThrottleDisconnectLimit)
          XMLUtil.SaveAttribute(lRoot, NameOf(HeartBtInt), HeartBtInt)
          XMLUtil.SaveAttribute(lRoot, NameOf(SessionInstanceID), SessionInstanceID)
          XMLUtil.SaveAttribute(lRoot, NameOf(TradSesMode), TradSesMode)
          XMLUtil.SaveAttribute(lRoot, NameOf(DefaultCstmApplVerID), DefaultCstmApplVerID)
          XMLUtil.SaveAttribute(lRoot, NameOf(DefaultCstmApplVerSubID), DefaultCstmApplVerSubID)
          XMLUtil.SaveAttribute(lRoot, NameOf(MarketID), MarketID)
          XMLUtil.SaveAttribute(lRoot, NameOf(LatestPublicKeySeqNo), LatestPublicKeySeqNo)
          XMLUtil.SaveAttribute(lRoot, NameOf(PublicKeyLen), PublicKeyLen)
          XMLUtil.SaveAttribute(lRoot, NameOf(PublicKey), PublicKey)
          XMLUtil.SaveAttribute(lRoot, NameOf(PartitionID), PartitionID)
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
      ''' ThrottleTimeInterval is a signed 64-bit value and the counts are unsigned 32-bit, matching
      ''' the reader and writer calls used for them.
      ''' </summary>
      Public ThrottleTimeInterval As System.Nullable(Of Int64)
      Public ThrottleNoMsgs As System.Nullable(Of UInt32)
      Public ThrottleDisconnectLimit As System.Nullable(Of UInt32)
      Public HeartBtInt As System.Nullable(Of UInt32)
      Public SessionInstanceID As System.Nullable(Of UInt32)
      Public TradSesMode As System.Nullable(Of Byte)
      Public DefaultCstmApplVerID As String
      Public DefaultCstmApplVerSubID As String
      Public MarketID As System.Nullable(Of UInt16)
      Public LatestPublicKeySeqNo As System.Nullable(Of UInt32)
      ''' <summary>
      ''' Serves both as its own 16-bit field and as the character width passed for PublicKey in
      ''' versions 111 and later.
      ''' </summary>
      Public PublicKeyLen As System.Nullable(Of UInt16)
      Public PublicKey As String

  End Class
