Partial Public Class AccountDisplay

    ''' <summary>The account's name as shown (Name without the delayed marker).</summary>
    Public ReadOnly Property Description() As String
        Get
            Return Name(False)
        End Get
    End Property

    ''' <summary>Number and name together, "number - name", as Account.ToString gives them.</summary>
    Public ReadOnly Property FullName(Optional ByVal pbIncludeDelayedIndicator As Boolean = True) As String
        Get
            Return String.Format("{0} - {1}", Number(pbIncludeDelayedIndicator), Name(False))
        End Get
    End Property

End Class
