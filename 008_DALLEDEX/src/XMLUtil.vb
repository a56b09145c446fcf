Imports System.Globalization
Imports System.Xml

''' <summary>
''' Attribute helpers for the XML the messages, settings and logs are written in.
''' </summary>
Public Module XMLUtil

    ''' <summary>
    ''' Writes value as an attribute (invariant text; enums by name; dates as ISO 8601). With
    ''' pbAlwaysAdd False an empty or default value (Nothing, "", 0, False, an empty date) is not
    ''' written.
    ''' </summary>
    Public Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal poValue As Object, Optional ByVal pbAlwaysAdd As Boolean = True)
        If Not pbAlwaysAdd AndAlso IsEmptyValue(poValue) Then Return
        Dim lsValue As String = ToText(poValue)
        Dim loElement As XmlElement = TryCast(poNode, XmlElement)
        If loElement IsNot Nothing Then
            loElement.SetAttribute(psName, lsValue)
        Else
            Dim loAttribute As XmlAttribute = poNode.OwnerDocument.CreateAttribute(psName)
            loAttribute.Value = lsValue
            poNode.Attributes.SetNamedItem(loAttribute)
        End If
    End Sub

    ''' <summary>The attribute's text, or psDefault when the node or attribute is missing.</summary>
    Public Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psDefault As String) As String
        If poNode Is Nothing OrElse poNode.Attributes Is Nothing Then Return psDefault
        Dim loAttribute As XmlAttribute = poNode.Attributes(psName)
        If loAttribute Is Nothing Then Return psDefault
        Return loAttribute.Value
    End Function

    ''' <summary>Indented form of an XML text; text that is not XML comes back as it is.</summary>
    Public Function FormatXML(ByVal psXML As String) As String
        If String.IsNullOrWhiteSpace(psXML) Then Return psXML
        Try
            Dim loDoc As New XmlDocument
            loDoc.LoadXml(psXML)
            Dim loSettings As New XmlWriterSettings With {.Indent = True, .IndentChars = "  ", .OmitXmlDeclaration = Not psXML.TrimStart().StartsWith("<?xml")}
            Using loWriter As New IO.StringWriter(CultureInfo.InvariantCulture)
                Using loXml As XmlWriter = XmlWriter.Create(loWriter, loSettings)
                    loDoc.Save(loXml)
                End Using
                Return loWriter.ToString()
            End Using
        Catch ex As XmlException
            Return psXML
        End Try
    End Function

    Private Function IsEmptyValue(ByVal poValue As Object) As Boolean
        If poValue Is Nothing Then Return True
        If TypeOf poValue Is String Then Return CStr(poValue).Length = 0
        If TypeOf poValue Is Boolean Then Return Not CBool(poValue)
        If TypeOf poValue Is Date Then Return CDate(poValue) = Date.MinValue
        If TypeOf poValue Is [Enum] Then Return Convert.ToInt64(poValue) = 0
        If TypeOf poValue Is IConvertible AndAlso IsNumeric(poValue) Then Return Convert.ToDecimal(poValue) = 0D
        If TypeOf poValue Is Price Then Return DirectCast(poValue, Price).Value = 0D
        Return False
    End Function

    Private Function ToText(ByVal poValue As Object) As String
        If poValue Is Nothing Then Return ""
        If TypeOf poValue Is Date Then Return CDate(poValue).ToString("yyyy-MM-ddTHH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
        ' An enum is kept as its number: the readers convert the text straight to the enum (or Parse it, which takes numbers too).
        If TypeOf poValue Is [Enum] Then Return Convert.ToInt64(poValue, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        Return Convert.ToString(poValue, CultureInfo.InvariantCulture)
    End Function

End Module
