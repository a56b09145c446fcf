Public Class UrlUtil
    Public Shared Function Combine(url1 As String, url2 As String) As String
        If url1.Length = 0 Then
            Return url2
        End If

        If url2.Length = 0 Then
            Return url1
        End If

        ' Exactly one slash joins the parts, so "a/" and "/b" give "a/b".
        url1 = url1.TrimEnd("/"c, "\"c)
        url2 = url2.TrimStart("/"c, "\"c)

        Return $"{url1}/{url2}"
    End Function
End Class
