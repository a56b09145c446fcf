''' <summary>The time zone times are shown in (Nothing: the machine's own).</summary>
Public NotInheritable Class DateTimeDisplaySettings
    ''' <summary>
    ''' The private constructor blocks instances; the class only carries the shared TimeZoneInfo
    ''' setting.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This is one shared value, so setting it changes LocalDate, Month and ToString for every
    ''' DateTimeDisplay at once; Nothing makes LocalDate return SystemDate unchanged.
    ''' </summary>
    Public Shared Property TimeZoneInfo As TimeZoneInfo
End Class

''' <summary>
''' A time as the system (server) gave it, with its form in the user's display time zone. An
''' instance made with New is empty.
''' </summary>
Public Class DateTimeDisplay
    Implements IComparable, IComparable(Of DateTimeDisplay)

    ''' <summary>
    ''' For an empty instance this keeps the default DateTime value, so only mbIsEmpty tells empty
    ''' apart from a real time of DateTime.MinValue.
    ''' </summary>
    Private ReadOnly mdSystemDate As DateTime
    Private ReadOnly mbIsEmpty As Boolean

    Public Sub New()
        mbIsEmpty = True
    End Sub

    Private Sub New(ByVal pdTime As DateTime)
        mdSystemDate = pdTime
        mbIsEmpty = False
    End Sub

    Public Shared Function Create(ByVal pdTime As DateTime) As DateTimeDisplay
        Return New DateTimeDisplay(pdTime)
    End Function

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return mbIsEmpty
        End Get
    End Property

    Public ReadOnly Property SystemDate As DateTime
        Get
            Return mdSystemDate
        End Get
    End Property

    ''' <summary>The time in the display time zone.</summary>
    Public ReadOnly Property LocalDate As DateTime
        Get
            If mbIsEmpty OrElse DateTimeDisplaySettings.TimeZoneInfo Is Nothing Then Return mdSystemDate
            ' An Unspecified time is marked Local, so ConvertTime reads it as the machine's local
            ' time, while a Utc time is converted from UTC.
            Dim ldTime As DateTime = If(mdSystemDate.Kind = DateTimeKind.Unspecified, DateTime.SpecifyKind(mdSystemDate, DateTimeKind.Local), mdSystemDate)
            ' The converted time is marked Unspecified because it is in neither the machine's zone
            ' nor UTC.
            Return DateTime.SpecifyKind(TimeZoneInfo.ConvertTime(ldTime, DateTimeDisplaySettings.TimeZoneInfo), DateTimeKind.Unspecified)
        End Get
    End Property

    Public ReadOnly Property Month As Integer
        Get
            Return LocalDate.Month
        End Get
    End Property

    ''' <summary>
    ''' The months are added to the system time, not the display time, and an empty instance is
    ''' returned as it is.
    ''' </summary>
    Public Function AddMonths(ByVal piMonths As Integer) As DateTimeDisplay
        If mbIsEmpty Then Return Me
        Return New DateTimeDisplay(mdSystemDate.AddMonths(piMonths))
    End Function

    Public Function CompareTo(ByVal other As DateTimeDisplay) As Integer Implements IComparable(Of DateTimeDisplay).CompareTo
        ' Nothing counts as empty, and empty sorts before every real time:
        ' empty.CompareTo(Nothing) is 0, and a real time compared with Nothing is 1.
        If other Is Nothing OrElse other.mbIsEmpty Then Return If(mbIsEmpty, 0, 1)
        If mbIsEmpty Then Return -1
        ' Only the system times are compared, by ticks, with DateTime.Kind ignored and the display
        ' zone playing no part.
        Return mdSystemDate.CompareTo(other.mdSystemDate)
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return CompareTo(TryCast(obj, DateTimeDisplay))
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim loOther As DateTimeDisplay = TryCast(obj, DateTimeDisplay)
        If loOther Is Nothing Then Return False
        ' Two empty instances are equal, and an empty one never equals a real one.
        If mbIsEmpty OrElse loOther.mbIsEmpty Then Return mbIsEmpty = loOther.mbIsEmpty
        Return mdSystemDate = loOther.mdSystemDate
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Every empty instance hashes to 0, which agrees with Equals treating all empties as
        ' equal.
        Return If(mbIsEmpty, 0, mdSystemDate.GetHashCode())
    End Function

    Public Overrides Function ToString() As String
        If mbIsEmpty Then Return ""
        Return LocalDate.ToString()
    End Function

End Class
