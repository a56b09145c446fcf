' Represents a session logout request that carries only the standard request header. For every
' listed version, building and parsing handle just that header, so the binary form does not differ
' between versions. The XML trace likewise holds only the header.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Common
Imports T4.T4Tools
Imports T4.Config

<CLSCompliant(False)>
Public Class MsgEurexETISessionLogout : Inherits MsgEurexETIBase 

  Sub New()
    MyBase.New(Messages.MessageType.EurexETISessionLogout, Messages.MessageCategory.Misc)
  End Sub

  Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(Messages.MessageType.EurexETISessionLogout, Messages.MessageCategory.Misc, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
  End Sub


  ''' <summary>
  ''' An unlisted MessageVersion writes no header, and an empty array is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lMsgStream As MemoryStream = New MemoryStream()
    Dim lWriter As BinaryWriter = New BinaryWriter(lMsgStream, Encoding.UTF8)
    Select Case Me.MessageVersion
      
        Case 1
          WriteRequestHeader(lWriter)
                    
        Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
          WriteRequestHeader(lWriter)
    End Select

    Return lMsgStream.ToArray()
  End Function

  ''' <summary>
  ''' Reads only the request header; there are no body fields to read for any listed version.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim lMsgStream As MemoryStream = New MemoryStream(pbData)
    Dim lReader As BinaryReader = New BinaryReader(lMsgStream, Encoding.UTF8)
    Select Case Me.MessageVersion
      
        Case 1
          ReadRequestHeader(lReader)
          
        Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
          ReadRequestHeader(lReader)
          
    End Select

  End Sub

  ''' <summary>
  ''' The trace element is named after MessageType and contains only the request header attributes.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lDoc As XmlDocument = New XmlDocument
    Dim lRoot As XmlNode = lDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lDoc.AppendChild(lRoot)
    TraceRequestHeader(lRoot)
    Return lRoot.OuterXml
  End Function
  
  ''' <summary>
  ''' Fixed True for every version.
  ''' </summary>
  Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
    Get
      Return True
    End Get
  End Property

End Class
