Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The contracts and clearing exchanges a firm has set up.
''' </summary>
Public Class MsgFirmSnapshot
  Inherits Message

  ''' <summary>
  ''' Version this class writes. ReadFields passes MessageVersion to both dictionary readers.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public FirmID As String
  ''' <summary>
  ''' Both dictionaries are rebuilt on read, and each key comes from the entry's own ID rather than
  ''' from stored keys.
  ''' </summary>
  Public Contracts As MsgFirmSnapshot.ContractDictionary
  Public ClearingExchanges As MsgFirmSnapshot.ClearingExchangeDictionary

  Public Sub New()
    MyBase.New(MessageType.FirmSnapshot, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.FirmSnapshot, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

    ''' <summary>
    ''' Contract and ClearingExchange both start with Enabled = True, so a new entry counts as
    ''' enabled until it is set otherwise.
    ''' </summary>
    Public Class Contract
      Public ExchangeID As String = ""
      Public ContractID As String = ""
      Public Enabled As Boolean = True
    End Class
  
    Public Class ClearingExchange
      Public ExchangeID As String = ""
      Public Enabled As Boolean = True
    End Class
  
    ''' <summary>
    ''' The firm's contracts by contract ID.
    ''' </summary>
    Public Class ContractDictionary
      Inherits Dictionary(Of String, Contract)
  
      ''' <summary>
      ''' Only the values are written, not the keys. Read rebuilds each key from the entry's
      ''' ContractID, so an entry added under some other key comes back keyed by its ContractID.
      ''' </summary>
      Public Sub Write(ByVal w As BinaryWriter)
        Write7BitInt(w, Count)
        For Each loItem As Contract In Values
          WriteShortString(w, loItem.ExchangeID)
          WriteShortString(w, loItem.ContractID)
          WriteBoolean(w, loItem.Enabled)
        Next
      End Sub
  
      Public Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
        ' Clear drops earlier entries, so after Read the dictionary holds only what this data
        ' contains.
        Clear()
        Dim liCount As Integer = Read7BitInt(r)
        For i As Integer = 1 To liCount
          ' The initializer takes its values left to right, which matches the order Write used:
          ' ExchangeID, ContractID, Enabled.
          Dim loItem As New Contract With {.ExchangeID = ReadShortString(r), .ContractID = ReadShortString(r), .Enabled = ReadBoolean(r)}
          ' Assigning by key overwrites. Two entries with the same ContractID, say on two
          ' exchanges, leave only the one read last, so the dictionary can end up smaller than
          ' liCount.
          Me(loItem.ContractID) = loItem
        Next
      End Sub
  
      ''' <summary>
      ''' Each contract becomes a Contract element directly under poParent, in the dictionary's
      ''' enumeration order.
      ''' </summary>
      Public Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
        For Each loItem As Contract In Values
          Dim node As XmlNode = poParent.OwnerDocument.CreateElement("Contract")
          poParent.AppendChild(node)
          SaveAttribute(node, "ExchangeID", loItem.ExchangeID)
          SaveAttribute(node, "ContractID", loItem.ContractID)
          SaveAttribute(node, "Enabled", loItem.Enabled)
        Next
      End Sub
    End Class
  
    ''' <summary>
    ''' The firm's clearing exchanges by exchange ID.
    ''' </summary>
    Public Class ClearingExchangeDictionary
      Inherits Dictionary(Of String, ClearingExchange)
  
      ''' <summary>
      ''' Same pattern as the contract dictionary, with two values per entry: ExchangeID, then
      ''' Enabled.
      ''' </summary>
      Public Sub Write(ByVal w As BinaryWriter)
        Write7BitInt(w, Count)
        For Each loItem As ClearingExchange In Values
          WriteShortString(w, loItem.ExchangeID)
          WriteBoolean(w, loItem.Enabled)
        Next
      End Sub
  
      Public Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
        Clear()
        Dim liCount As Integer = Read7BitInt(r)
        For i As Integer = 1 To liCount
          Dim loItem As New ClearingExchange With {.ExchangeID = ReadShortString(r), .Enabled = ReadBoolean(r)}
          ' Keyed by ExchangeID, so a repeated exchange ID keeps only the entry read last.
          Me(loItem.ExchangeID) = loItem
        Next
      End Sub
  
      Public Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
        For Each loItem As ClearingExchange In Values
          Dim node As XmlNode = poParent.OwnerDocument.CreateElement("ClearingExchange")
          poParent.AppendChild(node)
          SaveAttribute(node, "ExchangeID", loItem.ExchangeID)
          SaveAttribute(node, "Enabled", loItem.Enabled)
        Next
      End Sub
    End Class
  
  ''' <summary>
  ''' Both dictionaries start empty rather than Nothing, so WriteFields can call their Write methods
  ''' straight away.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    FirmID = ""
    Contracts = New MsgFirmSnapshot.ContractDictionary
    ClearingExchanges = New MsgFirmSnapshot.ClearingExchangeDictionary
  End Sub

  ''' <summary>
  ''' Contracts are written before clearing exchanges, and ReadFields reads them in that order. Each
  ''' block starts with only an entry count, so changing the order on one side alone would make the
  ''' other block misread.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, FirmID)
    Contracts.Write(w)
    ClearingExchanges.Write(w)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    FirmID = ReadShortString(r)
    Contracts = New MsgFirmSnapshot.ContractDictionary
    Contracts.Read(r, MessageVersion)
    ClearingExchanges = New MsgFirmSnapshot.ClearingExchangeDictionary
    ClearingExchanges.Read(r, MessageVersion)
  End Sub

  ''' <summary>
  ''' Both collections go directly under the root as child elements: all Contract elements first,
  ''' then all ClearingExchange elements.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "FirmID", FirmID)
    Contracts.SaveXML(node, "Contracts")
    ClearingExchanges.SaveXML(node, "ClearingExchanges")
  End Sub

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
  ''' The root element is named after the message type. FirmID becomes an attribute, and the entries
  ''' become children.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
