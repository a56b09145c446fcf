Namespace AccountBoard
    ''' <summary>Reading enum values the account board keeps as text in its rows.</summary>
    Friend Module EnumParsing
        ''' <summary>
        ''' The value of the enum type the text names (by name, any case, or by number); the default
        ''' when the text is empty or names no defined value.
        ''' </summary>
        Public Function GetEnumValue(ByVal psText As String, ByVal poType As Type, ByVal poDefault As Object) As Object
            If Not String.IsNullOrWhiteSpace(psText) Then
                Try
                    Dim loValue As Object = [Enum].Parse(poType, psText.Trim(), True)
                    If [Enum].IsDefined(poType, loValue) Then Return loValue
                Catch ex As ArgumentException
                Catch ex As OverflowException
                End Try
            End If
            Return [Enum].ToObject(poType, poDefault)
        End Function
    End Module
End Namespace
