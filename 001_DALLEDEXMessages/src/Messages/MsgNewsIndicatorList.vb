Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' An economic indicator calendar.
''' </summary>
Public Class MsgNewsIndicatorList
  Inherits Message

  ''' <summary>
  ''' Layout version this class writes. The second constructor passes the sender's version and this
  ''' one, with the received bytes, to the base Message.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ReportID As String
  Public SourceID As String
  Public Title As String
  Public Description As String
  Public Author As String
  Public Deleted As Boolean
  Public IsSnapshot As Boolean
  ''' <summary>
  ''' Rows are kept in serialization order. InitMessageData gives a fresh empty list, and both
  ''' WriteFields and SaveXMLFields walk it, so it must not be Nothing when the message is built.
  ''' </summary>
  Public Indicators As List(Of MsgNewsIndicatorList.Indicator)

  Public Sub New()
    MyBase.New(MessageType.eMsgNewsIndicatorList, MessageCategory.Misc, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Constructor for a received message: piMessageVersion is the layout the sender used and pbData
  ''' is its payload.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.eMsgNewsIndicatorList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One calendar row. Write and Read handle the same nineteen fields in the same order, with no
  ''' tags between them. A field added to one must go at the same position in the other, or that row
  ''' and every later row will be misread.
  ''' </summary>
  Public Class Indicator
    Public UID As String = ""
    Public ReportID As String = ""
    Public Name As String = ""
    Public Category As String = ""
    Public Country As String = ""
    Public Unit As String = ""
    Public SortKey As String = ""
    ''' <summary>
    ''' Nothing means no figure. These values are passed unchanged to the nullable 7-bit writers and
    ''' read back as Decimal?. SaveXML leaves the attribute out when a value is Nothing.
    ''' </summary>
    Public Consensus As Decimal? = Nothing
    Public Current As Decimal? = Nothing
    Public Previous As Decimal? = Nothing
    Public PriorYear As Decimal? = Nothing
    Public Projected As Decimal? = Nothing
    Public Revised As Decimal? = Nothing
    Public Divisor As Decimal? = Nothing
    Public DisplayDecimals As Integer? = Nothing
    Public DisplayFormatFlags As Integer = 0
    Public DisplayLevelFlags As Integer = 0
    Public DetailsJSON As String = ""
    ''' <summary>
    ''' Defaults to Date.MinValue until it is set or read.
    ''' </summary>
    Public UpdateDateTime As Date = Date.MinValue

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, UID)
      WriteShortString(w, ReportID)
      WriteShortString(w, Name)
      WriteShortString(w, Category)
      WriteShortString(w, Country)
      WriteShortString(w, Unit)
      WriteShortString(w, SortKey)
      Write7BitDecimalN(w, Consensus)
      Write7BitDecimalN(w, Current)
      Write7BitDecimalN(w, Previous)
      Write7BitDecimalN(w, PriorYear)
      Write7BitDecimalN(w, Projected)
      Write7BitDecimalN(w, Revised)
      Write7BitDecimalN(w, Divisor)
      Write7BitIntN(w, DisplayDecimals)
      Write7BitInt(w, DisplayFormatFlags)
      Write7BitInt(w, DisplayLevelFlags)
      WriteShortString(w, DetailsJSON)
      Write7BitDatetime(w, UpdateDateTime)
    End Sub

    ''' <summary>
    ''' Consumes exactly one row as Write laid it out. On return the reader is positioned at the
    ''' next row's first byte, which lets ReadFields read rows back to back.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      UID = ReadShortString(r)
      ReportID = ReadShortString(r)
      Name = ReadShortString(r)
      Category = ReadShortString(r)
      Country = ReadShortString(r)
      Unit = ReadShortString(r)
      SortKey = ReadShortString(r)
      Consensus = Read7BitDecimalN(r)
      Current = Read7BitDecimalN(r)
      Previous = Read7BitDecimalN(r)
      PriorYear = Read7BitDecimalN(r)
      Projected = Read7BitDecimalN(r)
      Revised = Read7BitDecimalN(r)
      Divisor = Read7BitDecimalN(r)
      DisplayDecimals = Read7BitIntN(r)
      DisplayFormatFlags = Read7BitInt(r)
      DisplayLevelFlags = Read7BitInt(r)
      DetailsJSON = ReadShortString(r)
      UpdateDateTime = Read7BitDatetime(r)
    End Sub

    ''' <summary>
    ''' The element is created through poParent.OwnerDocument, so poParent must be a node inside a
    ''' document, not the XmlDocument itself, whose OwnerDocument is Nothing. Strings and both flag
    ''' integers are always written, even when empty or 0. Each nullable figure is written only when
    ''' it has a value. Example: Consensus set and Current = Nothing gives a Consensus attribute and
    ''' no Current attribute.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "UID", UID)
      SaveAttribute(node, "ReportID", ReportID)
      SaveAttribute(node, "Name", Name)
      SaveAttribute(node, "Category", Category)
      SaveAttribute(node, "Country", Country)
      SaveAttribute(node, "Unit", Unit)
      SaveAttribute(node, "SortKey", SortKey)
      If Consensus IsNot Nothing Then SaveAttribute(node, "Consensus", Consensus.ToString)
      If Current IsNot Nothing Then SaveAttribute(node, "Current", Current.ToString)
      If Previous IsNot Nothing Then SaveAttribute(node, "Previous", Previous.ToString)
      If PriorYear IsNot Nothing Then SaveAttribute(node, "PriorYear", PriorYear.ToString)
      If Projected IsNot Nothing Then SaveAttribute(node, "Projected", Projected.ToString)
      If Revised IsNot Nothing Then SaveAttribute(node, "Revised", Revised.ToString)
      If Divisor IsNot Nothing Then SaveAttribute(node, "Divisor", Divisor.ToString)
      If DisplayDecimals IsNot Nothing Then SaveAttribute(node, "DisplayDecimals", DisplayDecimals.ToString)
      SaveAttribute(node, "DisplayFormatFlags", DisplayFormatFlags)
      SaveAttribute(node, "DisplayLevelFlags", DisplayLevelFlags)
      SaveAttribute(node, "DetailsJSON", DetailsJSON)
      SaveAttribute(node, "UpdateDateTime", UpdateDateTime)
    End Sub
  End Class

  ''' <summary>
  ''' Indicators gets a new list rather than being cleared, so a list a caller obtained earlier is
  ''' left as it was.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ReportID = ""
    SourceID = ""
    Title = ""
    Description = ""
    Author = ""
    Deleted = False
    IsSnapshot = False
    Indicators = New List(Of MsgNewsIndicatorList.Indicator)
  End Sub

  ''' <summary>
  ''' Wire layout: five header strings, two flags, a 7-bit row count, then each row in list order.
  ''' ReadFields needs the count before the rows to know how many to read.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ReportID)
    WriteShortString(w, SourceID)
    WriteShortString(w, Title)
    WriteShortString(w, Description)
    WriteShortString(w, Author)
    WriteBoolean(w, Deleted)
    WriteBoolean(w, IsSnapshot)
    Write7BitInt(w, Indicators.Count)
    For Each loItem As MsgNewsIndicatorList.Indicator In Indicators
      loItem.Write(w)
    Next
  End Sub

  ''' <summary>
  ''' The For bound is evaluated once, so the count read from the stream fixes how many rows follow.
  ''' A count of 0 skips the loop and leaves an empty list. A count of 3 reads three rows back to
  ''' back, each taking its full nineteen-field block. Every row receives this message's
  ''' MessageVersion.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ReportID = ReadShortString(r)
    SourceID = ReadShortString(r)
    Title = ReadShortString(r)
    Description = ReadShortString(r)
    Author = ReadShortString(r)
    Deleted = ReadBoolean(r)
    IsSnapshot = ReadBoolean(r)
    Indicators = New List(Of MsgNewsIndicatorList.Indicator)
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgNewsIndicatorList.Indicator
      loItem.Read(r, MessageVersion)
      Indicators.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Header values become attributes, and each row becomes a child element named Indicator. The XML
  ''' therefore holds one Indicator child per list entry.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ReportID", ReportID)
    SaveAttribute(node, "SourceID", SourceID)
    SaveAttribute(node, "Title", Title)
    SaveAttribute(node, "Description", Description)
    SaveAttribute(node, "Author", Author)
    SaveAttribute(node, "Deleted", Deleted)
    SaveAttribute(node, "IsSnapshot", IsSnapshot)
    For Each loItem As MsgNewsIndicatorList.Indicator In Indicators
      loItem.SaveXML(node, "Indicator")
    Next
  End Sub

  ''' <summary>
  ''' ToArray copies everything written to the stream, which is exactly what WriteFields produced.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parsing starts at the first byte of pbData. Nothing checks for bytes left after the last row.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named from this message's MessageType. Only the element's OuterXml is
  ''' returned, so the string carries no XML declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
