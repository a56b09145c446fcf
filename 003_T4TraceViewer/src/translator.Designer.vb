Namespace My.Resources

    ''' <summary>
    ''' The strings of translator.resx (the built-in FIX dictionary).
    ''' </summary>
    Friend Module translator

        Private moResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If moResourceManager Is Nothing Then
                    moResourceManager = New Global.System.Resources.ResourceManager("T4TraceViewer.translator", GetType(translator).Assembly)
                End If
                Return moResourceManager
            End Get
        End Property

        Friend ReadOnly Property xmlSchema As String
            Get
                Return ResourceManager.GetString("xmlSchema")
            End Get
        End Property

    End Module

End Namespace
