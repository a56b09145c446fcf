Imports System.IO

''' <summary>
''' File helpers shared by the trace and connection logs.
''' </summary>
Public Module FileUtil

    ''' <summary>
    ''' Purge old log files in psPath that match psPattern: every file older than piMaxDays goes,
    ''' then the oldest ones while the files still total more than pdMaxTotalBytes, but never a
    ''' file younger than piMinDays. Files that cannot be deleted (in use) are skipped.
    ''' </summary>
    Public Sub DeleteOldFiles(psPath As String, psPattern As String, piMinDays As Integer, piMaxDays As Integer, pdMaxTotalBytes As Decimal)

        Try
            If String.IsNullOrEmpty(psPath) OrElse Not Directory.Exists(psPath) Then Return

            Dim ldNow As Date = Date.Now
            Dim loFiles As List(Of FileInfo) = New DirectoryInfo(psPath).GetFiles(psPattern).OrderBy(Function(f) f.LastWriteTime).ToList()
            Dim ldTotal As Decimal = loFiles.Sum(Function(f) CDec(f.Length))

            For Each loFile As FileInfo In loFiles
                Dim ldAge As Double = (ldNow - loFile.LastWriteTime).TotalDays
                If ldAge < piMinDays Then Exit For
                If ldAge > piMaxDays OrElse ldTotal > pdMaxTotalBytes Then
                    Dim llLength As Long = loFile.Length
                    Try
                        loFile.Delete()
                        ldTotal -= llLength
                    Catch ex As Exception
                        ' in use or no rights: leave it for the next purge
                    End Try
                End If
            Next

        Catch ex As Exception
            ' a purge must never stop the caller from logging
        End Try

    End Sub

End Module
