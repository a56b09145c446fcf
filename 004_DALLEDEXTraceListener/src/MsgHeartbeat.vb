Option Strict On

Imports System.IO
Imports System.Text

''' <summary>
''' Heartbeat message holding a 64-bit timestamp and a 32-bit last ping time, turned into bytes and
''' an XML element through the base Message overrides.
''' </summary>
Friend Class MsgHeartbeat
	Inherits Message

	Private mlTimeStamp As Int64
	Private miLastPingTime As Int32

	Public Sub New()
		' Type and category are fixed here, so every instance reports as a heartbeat in the Misc
		' category.
		MyBase.New(MessageType.Heartbeat, MessageCategory.Misc)
	End Sub

	Public Property TimeStamp As Int64
		Get
			Return mlTimeStamp
		End Get
		Set(value As Int64)
			mlTimeStamp = value
		End Set
	End Property

	Public Property LastPingTime As Int32
		Get
			Return miLastPingTime
		End Get
		Set(value As Int32)
			miLastPingTime = value
		End Set
	End Property

	''' <summary>
	''' Layout is Int64 TimeStamp then Int32 LastPingTime, 12 bytes little-endian. ParseMessageBytes
	''' must read them in the same order.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loStream As New MemoryStream
		Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
		loWriter.Write(mlTimeStamp)
		loWriter.Write(miLastPingTime)
		Return loStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData As Byte())
		Dim loStream As New MemoryStream(pbData)
		Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
		' ReadInt64 and ReadInt32 throw EndOfStreamException if pbData has fewer than 12 bytes,
		' and any bytes after the twelfth are ignored.
		mlTimeStamp = loReader.ReadInt64
		miLastPingTime = loReader.ReadInt32
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		' The message type's text names both the opening and closing tags, so TimeStamp 5 and
		' LastPingTime 20 give TimeStamp="5" LastPingTime="20" with an empty body.
		Return String.Format("<{0} TimeStamp=""{1}"" LastPingTime=""{2}""></{3}>", MessageType.ToString, mlTimeStamp, miLastPingTime, MessageType.ToString)
	End Function
End Class
