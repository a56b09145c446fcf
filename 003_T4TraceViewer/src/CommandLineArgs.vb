''' <summary>
''' Turns an argument array into a file path and optional search and selection settings, ignoring
''' element 0 and reading flag/value pairs after the path.
''' </summary>
Public Class CommandLineArgs

    'Użyteczne?
    '*****************************************************************************************


    Property FilePath As String
    Property SearchText As String
    Property SearchWithRegex As Boolean = False
    Property SelectItemSequence As Long?


    Sub New(psArgs As String())

        If psArgs.Length > 1 Then
            FilePath = psArgs(1)
        End If


        ' Known flags consume their value, so i advances by 2; unknown tokens advance by 1.
        Dim i As Integer = 2
        Do While i < psArgs.Length
            If psArgs(i) = "-find" Then
                If i + 1 < psArgs.Length Then
                    SearchText = psArgs(i + 1)
                    i += 2
                Else
                    ' A flag given last, with no value, fails the whole parse.
                    Throw New ArgumentException
                End If

            ElseIf psArgs(i) = "-regex" Then
                If i + 1 < psArgs.Length Then
                    ' Shares SearchText with -find, so the last one given wins, but a later -find
                    ' leaves SearchWithRegex True.
                    SearchText = psArgs(i + 1)
                    SearchWithRegex = True
                    i += 2
                Else
                    Throw New ArgumentException
                End If

            ElseIf psArgs(i) = "-select" Then
                If i + 1 < psArgs.Length Then
                    ' Long.Parse throws FormatException for a value such as "abc".
                    SelectItemSequence = Long.Parse(psArgs(i + 1))
                    i += 2
                Else
                    Throw New ArgumentException
                End If

            Else
                i += 1
            End If
        Loop


    End Sub



End Class
