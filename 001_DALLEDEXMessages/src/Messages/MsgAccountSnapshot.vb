Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The state of one account as a list of account messages (details, positions, orders...).
''' </summary>
Public Class MsgAccountSnapshot
  Inherits MessageArray

  Private Const mciMessageVersion As Short = 1

  Public AccountID As String

  Public Sub New()
    MyBase.New(MessageType.AccountSnapshot, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountSnapshot, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Calls the base reset first and then clears AccountID, so whatever the base initialises is in
  ''' place before this class's own field.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    AccountID = ""
  End Sub

  ''' <summary>
  ''' Overrides the hook declared by the base, so AccountID is the only field this class adds to the
  ''' bytes. ReadFields takes it back at the same position.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
  End Sub

  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
  End Sub

  ''' <summary>
  ''' AccountID is the only attribute this class contributes.
  ''' </summary>
  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
  End Sub

End Class
