' One trace record, held in public fields that BuildMessageBytes writes as length-prefixed UTF-8
' strings, Int64 ticks and a Boolean. ParseMessageBytes reads them back, and its order must match
' the write order field for field or every later field shifts. The XML form escapes each string
' attribute.
Option Strict On

Imports System.IO
Imports System.Security
Imports System.Text

Friend Class MsgTraceMessage
  Inherits Message

  Public MessageID As String = ""
  Public MachineName As String = ""
  Public TraceFile As String = ""
  ''' <summary>
  ''' Only Ticks are serialized, so the Kind is lost and a parsed value is Unspecified.
  ''' </summary>
  Public Time As Date
  Public Thread As String = ""
  Public Message As String = ""
  Public Category As String = ""
  Public IsCloudLogging As Boolean = False
  Public ServerType As String = ""
  ''' <summary>
  ''' Neither written nor read, so it is lost in a round trip.
  ''' </summary>
  Public Sequence As Long = 0

  Public Sub New()
    MyBase.New(MessageType.TraceMessage, MessageCategory.Misc)
  End Sub

  ''' <summary>
  ''' Fields are read only at build time; a change made after the first Bytes read appears only
  ''' after Unprepared. A string field set to Nothing makes BinaryWriter.Write throw.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
    loWriter.Write(MessageID)
    loWriter.Write(MachineName)
    loWriter.Write(TraceFile)
    loWriter.Write(Time.Ticks)
    loWriter.Write(Thread)
    loWriter.Write(Me.Message)
    loWriter.Write(Category)
    loWriter.Write(IsCloudLogging)
    loWriter.Write(ServerType)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
    MessageID = loReader.ReadString
    MachineName = loReader.ReadString
    TraceFile = loReader.ReadString
    Time = New DateTime(loReader.ReadInt64)
    Thread = loReader.ReadString
    Message = loReader.ReadString
    Category = loReader.ReadString
    IsCloudLogging = loReader.ReadBoolean
    ServerType = loReader.ReadString
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    ' Time uses the current culture's ToString; IsCloudLogging appears as True or False.
    Return String.Format("<{0} MessageID=""{1}"" MachineName=""{2}"" TraceFile=""{3}"" Time=""{4}"" Thread=""{5}"" Message=""{6}"" Category=""{7}"" IsCloudLogging=""{8}"" ServerType=""{9}""></{10}>",
                         MessageType.ToString, SecurityElement.Escape(MessageID), SecurityElement.Escape(MachineName), SecurityElement.Escape(TraceFile), SecurityElement.Escape(Time.ToString), SecurityElement.Escape(Thread), SecurityElement.Escape(Message), SecurityElement.Escape(Category), IsCloudLogging, SecurityElement.Escape(ServerType), MessageType.ToString)
  End Function

End Class
