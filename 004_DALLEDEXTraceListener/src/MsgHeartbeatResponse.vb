Option Strict On

Imports System.IO
Imports System.Text

''' <summary>
''' Reply to a heartbeat, holding a 64-bit timestamp and a 32-bit CPU usage value, in the same
''' layout as MsgHeartbeat.
''' </summary>
Friend Class MsgHeartbeatResponse
	Inherits Message

	Private mlTimeStamp As Int64
	Private miCPUUsage As Int32

	Public Sub New()
		' Type and category are fixed here, so every instance reports as a heartbeat response in
		' the Misc category.
		MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc)
	End Sub

	Public Property TimeStamp As Int64
		Get
			Return mlTimeStamp
		End Get
		Set(value As Int64)
			mlTimeStamp = value
		End Set
	End Property

	Public Property CPUUsage As Int32
		Get
			Return miCPUUsage
		End Get
        Set(value As Int32)
            miCPUUsage = value
        End Set
	End Property

	''' <summary>
	''' Layout is Int64 TimeStamp then Int32 CPUUsage, 12 bytes little-endian. ParseMessageBytes
	''' must read them in the same order.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loStream As New MemoryStream
		Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
		loWriter.Write(mlTimeStamp)
		loWriter.Write(miCPUUsage)
		Return loStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData As Byte())
		Dim loStream As New MemoryStream(pbData)
		Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
		' If pbData is shorter than 12 bytes the reads throw EndOfStreamException, and any extra
		' trailing bytes are left unread.
		mlTimeStamp = loReader.ReadInt64
		miCPUUsage = loReader.ReadInt32
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		' The attribute is spelled Timestamp, with a lowercase s, while MsgHeartbeat uses
		' TimeStamp, so XML consumers that match names by case must handle each separately.
		Return String.Format("<{0} Timestamp=""{1}"" CPUUsage=""{2}""></{3}>", MessageType.ToString, mlTimeStamp, miCPUUsage, MessageType.ToString)
	End Function
End Class
