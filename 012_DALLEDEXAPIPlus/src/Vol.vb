''' <summary>
''' Builds the volatility calculator that fits a profile's configuration and floats strikes against
''' an at-the-money price. The factory chooses the curve shape (Thru or Smooth) first and the knot
''' creation method second. A profile without a contract expiry gets an empty calculator. If an
''' exception occurs, for example with a Nothing profile, it returns Nothing. GetFloatCash and
''' GetBaseCash apply the float shift in opposite directions, so each undoes the other for the same
''' inputs.
''' </summary>
Public Class Vol
    Public Shared Function CreateVolCalculator(profile As VolatilityProfileBase) As VolCalculatorBase
        Dim volcalculator As VolCalculatorBase = Nothing
        Try
            Dim contractexpiry As ContractExpiry = Nothing
            If profile.TryGetContractExpiry(contractexpiry) Then
                ' Select Case True takes the first branch that is true, so a config that reports
                ' both Thru and Smooth is treated as Thru.
                Select Case True
                    Case profile.Config.IsThru()
                        Select Case profile.Config.KnotCreateMethod
                            Case KnotCreateMethodType.StandardDeviationDTE
                                volcalculator = New VolCalculatorMultiStdDevDTEThru(profile)
                            Case KnotCreateMethodType.Slope
                                volcalculator = New VolCalculatorMultiSlopeThru(profile)
                            Case Else ' KnotCreateMethodType.VolatilityPerStrike
                                volcalculator = New VolCalculatorVolPerStrikeThru(profile)
                        End Select
                    Case profile.Config.IsSmooth()
                        Select Case profile.Config.KnotCreateMethod
                            Case KnotCreateMethodType.StandardDeviationDTE
                                volcalculator = New VolCalculatorMultiStdDevDTESmooth(profile)
                            Case KnotCreateMethodType.Slope
                                volcalculator = New VolCalculatorMultiSlopeSmooth(profile)
                            Case Else ' KnotCreateMethodType.VolatilityPerStrike or Else
                                volcalculator = New VolCalculatorVolPerStrikeSmooth(profile)
                        End Select
                    Case Else ' by default we create Smooth
                        volcalculator = New VolCalculatorVolPerStrikeSmooth(profile)
                End Select
            Else
                ' Lets callers keep working with a non-Nothing calculator when no expiry matches,
                ' and traces the series and expiry.
                volcalculator = New VolCalculatorEmpty(profile)
                Trace.WriteLine(String.Format("Vol::CreateVolCalculator No ContractExpiry found for Series={0} ExpiryDate={1}", profile.Series.ToString(), profile.ExpiryDateDisplay))
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Vol::CreateVolCalculator Error:{0}", ex.ToString(), "Error"))
        End Try
        Return volcalculator
    End Function
    Public Shared Function GetFloatCash(basecash As Double?, referencecash As Double?, floatrate As Double?, atmcash As Double?) As Double?
        Dim floatedcash As Double? = Nothing
        Try
            If basecash.HasValue AndAlso referencecash.HasValue AndAlso floatrate.HasValue Then
                ' Moves cash by floatrate times the gap between reference and ATM. For example,
                ' base 100, reference 100, rate 0.5 and ATM 98 give 99. A missing atmcash makes
                ' the lifted arithmetic return Nothing.
                floatedcash = basecash - floatrate * (referencecash - atmcash)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Vol::GetFloatedCash Error:{0}", ex.ToString(), "Error"))
        End Try
        Return floatedcash
    End Function
    Public Shared Function GetBaseCash(floatcash As Double?, referencecash As Double?, floatrate As Double?, atmcash As Double?) As Double?
        Dim basecash As Double? = Nothing
        Try
            If floatcash.HasValue AndAlso referencecash.HasValue AndAlso floatrate.HasValue Then
                ' Inverse of GetFloatCash. For example, 99 with the same inputs gives back 100.
                basecash = floatcash + floatrate * (referencecash - atmcash)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Vol::GetFloatedCash Error:{0}", ex.ToString(), "Error"))
        End Try
        Return basecash
    End Function
End Class
