Imports Newtonsoft.Json.Linq

Partial Public Class APIConfiguration

  ''' <summary>
  ''' The server list in its JSON form (ServerConfigurationClient): the same document as the XML
  ''' one, an object's plain values being the element's attributes, its objects the child
  ''' elements (an array gives one child element per item).
  ''' </summary>
  Friend Sub Load(poSettings As Settings, psJson As String)
    Dim loDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlElement = loDoc.CreateElement("T4API")
    loDoc.AppendChild(loRoot)
    AddJsonObject(loRoot, JObject.Parse(psJson))
    Load(poSettings, loRoot)
  End Sub

  Private Shared Sub AddJsonObject(poElement As Xml.XmlElement, poObject As JObject)
    For Each loProp As JProperty In poObject.Properties
      Select Case loProp.Value.Type
        Case JTokenType.Object
          AddJsonObject(AddChild(poElement, loProp.Name), CType(loProp.Value, JObject))
        Case JTokenType.Array
          For Each loItem As JToken In CType(loProp.Value, JArray)
            Dim loChild As Xml.XmlElement = AddChild(poElement, loProp.Name)
            If loItem.Type = JTokenType.Object Then AddJsonObject(loChild, CType(loItem, JObject))
          Next
        Case JTokenType.Null
        Case Else
          poElement.SetAttribute(loProp.Name, Convert.ToString(CType(loProp.Value, JValue).Value, Globalization.CultureInfo.InvariantCulture))
      End Select
    Next
  End Sub

  Private Shared Function AddChild(poElement As Xml.XmlElement, psName As String) As Xml.XmlElement
    Dim loChild As Xml.XmlElement = poElement.OwnerDocument.CreateElement(psName)
    poElement.AppendChild(loChild)
    Return loChild
  End Function

End Class
