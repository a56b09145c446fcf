' Carries a signed Decimal amount by which one account's balance is to change, as an
' AccountBalanceChange message at version 1. The payload is the length-prefixed account string
' followed by the 16-byte Decimal.
Imports System.Xml
Imports System.IO

Public Class MsgAccountBalanceChange
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public AccountID As String
    Public Change As Decimal 'amount that balance should be increased (or decreased if negative).

    Public Sub New()
        MyBase.New(MessageType.AccountBalanceChange, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountBalanceChange, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub


    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMS As MemoryStream
        Dim moWriter As BinaryWriter

        'Create memory stream that we'll write data to
        moMS = New MemoryStream()
        moWriter = New BinaryWriter(moMS, System.Text.Encoding.UTF8)

        ' IfNull with an empty-string fallback keeps a Nothing account from reaching
        ' BinaryWriter.Write, which throws on a Nothing string.
        moWriter.Write(IfNull(AccountID, ""))
        moWriter.Write(Change)

        Return moMS.ToArray
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMS As System.IO.MemoryStream
        Dim moReader As BinaryReader

        moMS = New MemoryStream(pbData)
        moReader = New BinaryReader(moMS, System.Text.Encoding.UTF8)

        ' Because the account is upper-cased on read, a change sent for "acc1" arrives for "ACC1".
        AccountID = UCase(moReader.ReadString)
        Change = moReader.ReadDecimal
    End Sub


    Protected Overrides Function BuildMessageXML() As String
        Dim loMessage As New XmlDocument
        Dim loItem As XmlNode

        loItem = loMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loMessage.AppendChild(loItem)

        SaveAttribute(loItem, "AccountID", AccountID)
        ' Change is saved as a Decimal, so a decrease appears with its minus sign.
        SaveAttribute(loItem, "Change", Change)

        Return loItem.OuterXml
    End Function
End Class
