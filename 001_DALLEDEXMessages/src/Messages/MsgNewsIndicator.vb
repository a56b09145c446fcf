Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' New values of economic indicators.
''' </summary>
Public Class MsgNewsIndicator
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Date fields are Date.MinValue until set.
  ''' </summary>
  Public ID As String
  Public ID2 As String
  Public SourceID As String
  Public ReportID As String
  Public Country As String
  Public Name As String
  Public Deleted As Boolean
  Public ActualRelease As Date
  Public ScheduledRelease As Date
  ''' <summary>
  ''' Never Nothing after InitMessageData or ReadFields, so WriteFields and GetEnumerator can use it
  ''' directly.
  ''' </summary>
  Public Indicators As List(Of MsgNewsIndicator.Indicator)

  Public Sub New()
    MyBase.New(MessageType.eMsgNewsIndicator, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.eMsgNewsIndicator, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One indicator value set. Each number has a Has flag beside it because the doubles default to
  ''' 0.0, so a 0 alone cannot show whether a value was given.
  ''' </summary>
  Public Class Indicator
    Public ID As String = ""
    Public ID2 As String = ""
    Public Description As String = ""
    Public Actual As Double = 0.0R
    Public Consensus As Double = 0.0R
    Public Previous As Double = 0.0R
    Public HasActual As Boolean = False
    Public HasConsensus As Boolean = False
    Public HasPrevious As Boolean = False
    Public Update As Date = Date.MinValue

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, ID)
      WriteShortString(w, ID2)
      WriteShortString(w, Description)
      ' The doubles go out as 8 raw bytes each through BinaryWriter; Read takes them back with
      ' ReadDouble in the same order.
      w.Write(Actual)
      w.Write(Consensus)
      w.Write(Previous)
      WriteBoolean(w, HasActual)
      WriteBoolean(w, HasConsensus)
      WriteBoolean(w, HasPrevious)
      Write7BitDatetime(w, Update)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ID = ReadShortString(r)
      ID2 = ReadShortString(r)
      Description = ReadShortString(r)
      Actual = r.ReadDouble
      Consensus = r.ReadDouble
      Previous = r.ReadDouble
      HasActual = ReadBoolean(r)
      HasConsensus = ReadBoolean(r)
      HasPrevious = ReadBoolean(r)
      Update = Read7BitDatetime(r)
    End Sub

    ''' <summary>
    ''' Adds one child element to the parent, created through its owning document. All ten fields
    ''' are written, including values whose Has flag is False.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ID", ID)
      SaveAttribute(node, "ID2", ID2)
      SaveAttribute(node, "Description", Description)
      SaveAttribute(node, "Actual", Actual)
      SaveAttribute(node, "Consensus", Consensus)
      SaveAttribute(node, "Previous", Previous)
      SaveAttribute(node, "HasActual", HasActual)
      SaveAttribute(node, "HasConsensus", HasConsensus)
      SaveAttribute(node, "HasPrevious", HasPrevious)
      SaveAttribute(node, "Update", Update)
    End Sub
  End Class

  ''' <summary>
  ''' Not declared as implementing IEnumerable. Visual Basic For Each still accepts the message
  ''' through this GetEnumerator method, which enumerates Indicators.
  ''' </summary>
  Public Function GetEnumerator() As IEnumerator
    Return Indicators.GetEnumerator
  End Function

  Protected Overrides Sub InitMessageData()
    ID = ""
    ID2 = ""
    SourceID = ""
    ReportID = ""
    Country = ""
    Name = ""
    Deleted = False
    ActualRelease = Date.MinValue
    ScheduledRelease = Date.MinValue
    Indicators = New List(Of MsgNewsIndicator.Indicator)
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ID)
    WriteShortString(w, ID2)
    WriteShortString(w, SourceID)
    WriteShortString(w, ReportID)
    WriteShortString(w, Country)
    WriteShortString(w, Name)
    WriteBoolean(w, Deleted)
    Write7BitDatetime(w, ActualRelease)
    Write7BitDatetime(w, ScheduledRelease)
    ' The indicator count comes first; ReadFields reads it to know how many records follow.
    Write7BitInt(w, Indicators.Count)
    For Each loItem As MsgNewsIndicator.Indicator In Indicators
      loItem.Write(w)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ID = ReadShortString(r)
    ID2 = ReadShortString(r)
    SourceID = ReadShortString(r)
    ReportID = ReadShortString(r)
    Country = ReadShortString(r)
    Name = ReadShortString(r)
    Deleted = ReadBoolean(r)
    ActualRelease = Read7BitDatetime(r)
    ScheduledRelease = Read7BitDatetime(r)
    ' A fresh list, so reading never appends to indicators held before.
    Indicators = New List(Of MsgNewsIndicator.Indicator)
    ' The loop bound is read once, before any indicator is read. The count therefore comes off the
    ' stream ahead of the records, and a count of 0 reads none.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgNewsIndicator.Indicator
      loItem.Read(r, MessageVersion)
      Indicators.Add(loItem)
    Next
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ID", ID)
    SaveAttribute(node, "ID2", ID2)
    SaveAttribute(node, "SourceID", SourceID)
    SaveAttribute(node, "ReportID", ReportID)
    SaveAttribute(node, "Country", Country)
    SaveAttribute(node, "Name", Name)
    SaveAttribute(node, "Deleted", Deleted)
    SaveAttribute(node, "ActualRelease", ActualRelease)
    SaveAttribute(node, "ScheduledRelease", ScheduledRelease)
    ' Each indicator becomes an Indicator child element after the message's own attributes.
    For Each loItem As MsgNewsIndicator.Indicator In Indicators
      loItem.SaveXML(node, "Indicator")
    Next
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

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
