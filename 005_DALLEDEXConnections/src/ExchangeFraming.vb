Option Explicit On
Imports System.IO

''' <summary>
''' Receive-side helpers of the exchange links: the reverse lookup from a wire code to the
''' MessageType that the send side maps it from, and the FIX frame reader.
''' </summary>
Friend Module ExchangeFraming

    ''' <summary>
    ''' The first MessageType for which the send-side mapping gives this code; Nothing when none
    ''' does. Mappings that throw for a type count as no match.
    ''' </summary>
    Friend Function FindMessageType(ByVal poMatch As Func(Of DALLEDEX.Messages.MessageType, Boolean)) As DALLEDEX.Messages.MessageType?
        For Each lenType As DALLEDEX.Messages.MessageType In [Enum].GetValues(GetType(DALLEDEX.Messages.MessageType))
            Try
                If poMatch(lenType) Then Return lenType
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads one FIX frame ("8=…|9=n|35=type|…|10=ccc|", | being SOH) at the stream position, the
    ''' inverse of the FIX links' OnSendMessage. Returns 1 with the type and the payload after the
    ''' 35 tag and the position past the frame, 0 when the frame is not complete yet, and -1 when
    ''' the bytes are not a valid frame (psError says why).
    ''' </summary>
    Friend Function ReadFIXFrame(ByVal poStream As MemoryStream, ByRef psFixType As String, ByRef pbBody() As Byte, ByRef psError As String) As Integer
        Const SOH As Byte = 1
        Dim lbBuf() As Byte = poStream.GetBuffer()
        Dim liStart As Integer = CInt(poStream.Position)
        Dim liEnd As Integer = CInt(poStream.Length)

        Dim liPos As Integer = Array.IndexOf(lbBuf, SOH, liStart, liEnd - liStart)
        If liPos < 0 Then Return 0
        If lbBuf(liStart) <> Asc("8"c) OrElse lbBuf(liStart + 1) <> Asc("="c) Then
            psError = "Begin string [8=] expected"
            Return -1
        End If
        ' 9=<length><SOH>
        Dim liLenEnd As Integer = Array.IndexOf(lbBuf, SOH, liPos + 1, liEnd - liPos - 1)
        If liLenEnd < 0 Then Return 0
        Dim lsLength As String = System.Text.Encoding.ASCII.GetString(lbBuf, liPos + 1, liLenEnd - liPos - 1)
        Dim liBodyLength As Integer
        If Not lsLength.StartsWith("9=") OrElse Not Integer.TryParse(lsLength.Substring(2), liBodyLength) Then
            psError = "Body length [9=] expected, but [" & lsLength & "] received"
            Return -1
        End If
        Dim liBodyStart As Integer = liLenEnd + 1
        Dim liBodyEnd As Integer = liBodyStart + liBodyLength
        ' The trailer "10=ccc<SOH>" is 7 bytes.
        If liBodyEnd + 7 > liEnd Then Return 0
        Dim lsTrailer As String = System.Text.Encoding.ASCII.GetString(lbBuf, liBodyEnd, 7)
        If Not lsTrailer.StartsWith("10=") OrElse lbBuf(liBodyEnd + 6) <> SOH Then
            psError = "Checksum [10=] expected, but [" & lsTrailer & "] received"
            Return -1
        End If
        Dim lsCheck As String = FIXUtil.CalcChecksum(System.Text.Encoding.ASCII.GetString(lbBuf, liStart, liBodyEnd - liStart))
        If lsCheck <> lsTrailer.Substring(3, 3) Then
            psError = "Checksum [" & lsTrailer.Substring(3, 3) & "] does not match calculated [" & lsCheck & "]"
            Return -1
        End If
        ' 35=<type><SOH><payload>
        Dim liTypeEnd As Integer = Array.IndexOf(lbBuf, SOH, liBodyStart, liBodyLength)
        Dim lsTypeTag As String = If(liTypeEnd < 0, "", System.Text.Encoding.ASCII.GetString(lbBuf, liBodyStart, liTypeEnd - liBodyStart))
        If Not lsTypeTag.StartsWith("35=") Then
            psError = "Message type [35=] expected, but [" & lsTypeTag & "] received"
            Return -1
        End If
        psFixType = lsTypeTag.Substring(3)
        ReDim pbBody(liBodyEnd - liTypeEnd - 2)
        Array.Copy(lbBuf, liTypeEnd + 1, pbBody, 0, pbBody.Length)
        poStream.Position = liBodyEnd + 7
        Return 1
    End Function

End Module
