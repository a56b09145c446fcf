Namespace OptionSheet.EventArgs

    Public Class SharedSettingsChangedEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' The object ID is not checked and may be Nothing or empty. Only the category is needed to
        ''' read the event.
        ''' </summary>
        Public Sub New(ByVal category As Settings.SharedSettingsChangedCategory, objectid As String)
            meCategory = category
            mstrObjectID = objectid
        End Sub

        Private meCategory As Settings.SharedSettingsChangedCategory
        Private mstrViewID As String   ' This is here to remind me that the occurence of this event is because of a change to the VIEWS collection
        Private mstrObjectID As String

        Public ReadOnly Property Category() As Settings.SharedSettingsChangedCategory
            Get
                Return meCategory
            End Get
        End Property

        Public ReadOnly Property ObjectID As String
            Get
                Return mstrObjectID
            End Get
        End Property

    End Class

End Namespace
