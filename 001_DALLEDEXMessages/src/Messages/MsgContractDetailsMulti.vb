Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The details of several contracts of one exchange.
''' </summary>
Public Class MsgContractDetailsMulti
  Inherits MessageArray

  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String

  Public Sub New()
    MyBase.New(MessageType.ContractDetailsMulti, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractDetailsMulti, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets the MessageArray state first, then the two IDs that this class adds.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    ExchangeID = ""
    ContractID = ""
  End Sub

  ''' <summary>
  ''' Writes only the two IDs that this class adds. ReadFields reads them back in the same order.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
  End Sub

  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
  End Sub

  ''' <summary>
  ''' Stores the two IDs as attributes on the element it is given.
  ''' </summary>
  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
  End Sub

End Class
