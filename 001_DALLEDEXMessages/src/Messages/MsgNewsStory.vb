Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A news story.
''' </summary>
Public Class MsgNewsStory
  Inherits Message

  ''' <summary>
  ''' Layout version this class writes; it is passed to the base Message together with any received
  ''' version and bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ID As String
  Public ID2 As String
  Public SourceID As String
  Public ReportID As String
  Public Title As String
  Public Description As String
  Public Author As String
  Public Country As String
  Public Name As String
  Public Text As String
  ''' <summary>
  ''' Sent as one list through WriteStringList. In XML it is flattened into a single comma-joined
  ''' attribute.
  ''' </summary>
  Public Categories As List(Of String)
  ''' <summary>
  ''' All three dates default to Date.MinValue and are written as-is when never set.
  ''' </summary>
  Public DateCreated As Date
  Public ScheduledRelease As Date
  Public ActualRelease As Date
  Public Deleted As Boolean
  Public IsSnapshot As Boolean

  Public Sub New()
    MyBase.New(MessageType.eMsgNewsStory, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.eMsgNewsStory, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Categories receives a new empty list, so WriteFields and the String.Join in SaveXMLFields
  ''' never see Nothing after a reset.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ID = ""
    ID2 = ""
    SourceID = ""
    ReportID = ""
    Title = ""
    Description = ""
    Author = ""
    Country = ""
    Name = ""
    Text = ""
    Categories = New List(Of String)
    DateCreated = Date.MinValue
    ScheduledRelease = Date.MinValue
    ActualRelease = Date.MinValue
    Deleted = False
    IsSnapshot = False
  End Sub

  ''' <summary>
  ''' Fixed order: ten strings, the category list, three dates, then two flags. ReadFields reads the
  ''' same sequence, so any change must be made in both methods at the same position.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ID)
    WriteShortString(w, ID2)
    WriteShortString(w, SourceID)
    WriteShortString(w, ReportID)
    WriteShortString(w, Title)
    WriteShortString(w, Description)
    WriteShortString(w, Author)
    WriteShortString(w, Country)
    WriteShortString(w, Name)
    WriteShortString(w, Text)
    WriteStringList(w, Categories)
    Write7BitDatetime(w, DateCreated)
    Write7BitDatetime(w, ScheduledRelease)
    Write7BitDatetime(w, ActualRelease)
    WriteBoolean(w, Deleted)
    WriteBoolean(w, IsSnapshot)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ID = ReadShortString(r)
    ID2 = ReadShortString(r)
    SourceID = ReadShortString(r)
    ReportID = ReadShortString(r)
    Title = ReadShortString(r)
    Description = ReadShortString(r)
    Author = ReadShortString(r)
    Country = ReadShortString(r)
    Name = ReadShortString(r)
    Text = ReadShortString(r)
    ' The list returned by ReadStringList replaces the one InitMessageData created.
    Categories = ReadStringList(r)
    DateCreated = Read7BitDatetime(r)
    ScheduledRelease = Read7BitDatetime(r)
    ActualRelease = Read7BitDatetime(r)
    Deleted = ReadBoolean(r)
    IsSnapshot = ReadBoolean(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ID", ID)
    SaveAttribute(node, "ID2", ID2)
    SaveAttribute(node, "SourceID", SourceID)
    SaveAttribute(node, "ReportID", ReportID)
    SaveAttribute(node, "Title", Title)
    SaveAttribute(node, "Description", Description)
    SaveAttribute(node, "Author", Author)
    SaveAttribute(node, "Country", Country)
    SaveAttribute(node, "Name", Name)
    SaveAttribute(node, "Text", Text)
    ' Example: Categories {"Rates", "FX"} gives Categories="Rates,FX". An empty list gives an
    ' empty attribute.
    SaveAttribute(node, "Categories", String.Join(",", Categories))
    SaveAttribute(node, "DateCreated", DateCreated)
    SaveAttribute(node, "ScheduledRelease", ScheduledRelease)
    SaveAttribute(node, "ActualRelease", ActualRelease)
    SaveAttribute(node, "Deleted", Deleted)
    SaveAttribute(node, "IsSnapshot", IsSnapshot)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads from the start of pbData. Any bytes after IsSnapshot are left unread.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns only the root element's markup, named from MessageType, with every field as an
  ''' attribute.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
