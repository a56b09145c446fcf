' Saves a MailMessage to a file in MIME form by reaching into non-public members of
' System.Net.Mail through reflection. It builds the internal MailWriter over the open file stream,
' has the message's non-public Send method write itself through that writer, and then closes the
' writer. The writer has to be closed before the Using block disposes the stream.
Imports System.Net.Mail

Friend Module MailUtility

    Public Sub Save(ByVal message As MailMessage, ByVal filename As String, Optional ByVal addUnsentHeader As Boolean = True)
        ' FileMode.Create replaces any existing file with the same name.
        Using filestream = System.IO.File.Open(filename, IO.FileMode.Create)
            If addUnsentHeader Then
                Dim binaryWriter = New IO.BinaryWriter(filestream)
                ' These bytes go straight to the stream before the MIME writer exists, so this
                ' header becomes the file's first line.
                binaryWriter.Write(Text.Encoding.UTF8.GetBytes("X-Unsent: 1" + Environment.NewLine))
            End If
            Dim assembly = GetType(Net.Mail.SmtpClient).Assembly
            Dim mailWriterType = assembly.GetType("System.Net.Mail.MailWriter")
            Dim mailWriterContructor = mailWriterType.GetConstructor(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Type() {GetType(IO.Stream)}, Nothing)
            Dim mailWriter = mailWriterContructor.Invoke(New Object() {filestream})
            Dim sendMethod = GetType(MailMessage).GetMethod("Send", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' GetMethod returns Nothing when no such member exists, so this Invoke throws if the
            ' runtime's internal Send does not match this lookup and argument list.
            sendMethod.Invoke(message, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Object() {mailWriter, True, True}, Nothing)
            Dim closeMethod = mailWriter.GetType().GetMethod("Close", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            closeMethod.Invoke(mailWriter, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Object() {}, Nothing)
        End Using
    End Sub

End Module
