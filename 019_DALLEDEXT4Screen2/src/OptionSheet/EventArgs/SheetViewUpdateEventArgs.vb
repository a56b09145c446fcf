' Holds the id of the sheet view that was updated. The id is checked once in the constructor and
' can only be read after that.
Namespace OptionSheet.EventArgs

    Friend Class SheetViewUpdateEventArgs
        Inherits System.EventArgs

#Region " Shared/Static Members "
#End Region

#Region " Class Members "

#Region " Constructor "

        Public Sub New(ByVal viewid As String)
            ' Nothing, an empty string and whitespace-only ids all throw, so ViewId is never
            ' empty.
            If String.IsNullOrWhiteSpace(viewid) Then
                Throw New System.Exception("SheetViewUpdateEventArgs::New viewid cannot be empty.")
            Else
                ' The view id is stored exactly as given, keeping its original case.
                mstrViewID = viewid
            End If
        End Sub

#End Region

#Region " Public Properties "

        Public ReadOnly Property ViewId() As String
            Get
                Return mstrViewID
            End Get
        End Property

        Private mstrViewID As String

#End Region

#Region " Public Methods "
#End Region

#Region " Shared/Static Methods "
#End Region

#Region " Private/Friend/Protected/Internal "

#Region " Private Methods "
#End Region

#End Region

#End Region

    End Class

End Namespace
