' My.Resources for this library: the images the designer files ask for, read from the
' embedded placeholders (Images/Images.props).
Namespace My.Resources
    Friend Module Resources
        Private Function GetPng(ByVal name As String) As System.Drawing.Bitmap
            Dim oStream As System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("T4.APIPlus." & name & ".png")
            If oStream Is Nothing Then Return Nothing
            Return New System.Drawing.Bitmap(oStream)
        End Function

        Friend ReadOnly Property World_16() As System.Drawing.Bitmap
            Get
                Return GetPng("World_16")
            End Get
        End Property
    End Module
End Namespace
