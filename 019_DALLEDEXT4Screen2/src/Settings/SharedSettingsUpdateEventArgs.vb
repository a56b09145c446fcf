' Carries a SharedSettingsChangedCategory value in an EventArgs object, set once by the
' constructor and then exposed read-only.
Namespace Settings
    Friend Class SharedSettingsUpdateEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Undefined is only the field's initial value; the constructor always overwrites it.
        ''' </summary>
        Private meCatagory As SharedSettingsChangedCategory = SharedSettingsChangedCategory.Undefined

        Public Sub New(ByVal catagory As SharedSettingsChangedCategory)
            meCatagory = catagory
        End Sub

        Public ReadOnly Property Catagory() As SharedSettingsChangedCategory
            Get
                Return meCatagory
            End Get
        End Property

    End Class
End Namespace
