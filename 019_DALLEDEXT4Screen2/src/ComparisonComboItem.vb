' Wraps a comparison definition as a list item whose text is the definition's name.
Imports DALLEDEX.T4Chart

Friend Class ComparisonComboItem

    Public Sub New(ByVal poComparisonDef As ComparativeChart.ComparisonDef)
        moComparisonDef = poComparisonDef
    End Sub

    Private moComparisonDef As ComparativeChart.ComparisonDef
    Public ReadOnly Property Definition As ComparativeChart.ComparisonDef
        Get
            Return moComparisonDef
        End Get
    End Property

    ''' <summary>
    ''' Returns "Custom..." when the definition is Nothing, so an item built without a definition
    ''' still has display text.
    ''' </summary>
    Public Overrides Function ToString() As String
        If moComparisonDef IsNot Nothing Then
            Return moComparisonDef.Name
        Else
            Return "Custom..."
        End If
    End Function

End Class
