' Holds a list of child messages and packs them into one payload: an Int16 count, then for each
' child its Int16 type code, Int16 version, Int32 length and its own bytes. Parsing reverses this,
' creating each child through Message.GetMessageFromMessageType and handing it its slice through
' the Bytes setter. The XML form wraps each child's XML in an element named after this message's
' type.
Option Strict On

Imports System.IO
Imports System.Text

Friend Class MessageArray
	Inherits Message

	Private moCol As New ArrayList

	Public Sub New()
		MyBase.New(MessageType.MessageArray, MessageCategory.Misc)
	End Sub

    ''' <summary>
    ''' Lets subclasses supply another type code while reusing the protected Base* helpers.
    ''' </summary>
    Protected Sub New(penType As MessageType, penCategory As MessageCategory)
        MyBase.New(penType, penCategory, CShort(1))
    End Sub

	Public Sub Add(poMessage As Message)
		' Nothing is dropped, so every stored item can be serialized.
		If poMessage IsNot Nothing Then moCol.Add(poMessage)
	End Sub

	Public ReadOnly Property Count As Integer
		Get
			Return moCol.Count
		End Get
	End Property

	Default Public ReadOnly Property Item(index As Integer) As Message
		Get
			Return CType(moCol.Item(index), Message)
		End Get
	End Property

	Public Function GetEnumerator() As IEnumerator
		Dim oEnum As IEnumerator = moCol.GetEnumerator
		Return oEnum
	End Function

	Public Sub Remove(index As Integer)
		moCol.RemoveAt(index)
	End Sub

	Public Sub Clear()
		moCol.Clear()
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loStream As New MemoryStream
		Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
		BaseBuildMessageBytes(loWriter)
		Return loStream.ToArray
	End Function

	Protected Overloads Sub BaseBuildMessageBytes(poWriter As BinaryWriter)
		' CShort throws an OverflowException above 32767 items. Reading a child's Length builds
		' its payload, and the following Bytes read returns that same cached array.
		poWriter.Write(CShort(moCol.Count))
		For i As Integer = 0 To moCol.Count - 1
			Dim loMessage As Message = CType(moCol.Item(i), Message)
			poWriter.Write(CShort(loMessage.MessageType))
			poWriter.Write(loMessage.MessageVersion)
			poWriter.Write(loMessage.Length)
			poWriter.Write(loMessage.Bytes)
		Next
	End Sub

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim loStream As New MemoryStream(pbData)
		Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
		BaseParseMessageBytes(loReader)
	End Sub

	Protected Overloads Sub BaseParseMessageBytes(poReader As BinaryReader)
		' The upper bound is count minus one: a count of 3 runs i = 0, 1, 2, and a count of 0
		' gives -1, so the loop does not run.
		Dim llItemCount As Integer = poReader.ReadInt16() - 1
		For i As Integer = 0 To llItemCount
			Dim lslType As Int16 = poReader.ReadInt16()
			Dim lslVers As Int16 = poReader.ReadInt16()
			Dim llLength As Integer = poReader.ReadInt32()
			' Consuming the declared length keeps the reader on the next item's header, even when
			' this item is then skipped.
			Dim lbData As Byte() = poReader.ReadBytes(llLength)
			' Items whose type GetMessageFromMessageType cannot create are skipped. Parsed items
			' are appended to any already in the list.
			Dim loMsg As Message = Message.GetMessageFromMessageType(lslType, lslVers)
			If loMsg IsNot Nothing Then
				loMsg.Bytes = lbData
				moCol.Add(loMsg)
			End If
		Next
	End Sub

	Protected Function ListToXML() As String
		Dim XML As String = ""
		For i As Integer = 0 To moCol.Count - 1
			Dim loMessage As Message = Me.Item(i)
			' Each child's XML is followed by a CRLF.
			XML = String.Format("{0}{1}{2}", XML, loMessage.ToXML, vbCrLf)
		Next
		Return XML
	End Function

	Protected Overrides Function BuildMessageXML() As String
		Return String.Format("<{0}>{1}{2}{3}</{4}>", MessageType.ToString, vbCrLf, ListToXML(), vbCrLf, MessageType.ToString)
	End Function
End Class
