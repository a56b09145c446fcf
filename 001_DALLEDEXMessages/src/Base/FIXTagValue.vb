Imports System.Xml

''' <summary>
''' Translates FIX text into readable lines with a FIX dictionary (the QuickFIX form:
''' fix/fields/field with number, name and type, and value children with enum and description).
''' The fields of the last message translated are kept and can be read or changed by tag.
''' </summary>
Public Class FIXTagValue

  Private Class FieldDefinition
    Public Name As String
    Public Type As String
    Public ReadOnly Values As New Dictionary(Of String, String)
  End Class

  Private moFields As New Dictionary(Of Integer, FieldDefinition)
  Private ReadOnly moValues As New List(Of KeyValuePair(Of Integer, String))

  ''' <summary>
  ''' Loads a dictionary from XML text or from the file it names. With pbReplace the current
  ''' dictionary is dropped first; without, the fields are added to it (a field loaded again
  ''' replaces its earlier definition). XML that holds no fields leaves no dictionary.
  ''' </summary>
  Public Sub LoadDictionary(ByVal psXmlOrPath As String, ByVal pbReplace As Boolean)
    Dim loFields As Dictionary(Of Integer, FieldDefinition) = If(pbReplace, New Dictionary(Of Integer, FieldDefinition), New Dictionary(Of Integer, FieldDefinition)(moFields))
    Dim liLoaded As Integer = 0
    Try
      Dim loDoc As New XmlDocument
      If psXmlOrPath IsNot Nothing AndAlso psXmlOrPath.TrimStart.StartsWith("<") Then
        loDoc.LoadXml(psXmlOrPath)
      Else
        loDoc.Load(psXmlOrPath)
      End If
      For Each loNode As XmlNode In loDoc.SelectNodes("//fields/field")
        Dim liNumber As Integer
        If loNode.Attributes("number") Is Nothing OrElse Not Integer.TryParse(loNode.Attributes("number").Value, liNumber) Then Continue For
        Dim loField As New FieldDefinition With {
          .Name = If(loNode.Attributes("name")?.Value, ""),
          .Type = If(loNode.Attributes("type")?.Value, "")}
        For Each loValue As XmlNode In loNode.SelectNodes("value")
          Dim lsEnum As String = loValue.Attributes("enum")?.Value
          If lsEnum IsNot Nothing Then loField.Values(lsEnum) = If(loValue.Attributes("description")?.Value, "")
        Next
        loFields(liNumber) = loField
        liLoaded += 1
      Next
    Catch ex As Exception
      Trace.WriteLine("FIXTagValue::LoadDictionary " & ex.Message, "Error")
      liLoaded = 0
    End Try
    If liLoaded > 0 Then
      moFields = loFields
    ElseIf pbReplace Then
      moFields = New Dictionary(Of Integer, FieldDefinition)
    End If
  End Sub

  Public ReadOnly Property isDictionaryAvailable As Boolean
    Get
      Return moFields.Count > 0
    End Get
  End Property

  ''' <summary>
  ''' Forgets the fields of the last message.
  ''' </summary>
  Public Sub Clear()
    moValues.Clear()
  End Sub

  ''' <summary>
  ''' The value of a field of the last message kept; "" when it has none. Setting changes the
  ''' field (or adds it).
  ''' </summary>
  Public Property FIXTagValue(ByVal piTag As Integer) As String
    Get
      For Each kvp As KeyValuePair(Of Integer, String) In moValues
        If kvp.Key = piTag Then Return kvp.Value
      Next
      Return ""
    End Get
    Set(ByVal value As String)
      For i As Integer = 0 To moValues.Count - 1
        If moValues(i).Key = piTag Then
          moValues(i) = New KeyValuePair(Of Integer, String)(piTag, value)
          Exit Property
        End If
      Next
      moValues.Add(New KeyValuePair(Of Integer, String)(piTag, value))
    End Set
  End Property

  ''' <summary>
  ''' One line per field of FIX text (fields split by SOH or "|"): "[Name] tag = value
  ''' (description)". With pbKeep the fields replace those kept from the last message.
  ''' </summary>
  Public Function Translate(ByVal psMessage As String, ByVal pbKeep As Boolean) As String
    Dim loFields As New List(Of KeyValuePair(Of Integer, String))
    If psMessage IsNot Nothing Then
      For Each lsField As String In psMessage.Split(New Char() {ChrW(1), "|"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim liEquals As Integer = lsField.IndexOf("="c)
        Dim liTag As Integer
        If liEquals > 0 AndAlso Integer.TryParse(lsField.Substring(0, liEquals).Trim, liTag) Then
          loFields.Add(New KeyValuePair(Of Integer, String)(liTag, lsField.Substring(liEquals + 1)))
        End If
      Next
    End If
    If pbKeep Then
      moValues.Clear()
      moValues.AddRange(loFields)
    End If
    Return TranslateFields(loFields)
  End Function

  ''' <summary>
  ''' The kept fields, translated.
  ''' </summary>
  Public Function Translate() As String
    Return TranslateFields(moValues)
  End Function

  Private Function TranslateFields(ByVal poFields As IEnumerable(Of KeyValuePair(Of Integer, String))) As String
    Dim loSB As New System.Text.StringBuilder
    For Each kvp As KeyValuePair(Of Integer, String) In poFields
      Dim loField As FieldDefinition = Nothing
      If moFields.TryGetValue(kvp.Key, loField) Then
        loSB.AppendFormat("[{0}] {1} = {2}", loField.Name, kvp.Key, kvp.Value)
        Dim lsDescription As String = Nothing
        If loField.Values.TryGetValue(kvp.Value, lsDescription) Then loSB.AppendFormat(" ({0})", lsDescription)
      Else
        loSB.AppendFormat("[{0}] {0} = {1}", kvp.Key, kvp.Value)
      End If
      loSB.Append(vbCrLf)
    Next
    Return loSB.ToString
  End Function

End Class
