''' <summary>
''' Plain data holder for the parameters of a periodic booking run.
''' </summary>
Public Class PeriodicBookingParams
	Public lBookingPeriod As Integer
	Public sBookingGroup As String

	Public dtBookingDate As Date
	Public lProcessType As Integer

	Public lSessionID As Integer
	Public lLastSessionPosID As Integer

End Class
