''' <summary>
''' Holds shared numeric constants for the modelling code, including named bounds for volatility,
''' strike cash and minimum time values.
''' </summary>
Public Class Modeling

  Public Const MAXCURVES As Integer = 4
  Public Const SMOOTHRATE As Integer = 10
  Public Const VOLATILITYINCREMENT As Double = 0.001
  Public Const VOLATILITYMAX As Double = 9999.9999
  Public Const VOLATILITYMIN As Double = 0.0001
  Public Const STRIKECASHMAX As Double = 9999999
  Public Const STRIKECASHMIN As Double = 1
  Public Const TIMEINYEARSMIN As Double = 0.00000001
  Public Const TIMEINDAYSMIN As Single = 0.00000001

End Class
