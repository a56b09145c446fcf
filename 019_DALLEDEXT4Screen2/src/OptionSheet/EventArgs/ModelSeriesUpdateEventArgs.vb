' Holds the id of the model series that was updated. The constructor rejects missing ids and
' stores the id in upper case, so handlers compare against one casing.
Namespace OptionSheet.EventArgs

    Friend Class ModelSeriesUpdateEventArgs
        Inherits System.EventArgs

#Region " Shared/Static Members "
#End Region

#Region " Class Members "

#Region " Constructor "

        Public Sub New(ByVal seriesid As String)
            ' Nothing, an empty string and whitespace-only text all throw, so SeriesID is never
            ' empty.
            If String.IsNullOrWhiteSpace(seriesid) Then
                Throw New System.Exception("ModelSeriesUpdateEventArgs::New seriesid cannot be empty.")
            Else
                ' For example, "abc1" is stored as "ABC1".
                mstrSeriesID = seriesid.ToUpper
            End If
        End Sub

#End Region

#Region " Public Properties "

        Public ReadOnly Property SeriesID() As String
            Get
                Return mstrSeriesID
            End Get
        End Property

        Private mstrSeriesID As String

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
