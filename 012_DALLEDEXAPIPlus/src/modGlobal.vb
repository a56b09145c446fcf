' Shared helpers for the API: per-server registry settings under the current user, the
' release-notes launcher and a date helper. GetRegString and SetRegString pick a registry key path
' from the server type; ShowReleaseNotes uses them to compare the last recorded version with the
' new one and to record the new version after opening the notes page.
Option Explicit On
Option Strict On
Imports Microsoft.Win32
Imports System.Configuration
Imports System.IO.Compression
Imports System.IO.IsolatedStorage
Imports System.Threading.Thread
Module modGlobal


    ''' <summary>
    ''' Each server type maps to one of these paths under HKEY_CURRENT_USER.
    ''' </summary>
    Friend gcsRegCommonKeyPath As String = "Software\WELVANIX\Common"
    Friend gcsRegLiveKeyPath As String = "Software\WELVANIX\T4"
    Friend gcsRegSimKeyPath As String = "Software\WELVANIX\T4Sim"
    Friend gcsRegTestKeyPath As String = "Software\WELVANIX\T4Test"
    Friend gcsRegMirrorKeyPath As String = "Software\WELVANIX\T4Mirror"

#Region "Registry"

    ''' <summary>
    ''' Returns an empty string when the server type matches no case, the key does not exist or the
    ''' value is absent; the opened key is disposed after reading.
    ''' </summary>
    Friend Function GetRegString(ByVal name As String, ByVal penServer As APIServerType) As String

        Dim oKeyUsers As RegistryKey = Microsoft.Win32.Registry.CurrentUser
        Dim oAPIKey As RegistryKey = Nothing

        Select Case penServer
            Case APIServerType.Live
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegLiveKeyPath)

            Case APIServerType.Sim
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegSimKeyPath)

            Case APIServerType.Test
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegTestKeyPath)

            Case APIServerType.Mirror
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegMirrorKeyPath)
        End Select

        If oAPIKey Is Nothing Then
            Return ""
        Else
            Using oAPIKey
                Return CType(oAPIKey.GetValue(name, ""), String)
            End Using
        End If

    End Function

    ''' <summary>
    ''' Opens the key writable and creates it when missing, so the first write for a server type
    ''' builds its key path; an unmatched server type writes nothing.
    ''' </summary>
    Friend Sub SetRegString(ByVal name As String, ByVal value As String, ByVal penServer As APIServerType)

        Dim oKeyUsers As RegistryKey = Microsoft.Win32.Registry.CurrentUser
        Dim oAPIKey As RegistryKey = Nothing

        Select Case penServer
            Case APIServerType.Live
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegLiveKeyPath, True)

            Case APIServerType.Sim
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegSimKeyPath, True)

            Case APIServerType.Test
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegTestKeyPath, True)

            Case APIServerType.Mirror
                oAPIKey = oKeyUsers.OpenSubKey(gcsRegMirrorKeyPath, True)
        End Select

        If oAPIKey Is Nothing Then
            Select Case penServer
                Case APIServerType.Live
                    oAPIKey = oKeyUsers.CreateSubKey(gcsRegLiveKeyPath)

                Case APIServerType.Sim
                    oAPIKey = oKeyUsers.CreateSubKey(gcsRegSimKeyPath)

                Case APIServerType.Test
                    oAPIKey = oKeyUsers.CreateSubKey(gcsRegTestKeyPath)

                Case APIServerType.Mirror
                    oAPIKey = oKeyUsers.CreateSubKey(gcsRegMirrorKeyPath)
            End Select

        End If

        If oAPIKey IsNot Nothing Then
            Using oAPIKey
                oAPIKey.SetValue(name, value)
            End Using
        End If

    End Sub

#End Region ' Registry

#Region "Release Notes"

    ''' <summary>
    ''' The ReleaseNotesURL app setting, trimmed, overrides the built-in address; a failure reading
    ''' configuration is traced and leaves the default.
    ''' </summary>
    Private Function GetReleaseNotesURL() As String

        Dim strResult = "https://help.example/T4%20Client%20Guide.Release%20Notes.ashx"

        Try
            If ConfigurationManager.AppSettings("ReleaseNotesURL") IsNot Nothing Then
                strResult = ConfigurationManager.AppSettings("ReleaseNotesURL").Trim()
            End If
        Catch ex As Exception
            Trace.WriteLine("modGlobal::GetReleaseNotesURL Error: " & ex.ToString, gcsErrorCatagory)
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' With pblnCheckVersion False the notes open regardless of versions; with True they open only
    ''' when the converted new version exceeds the stored LastVersion. LastVersion is updated only
    ''' after the page is launched, so a blank URL leaves the notes pending for the next check.
    ''' </summary>
    Friend Sub ShowReleaseNotes(poHost As Host, Optional ByVal pblnCheckVersion As Boolean = False)

        Try

            Dim sOldVersion As String = GetRegString("LastVersion", poHost.Settings.ServerType)
            Dim dOldVersion As Double = Util.ConvertVersion(sOldVersion)
            Dim dNewVersion As Double = Util.ConvertVersion(poHost.Settings.NewVersion)

            If poHost IsNot Nothing _
                AndAlso (Not pblnCheckVersion OrElse dNewVersion > dOldVersion) Then

                Dim strURL = GetReleaseNotesURL()
                If Not String.IsNullOrWhiteSpace(strURL) Then

                    Dim p As New Process()
                    p.StartInfo.FileName = strURL
                    ' UseShellExecute lets the URL open in the default browser instead of being
                    ' run as a file.
                    p.StartInfo.UseShellExecute = True
                    p.Start()

                    SetRegString("LastVersion", poHost.Settings.NewVersion, poHost.Settings.ServerType)

                End If

            End If

        Catch ex As Exception
            Trace.WriteLine("modGlobal::ShowReleaseNotes Error: " & ex.ToString, gcsErrorCatagory)
        End Try

    End Sub

#End Region ' Release Notes

#Region "Utilities"

    ''' <summary>
    ''' Keeps only the calendar date; the result's Kind is Unspecified whatever the input's Kind.
    ''' </summary>
    Private Function StripTime(ByVal pDate As DateTime) As Date
        Dim oDate As New Date(pDate.Year, pDate.Month, pDate.Day)
        Return oDate
    End Function

#End Region ' Utilities

End Module
