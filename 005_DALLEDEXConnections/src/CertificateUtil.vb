' Finds an X509 certificate by name, searching the local machine's personal store first and then a
' file beside the executable. The store search keeps unexpired certificates whose subject contains
' the name without ".pfx" and returns the one that became valid most recently. The file search
' uses the name unchanged and an optional password. It returns Nothing, with an error trace, when
' the file is missing or cannot be loaded.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography.X509Certificates


Public Class CertificateUtil

    Public Shared Function GetCertificate(psCertName As String, Optional ByVal psCertPwd As String = "") As X509Certificate2
        Dim oX509Store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
        Dim lstValidCertificates = New List(Of X509Certificate2)

        ' Only find certificates that have not expired.
        Dim sCertName = psCertName.Replace(".pfx", "")
        Try
            oX509Store.Open(OpenFlags.ReadOnly)
            For Each oTestX509Certificate2 In oX509Store.Certificates
                ' Matching is a case-sensitive substring test, so "abc.pfx" searches for "abc" and
                ' also accepts a subject containing "xabcy".
                If oTestX509Certificate2.Subject.Contains(sCertName) AndAlso
                        oTestX509Certificate2.NotAfter > DateTime.UtcNow Then
                    lstValidCertificates.Add(oTestX509Certificate2)
                End If
            Next
        Finally
            oX509Store.Close()
        End Try

        ' Prefer the newest certificate.
        Dim cevt = (From x In lstValidCertificates Order By x.NotBefore Descending).ToList()

        If cevt.Count > 0 Then
            Return cevt(0)
        End If

        Tracing.InfoTrace($"CertificateUtil.GetCertificate(), Certificate '{sCertName}' not found in the local machine certificate store. Will look on the file system.")

        ' Try to find certificate on the file system (relative to the EXE)
        Dim sCertificateFilePath = psCertName
        ' BaseDirectory normally ends with a separator, so GetDirectoryName gives that folder
        ' itself, and the file name keeps any .pfx extension.
        sCertificateFilePath = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), sCertificateFilePath)

        If File.Exists(sCertificateFilePath) = False Then
            Tracing.ErrorTrace($"CertificateUtil.GetCertificate(), Certificate file not found ({sCertificateFilePath})")
            Return Nothing
        End If

        Try
            ' A null or empty password selects the constructor that takes no password.
            If String.IsNullOrEmpty(psCertPwd) Then
                Return New X509Certificate2(sCertificateFilePath)
            Else
                Return New X509Certificate2(sCertificateFilePath, psCertPwd)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace($"CertificateUtil.GetCertificate(), Error loading certificate from file ({sCertificateFilePath}): {ex}")
        End Try

        Return Nothing
    End Function

End Class
