' Turns DALLEDEX messages into length-prefixed JSON-style text frames and parses such frames back
' into messages. OnSendMessage wraps the message body as the "values" member alongside msg_type
' and sequence_number, and prefixes the frame with a six-digit length. ProcessBufferImp reads the
' length and then the frame. It parses the frame through GetMsgXML, ReadNextMsg, TrimFirst and
' NtKNFormat into an XML tree to find the type and sequence. It passes the raw values text on as
' the message body. Both sequence counters are reset by StartSocketImp and must advance by exactly
' one per frame.
Imports T4.Exceptions

Public Class NtKNConnection2
    Inherits BaseSocketConnection

    ''' <summary>
    ''' Last sequence number sent. OnSendMessage increments it before writing, so the first frame
    ''' after StartSocketImp carries 1.
    ''' </summary>
    Private mlSeqSend As Long = 0
    ''' <summary>
    ''' Last sequence number accepted. ProcessBufferImp expects one more than this, which is 1 right
    ''' after a reset.
    ''' </summary>
    Private mlSeqRec As Long = 0

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig, "Error", False, 250000, 100000)

        Me.Batching = BatchSetting.None
    End Sub

#Region "Processing Methods"
    ''' <summary>Write class data from the Message</summary>
    Protected Overrides Function OnSendMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
        Try
            ' A type with no wire name skips the whole body, so nothing is sent and the function
            ' returns its default, False.
            Dim lsType As String = MsgTypeToNtKN(poMessage.MessageType)
            If lsType <> "" Then
                Dim loBuf As New System.Text.StringBuilder
                loBuf.Append("{")
                loBuf.Append("""msg_type"":")
                loBuf.Append("""" & lsType & """,")
                Dim lsBuf As String
                ' Incremented before it is written, so send numbering starts at 1 and matches the
                ' receiver's expectation of mlSeqRec + 1.
                mlSeqSend += 1
                loBuf.Append("""sequence_number"":")
                loBuf.Append(Me.mlSeqSend.ToString & ",")
                loBuf.Append("""values"":")
                ' The message body is inserted verbatim as UTF-8 text, so it must already be a
                ' JSON value. Nothing is escaped or checked here.
                loBuf.Append(System.Text.Encoding.UTF8.GetString(poMessage.Bytes))
                loBuf.Append("}")

                ' The prefix is the character count of the text, padded to six digits. A
                ' 42-character frame goes out as 000042 followed by the text, and ProcessBufferImp
                ' reads those six digits back as the frame length.
                lsBuf = String.Format("{0:000000}{1}", loBuf.Length, loBuf.ToString)
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("NtKNConnection2::OnSendMessage " & Me.GetDescription & " " & lsBuf, "T4Connection")
                Return OnSendMessageImp(System.Text.Encoding.UTF8.GetBytes(lsBuf))
            End If

        Catch loErr As Exception
            ' On any exception the connection is dropped and the function returns False.
            StandardDisconnectOnError("NtKNConnection2::OnSendMessage", "Error", loErr)
        End Try

    End Function
    ''' <summary>
    ''' Maps the six supported message types to their wire names. Any other type yields an empty
    ''' string, which OnSendMessage treats as "do not send".
    ''' </summary>
    Private Function MsgTypeToNtKN(ByVal penType As DALLEDEX.Messages.MessageType) As String
        ' #4050 public const MsgType_LOGIN Value(4050)
        ' #4051 public const MsgType_STATUS Value(4051)
        ' #4052 public const MsgType_HEARTBEAT Value(4052)
        ' #4053 public const MsgType_UPDATE Value(4053)
        ' #4054 public const MsgType_DELETE Value(4054)

        Select Case penType
            Case DALLEDEX.Messages.MessageType.MsgType_LOGIN : Return "LOGIN"
            Case DALLEDEX.Messages.MessageType.MsgType_STATUS : Return "STATUS"
            Case DALLEDEX.Messages.MessageType.MsgType_HEARTBEAT : Return "HEARTBEAT"
            Case DALLEDEX.Messages.MessageType.MsgType_UPDATE : Return "UPDATE"
            Case DALLEDEX.Messages.MessageType.MsgType_DELETE : Return "DELETE"
            Case DALLEDEX.Messages.MessageType.MsgType_REQUEST : Return "REQUEST"
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Inverse of MsgTypeToNtKN. An unknown name falls out of the Select with no Return, so the
    ''' function yields the enum's default value 0.
    ''' </summary>
    Private Function NtKNToMsgType(ByVal psType As String) As DALLEDEX.Messages.MessageType
        ' #4050 public const MsgType_LOGIN Value(4050)
        ' #4051 public const MsgType_STATUS Value(4051)
        ' #4052 public const MsgType_HEARTBEAT Value(4052)
        ' #4053 public const MsgType_UPDATE Value(4053)
        ' #4054 public const MsgType_DELETE Value(4054)

        Select Case psType
            Case "LOGIN" : Return DALLEDEX.Messages.MessageType.MsgType_LOGIN
            Case "STATUS" : Return DALLEDEX.Messages.MessageType.MsgType_STATUS
            Case "HEARTBEAT" : Return DALLEDEX.Messages.MessageType.MsgType_HEARTBEAT
            Case "UPDATE" : Return DALLEDEX.Messages.MessageType.MsgType_UPDATE
            Case "DELETE" : Return DALLEDEX.Messages.MessageType.MsgType_DELETE
            Case "REQUEST" : Return DALLEDEX.Messages.MessageType.MsgType_REQUEST
        End Select
    End Function
    ''' <summary>Returns an XmlNode from an NtKN String</summary>
    Public Shared Function GetMsgXML(ByVal psData As String) As System.Xml.XmlNode
        ' The parse hangs under a synthetic Root element, so a top-level object becomes Root/Msg.
        ' ProcessBufferImp relies on this layout when it takes FirstChild.
        Dim loDoc As New System.Xml.XmlDocument
        Dim loNode As System.Xml.XmlNode = loDoc.CreateNode(System.Xml.XmlNodeType.Element, "Root", "")
        loDoc.AppendChild(loNode)
        ReadNextMsg(loNode, psData, False)
        Return loNode
    End Function
    ''' <summary>
    ''' Reads one JSON value at the head of psData, appends it under poNode, and returns the unread
    ''' remainder, trimmed. Objects become Msg elements. A string followed by a colon becomes an
    ''' Item with a Key attribute, and its value is parsed into that Item. Scalars set a Value
    ''' attribute on poNode, or become Value children when pbList is True inside an array. For
    ''' example, {"a":[1,2]} gives Msg/Item Key=a holding Value 1 and Value 2.
    ''' </summary>
    Private Shared Function ReadNextMsg(ByVal poNode As System.Xml.XmlNode, ByVal psData As String, ByVal pbList As Boolean) As String
        Dim lsData As String = psData
        If lsData.StartsWith("[") Then
            lsData = TrimFirst(lsData, "["c)
            While Not lsData.StartsWith("]"c)
                ' Checked inside the loop because StartsWith("]") is False on empty text; without
                ' this check a truncated array would loop forever.
                If lsData.Length = 0 Then Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading an array value")
                lsData = ReadNextMsg(poNode, lsData, True)
                ' Commas are optional to this parser: TrimFirst removes one only when it is
                ' present.
                lsData = TrimFirst(lsData, ","c)
            End While
            lsData = TrimFirst(lsData, "]"c)
        ElseIf lsData.StartsWith("{") Then
            Dim loMsg As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Msg", "")
            poNode.AppendChild(loMsg)
            lsData = TrimFirst(lsData, "{"c)
            While Not lsData.StartsWith("}"c)
                If lsData.Length = 0 Then Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading a message value")
                lsData = ReadNextMsg(loMsg, lsData, False)
                lsData = TrimFirst(lsData, ","c)
            End While
            lsData = TrimFirst(lsData, "}"c)
        ElseIf psData.StartsWith(""""c) Then
            ' our data is a string value
            Dim lsValue As String
            ' The empty literal is handled separately because the closing-quote test below ignores
            ' a quote at index 0.
            If lsData.StartsWith("""""") Then
                lsData = TrimFirst(lsData, """"c)
                lsData = TrimFirst(lsData, """"c)
                lsValue = ""
            Else
                lsData = lsData.Substring(1)
                Dim liIndex As Integer = -1
                Do
                    ' The first quote preceded by an even number of backslashes closes the string.
                    liIndex = lsData.IndexOf(""""c, liIndex + 1)
                    If liIndex < 0 Then Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading a string value")
                    ' The count of backslashes right before the quote is liIndex minus the length
                    ' after trailing backslashes are trimmed. Take ab\"c" after the opening quote:
                    ' the quote at 3 has 3 - 2 = 1 backslash, which is odd, so it is escaped. The
                    ' quote at 5 has 0 backslashes and closes the value ab\"c.
                    If liIndex >= 1 AndAlso (liIndex - lsData.Substring(0, liIndex).TrimEnd("\"c).Length) Mod 2 = 0 Then Exit Do
                Loop
                lsValue = NtKNFormat(lsData.Substring(0, liIndex))
                lsData = lsData.Substring(liIndex + 1)
            End If
            ' A colon after the string turns it into a key, and the value that follows is parsed
            ' recursively into the new Item.
            If lsData.StartsWith(":"c) Then
                Dim loItem As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Item", "")
                XMLUtil.SaveAttribute(loItem, "Key", lsValue)
                poNode.AppendChild(loItem)
                lsData = TrimFirst(lsData, ":"c)
                lsData = ReadNextMsg(loItem, lsData, False)
            ElseIf pbList Then
                Dim loValue As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Value", "")
                XMLUtil.SaveAttribute(loValue, "Value", lsValue)
                poNode.AppendChild(loValue)
            Else
                ' Outside an array, a string value becomes the Value attribute of the enclosing
                ' Item.
                XMLUtil.SaveAttribute(poNode, "Value", lsValue)
            End If
        Else
            ' Our data is an integer or float value
            Dim liIndex As Integer = 0
            Do While liIndex < lsData.Length
                Dim lsTest As String = lsData.Substring(liIndex, 1)
                ' A scalar ends at a comma, a closing brace or bracket, or a space. Any other
                ' character is kept, so true, false and null are stored as text like numbers.
                If lsTest = "," OrElse lsTest = "}" OrElse lsTest = "]" OrElse lsTest = " " Then Exit Do
                liIndex += 1
            Loop
            ' A scalar must be followed by one of those terminators. A number that runs to the end
            ' of the data throws, so a bare top-level number is rejected.
            If liIndex >= lsData.Length Then Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading an integer or float value")
            Dim lsValue As String = lsData.Substring(0, liIndex)
            lsData = lsData.Substring(liIndex)
            If pbList Then
                Dim loValue As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Value", "")
                XMLUtil.SaveAttribute(loValue, "Value", lsValue)
                poNode.AppendChild(loValue)
            Else
                XMLUtil.SaveAttribute(poNode, "Value", lsValue)
            End If
        End If

        Return lsData.Trim
    End Function
    ''' <summary>
    ''' Removes psChar only when it leads the text, but trims whitespace either way; this is how the
    ''' parser skips spaces between tokens.
    ''' </summary>
    Private Shared Function TrimFirst(ByVal psData As String, ByVal psChar As Char) As String
        If psData.StartsWith(psChar) Then
            Return psData.Substring(1).Trim
        End If
        Return psData.Trim
    End Function
    ''' <summary>
    ''' Unescapes JSON string content. Splitting on a double backslash first keeps an escaped
    ''' backslash from pairing with the next character. For example, a\\nb splits into a and nb,
    ''' which rejoin as a\nb with a literal backslash rather than a newline.
    ''' </summary>
    Private Shared Function NtKNFormat(ByVal psData As String) As String
        Dim lsParts() As String = psData.Split(New String() {"\\"}, StringSplitOptions.None)
        For liPart As Integer = 0 To lsParts.Length - 1
            Dim lsData As String = lsParts(liPart)
            lsData = lsData.Replace("\""", """")
            lsData = lsData.Replace("\/", "/")
            lsData = lsData.Replace("\b", ChrW(8))
            lsData = lsData.Replace("\f", ChrW(12))
            ' Replaced before the single escapes so the pair yields one CR LF. The vbNewLine used
            ' below is also CR LF, so a lone \n becomes two characters.
            lsData = lsData.Replace("\r\n", ControlChars.NewLine) ' Windows Style New Line
            lsData = lsData.Replace("\n", vbNewLine)
            lsData = lsData.Replace("\r", vbCr)
            lsData = lsData.Replace("\t", ControlChars.Tab)
            Dim liIndex As Integer = -1
            Do
                liIndex = lsData.IndexOf("\u", liIndex + 1)
                If liIndex < 0 Then Exit Do
                Dim lsSub As String = lsData.Substring(liIndex + 2, 4)
                lsData = lsData.Remove(liIndex, 6)
                ' Val with the &H prefix reads the four characters as hexadecimal.
                Dim lsValue As String = ChrW(System.Convert.ToInt32(Val("&H" & lsSub)))
                lsData = lsData.Insert(liIndex, lsValue)
            Loop
            lsParts(liPart) = lsData
        Next
        Return String.Join("\", lsParts)
    End Function
#End Region

    ''' <summary>
    ''' Reads one frame, the inverse of OnSendMessage: six length digits, then
    ''' {"msg_type":"X","sequence_number":N,"values":...}. The values text becomes the body of the
    ''' message of type X; sequence numbers must follow on from the last one.
    ''' </summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            ' Nothing is read until the six-digit length prefix has arrived.
            If Me.moReadStream.Position + 6 > Me.moReadStream.Length Then Return False
            Dim loReader As New System.IO.BinaryReader(Me.moReadStream, System.Text.Encoding.UTF8)
            ' The prefix is decoded as ASCII. Text that Integer.TryParse rejects drops the
            ' connection.
            Dim lsLength As String = System.Text.Encoding.ASCII.GetString(loReader.ReadBytes(6))
            Dim liLength As Integer
            If Not Integer.TryParse(lsLength, liLength) Then
                Trace.WriteLine("NtKNConnection2::ProcessBufferImp " & Me.GetDescription & " Length expected, but [" & lsLength & "] received", "Error")
                RaiseDisconnected("ProcessBufferImp: Length expected, but [" & lsLength & "] received")
                Return False
            End If
            ' Returns False until all liLength bytes of the frame are buffered.
            If Me.moReadStream.Position + liLength > Me.moReadStream.Length Then Return False
            Dim lsData As String = System.Text.Encoding.UTF8.GetString(loReader.ReadBytes(liLength))
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("NtKNConnection2::ProcessBufferImp " & Me.GetDescription & " " & lsData, "T4Connection")

            ' Only msg_type and sequence_number are taken from the tree. A missing sequence_number
            ' stays 0, which can never equal mlSeqRec + 1, so such a frame is treated as old and
            ' skipped.
            Dim loMsg As System.Xml.XmlNode = GetMsgXML(lsData).FirstChild
            Dim lsType As String = ""
            Dim llSequence As Long = 0
            For Each loItem As System.Xml.XmlNode In loMsg.ChildNodes
                Select Case XMLUtil.GetAttribute(loItem, "Key", "")
                    Case "msg_type" : lsType = XMLUtil.GetAttribute(loItem, "Value", "")
                    Case "sequence_number" : llSequence = CLng(XMLUtil.GetAttribute(loItem, "Value", "0"))
                End Select
            Next
            Dim liValues As Integer = lsData.IndexOf("""values"":")
            ' The body is cut from the raw text rather than rebuilt from XML: it runs from just
            ' after the nine characters of "values": up to the last closing brace. For
            ' {"msg_type":"UPDATE","sequence_number":3,"values":{"a":1}} this gives {"a":1}.
            Dim lsValues As String = If(liValues < 0, "", lsData.Substring(liValues + 9, lsData.LastIndexOf("}"c) - liValues - 9))

            ' Only the next number is dispatched. A gap drops the connection; a repeat or an older
            ' number is logged and skipped, and True is still returned.
            If llSequence = Me.mlSeqRec + 1 Then
                Me.mlSeqRec = llSequence
                ProcessMessage(CShort(NtKNToMsgType(lsType)), 0, System.Text.Encoding.UTF8.GetBytes(lsValues))
            ElseIf llSequence > Me.mlSeqRec Then
                Trace.WriteLine("NtKNConnection2::ProcessBufferImp " & Me.GetDescription & " Sequence number [" & (mlSeqRec + 1) & "] expected, but [" & llSequence & "] received", "Error")
                RaiseDisconnected("ProcessBufferImp: Sequence number [" & (mlSeqRec + 1) & "] expected, but [" & llSequence & "] received")
                Return False
            Else
                Trace.WriteLine("NtKNConnection2::ProcessBufferImp " & Me.GetDescription & " Sequence number [" & (mlSeqRec + 1) & "] expected, but old [" & llSequence & "] received", "Warning")
            End If
            Return True
        Catch ex As Exception
            ' Any parse error returns False without logging or disconnecting.
            Return False
        End Try
    End Function

    Protected Overrides Sub StartSocketImp()
        ' Both directions count from 1 again on each new socket.
        mlSeqSend = 0
        mlSeqRec = 0
    End Sub

End Class
