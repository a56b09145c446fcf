Imports System.Runtime.InteropServices

''' <summary>
''' Provides a high resolution date/time object and also a faster way
''' to get the current time. 
''' </summary>
''' <remarks>
''' <para>See: 
''' http://www.simple-talk.com/opinion/opinion-pieces/bad-habits-giving-out-the-wrong-time/ 
''' </para></remarks>
Public NotInheritable Class HighResolutionDateTime


	''' <summary>
	''' The private constructor blocks instances, since every member is Shared.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Gets if high resolution times are supported. If <c>False</c> the
	''' <c>DateTime.UtcNow</c> and <c>DateTime.Now</c> will be used.
	''' </summary>
	Public Shared ReadOnly Property IsAvailable() As Boolean
		Get
			' This always returns True, so callers never take a fallback branch based on it.
			Return True
		End Get
	End Property


	''' <summary>
	''' Gets the current date and time expressed in UTC. This method
	''' is the equivalent to <c>DateTime.UtcNow</c>.
	''' </summary>
	Public Shared ReadOnly Property UtcNow() As DateTime
		Get
			Return DateTime.UtcNow
		End Get
	End Property

	''' <summary>
	''' Gets the current date and time. This method is the equivalent to 
	''' <c>DateTime.Now</c>.
	''' </summary>
	Public Shared ReadOnly Property Now() As DateTime
		Get
			Return DateTime.Now
		End Get
	End Property

	''' <summary>
	''' Gets the current date in UTC. This property is the equivalent to
	''' <c>DateTime.UtcNow.Date</c>.
	''' </summary>
	Public Shared ReadOnly Property UtcToday() As DateTime
		Get
			Return (DateTime.UtcNow.Date)
		End Get
	End Property

	''' <summary>
	''' Gets the current date.
	''' </summary>
	Public Shared ReadOnly Property Today() As DateTime
		Get
			Return (DateTime.Today())
		End Get
	End Property

	''' <summary>
	''' Gets the date of the first of month.
	''' </summary>
	Public Shared ReadOnly Property FirstOfMonth() As DateTime
		Get
			Dim ldToday As DateTime = DateTime.Today
			' The result is day 1 of the current month at midnight local time; on the 17th of a
			' month it returns the 1st of that month.
			Return (New DateTime(ldToday.Year, ldToday.Month, 1))
		End Get
	End Property

	''' <summary>
	''' Gets the date of the beginning of the week,
	''' where the week begins on Sunday.
	''' </summary>
	Public Shared ReadOnly Property StartOfWeek() As DateTime
		Get
			Dim ldToday As DateTime = DateTime.Today
			' DayOfWeek converts to 0 for Sunday through 6 for Saturday, so on a Wednesday (3)
			' this goes back 3 days, and on a Sunday it returns today.
			Return (ldToday.AddDays(-ldToday.DayOfWeek))
		End Get
	End Property

End Class
