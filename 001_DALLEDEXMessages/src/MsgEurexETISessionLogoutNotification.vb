' Carries a logout notification with one free-text field, VarText, and converts it between that
' field, a binary layout and an XML trace. In the binary form, the notification header is followed
' by a 16-bit length and 6 pad bytes, and then by the text, using that length as its width. Every
' listed version shares this layout, and the reader uses the stored length to know how much text
' to take.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Common
Imports T4.T4Tools
Imports T4.Config

<CLSCompliant(False)>
Public Class MsgEurexETISessionLogoutNotification : Inherits MsgEurexETIBase 

  Sub New()
    MyBase.New(Messages.MessageType.EurexETISessionLogoutNotification, Messages.MessageCategory.Misc)
  End Sub

  Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(Messages.MessageType.EurexETISessionLogoutNotification, Messages.MessageCategory.Misc, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Clears VarText after the base reset.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    VarText = Nothing
  End Sub


  ''' <summary>
  ''' An unlisted MessageVersion writes nothing, so an empty array is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lMsgStream As MemoryStream = New MemoryStream()
    Dim lWriter As BinaryWriter = New BinaryWriter(lMsgStream, Encoding.UTF8)
    Select Case Me.MessageVersion
      
        Case 1
          WriteNotifHeader(lWriter)
          ' The length written is the text length rounded up to the next multiple of 8, capped
          ' at 2000. For example, 13 characters gives 16, and 1998 gives 2000. A Nothing text
          ' gives 0. Convert.ToUInt16 throws OverflowException for text longer than 65535
          ' characters.
          Dim dwVarTextLen As UShort = 0
          If VarText IsNot Nothing Then
            dwVarTextLen = Convert.ToUInt16(VarText.Length)
            dwVarTextLen = dwVarTextLen + Convert.ToUInt16((8 - dwVarTextLen Mod 8) Mod 8)
            dwVarTextLen = System.Math.Min(dwVarTextLen, Convert.ToUInt16(2000))
          End If
          ' The padded, capped length is both what goes into the length field and what
          ' ETIWriteString receives, so a 13-character text is sent with width 16.
          ETIWriteCounter16(lWriter, dwVarTextLen)
          ETIWritePad(lWriter, 6)
          ETIWriteString(lWriter, VarText, dwVarTextLen)
                    
        ' Repeats the version 1 steps unchanged, including the rounding up to a multiple of 8 and
        ' the 2000 cap.
        Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
          WriteNotifHeader(lWriter)
          Dim dwVarTextLen As UShort = 0
          If VarText IsNot Nothing Then
            dwVarTextLen = Convert.ToUInt16(VarText.Length)
            dwVarTextLen = dwVarTextLen + Convert.ToUInt16((8 - dwVarTextLen Mod 8) Mod 8)
            dwVarTextLen = System.Math.Min(dwVarTextLen, Convert.ToUInt16(2000))
          End If
          ETIWriteCounter16(lWriter, dwVarTextLen)
          ETIWritePad(lWriter, 6)
          ETIWriteString(lWriter, VarText, dwVarTextLen)
                    
    End Select

    Return lMsgStream.ToArray()
  End Function

  ''' <summary>
  ''' Takes the received length directly as the text width; it does not undo the rounding applied
  ''' when writing.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim lMsgStream As MemoryStream = New MemoryStream(pbData)
    Dim lReader As BinaryReader = New BinaryReader(lMsgStream, Encoding.UTF8)
    Select Case Me.MessageVersion
      
        Case 1
          ReadNotifHeader(lReader)
          Dim dwVarTextLen As System.Nullable(Of UInt16) = ETIReadCounter16(lReader)
          ETIReadPad(lReader, 6)
          ' A length of 0 yields Nothing rather than an empty string. If ETIReadCounter16 returned
          ' Nothing, the lifted comparison would give Nothing, which If treats as False, so
          ' VarText would again be Nothing.
          If dwVarTextLen > 0 Then
            VarText = ETIReadString(lReader, Convert.ToInt32(dwVarTextLen))
          Else
            VarText = Nothing
          End If
                    
        Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
          ReadNotifHeader(lReader)
          Dim dwVarTextLen As System.Nullable(Of UInt16) = ETIReadCounter16(lReader)
          ETIReadPad(lReader, 6)
          If dwVarTextLen > 0 Then
            VarText = ETIReadString(lReader, Convert.ToInt32(dwVarTextLen))
          Else
            VarText = Nothing
          End If
                    
    End Select

  End Sub

  ''' <summary>
  ''' The trace holds the notification header plus a single VarText attribute.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lDoc As XmlDocument = New XmlDocument
    Dim lRoot As XmlNode = lDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lDoc.AppendChild(lRoot)
    TraceNotifHeader(lRoot)
    XMLUtil.SaveAttribute(lRoot, NameOf(VarText), VarText)
    Return lRoot.OuterXml
  End Function
  
  Public VarText As String
  
End Class
