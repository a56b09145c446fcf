Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Base of the order updates carried in a MsgOrderUpdateMultiD: the order they are about.
''' </summary>
Public MustInherit Class MsgOrderUpdateBaseD
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' These three fields are shared by every derived update. WriteFields, ReadFields and
  ''' SaveXMLFields all handle them in the order UniqueID, AccountID, MarketID.
  ''' </summary>
  Public UniqueID As String
  Public AccountID As String
  Public MarketID As String

  ''' <summary>
  ''' The protected constructors pass the type, category and version chosen by the derived class
  ''' straight to Message.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
    MyBase.New(penType, penCategory, piMessageVersion)
  End Sub

  ''' <summary>
  ''' This is the parsing constructor. pbParse defaults to True and pbKeepBinary to False, and both
  ''' are forwarded to Message unchanged.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte, Optional ByVal pbParse As Boolean = True, Optional ByVal pbKeepBinary As Boolean = False)
    MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
  End Sub

  Protected Overrides Sub InitMessageData()
    UniqueID = ""
    AccountID = ""
    MarketID = ""
  End Sub

  ''' <summary>
  ''' Overridable, so a derived update can add its own fields. Any override must write in exactly
  ''' the order its ReadFields override reads, keeping these three values in the same place in both.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, UniqueID)
    WriteShortString(w, AccountID)
    WriteShortString(w, MarketID)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    UniqueID = ReadShortString(r)
    AccountID = ReadShortString(r)
    MarketID = ReadShortString(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "UniqueID", UniqueID)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "MarketID", MarketID)
  End Sub

End Class
