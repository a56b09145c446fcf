Option Strict On
Imports System.ComponentModel

Namespace Util

	Public Class Modeling

		Public Const MAXCURVES As Integer = 4
		Public Const SMOOTHRATE As Integer = 10
		Public Const VOLATILITYINCREMENT As Double = 0.001
		''' <summary>
		''' Volatility limits for ApplyBounds, which takes its arguments as value, then max,
		''' then min.
		''' </summary>
		Public Const VOLATILITYMAX As Double = 9999.9999
		Public Const VOLATILITYMIN As Double = 0.0001
		''' <summary>
		''' Strike limits in cash terms, used the same way: max before min when passed to
		''' ApplyBounds.
		''' </summary>
		Public Const STRIKECASHMAX As Double = 9999999
		Public Const STRIKECASHMIN As Double = 1
		''' <summary>
		''' Both time minimums are positive, so a time clamped to them is never zero.
		''' </summary>
		Public Const TIMEINYEARSMIN As Double = 1.0E-08
		Public Const TIMEINDAYSMIN As Single = 1.0E-08!

		''' <summary>
		'''     Interprets the contract type to determine whether it's a call or put.
		''' </summary>
		''' <param name="contracttype">The contract type of the option contract (e.g. call, put or otherwise)</param>
		''' <returns>Call or put based on the contract type passed into the method.</returns>
		''' <remarks></remarks>
		Public Shared Function GetCallPut(contracttype As ContractType) As CallPutType
			If ContractType.Call = contracttype Then
				Return CallPutType.Call
			ElseIf ContractType.Put = contracttype Then
				Return CallPutType.Put
			Else
				' OOF, FOP and Undefined all give Undefined; only Call and Put carry a side.
				Return CallPutType.Undefined
			End If
		End Function

		''' <summary>
		'''     Determines the callput by comparing the futurecash to the strikecash.
		''' </summary>
		''' <param name="futurecash">The current value of the underlying future.</param>
		''' <param name="strikecash">The current value of the strike.</param>
		''' <returns>Returns the callput based whichever value is higher than the other.</returns>
		''' <remarks></remarks>
		Public Shared Function GetCallPutFromATMStrike(futurecash As Double?, strikecash As Double?) As CallPutType
			' Stays Undefined unless both prices are present.
			Dim result As CallPutType = CallPutType.Undefined

			If strikecash IsNot Nothing AndAlso
			   futurecash IsNot Nothing Then
				' A tie goes to Call: future 100 with strike 100 gives Call, while strike 95
				' gives Put.
				If (strikecash >= futurecash) Then
					Return CallPutType.Call
				Else
					Return CallPutType.Put
				End If
			End If
			Return result
		End Function

		''' <summary>
		'''     Interprets the ContractType value, returning a FutureOptionType
		'''     Use this method to determine if the ContractType is applicable to a futures option.
		'''     If the contract is an option on a future then the FutureOptionType needs to be set to handle the conversion of
		'''     periods,
		'''     etc. between years and days.
		'''     Future options always use a daycount of 365 days in a year.
		''' </summary>
		''' <param name="contracttype">The contract type of the option contract (e.g. call, put or otherwise)</param>
		''' <returns>The appropriate FutureOptionType type based on the contract type passed into the method.</returns>
		''' <remarks>
		'''     Options on Futures Calendar (all 365)
		''' </remarks>
		Public Shared Function GetFutureOption(contracttype As ContractType) As FutureOptionType
			' OOF is checked first. Call and Put count as FOP, so
			' GetContractType(GetFutureOption(Call), CallPutType.Call) gives Call again.
			If ContractType.OOF = contracttype Then
				Return FutureOptionType.OOF
			ElseIf ContractType.FOP = contracttype OrElse
				  ContractType.Call = contracttype OrElse
				  ContractType.Put = contracttype Then
				Return FutureOptionType.FOP
			ElseIf ContractType.Future = contracttype Then
				Return FutureOptionType.Future
			Else
				Return FutureOptionType.NONE
			End If
		End Function

		''' <summary>
		'''     Interprets the futureoptiontype, and callput, returning a ContractType
		''' </summary>
		''' <param name="futureoptiontype">indicates whether the contract is an OOF, a FOP or Undefined (NONE)</param>
		''' <param name="callput">
		'''     INFORms the pricer regarding how deriv should be evaluated with respect to a strike - is it a call
		'''     option or a put option
		''' </param>
		''' <returns>OOF for an OOF type, Call or Put for a FOP type, otherwise Undefined.</returns>
		Public Shared Function GetContractType(futureoptiontype As FutureOptionType,
										  callput As CallPutType) As ContractType
			' OOF ignores callput entirely; FOP with an Undefined callput falls through to
			' Undefined.
			If FutureOptionType.OOF = futureoptiontype Then
				Return ContractType.OOF
			ElseIf FutureOptionType.FOP = futureoptiontype AndAlso
				  CallPutType.Call = callput Then
				Return ContractType.Call
			ElseIf FutureOptionType.FOP = futureoptiontype AndAlso
				  CallPutType.Put = callput Then
				Return ContractType.Put
			Else
				Return ContractType.Undefined
			End If
		End Function

		''' <summary>
		'''     This function uses the formula n! = n(n-1)(n-2)...x(1) to calculate a factorial.
		'''     If the value cannot be computed, the result will be 0.
		''' </summary>
		''' <param name="n"> is an Integer representing the value to use of factorial formula. Valid pn values are 0 &lt;= pn</param>
		''' <returns>The value n! or 0</returns>
		''' <remarks></remarks>
		Public Shared Function Factorial(ByVal n As Integer) As Integer?
			Dim result As Integer = 0
			Try
				' Starting at 1 makes n = 0 give 1; any n below 1 skips the loop and also
				' returns 1.
				result = 1

				For i As Integer = 1 To n
					' 12! = 479001600 is the largest factorial that fits in Integer; when a
					' larger product throws, the catch returns 0.
					result *= i
				Next

			Catch ex As Exception
				result = 0
				System.Diagnostics.Trace.WriteLine(String.Format("Shared::Factorial Error:  {0}", ex.ToString()))
			End Try

			Return result
		End Function

		''' <summary>
		'''     Similar to performing a fraction division
		'''     x = n1! / n2!
		'''     The piNumerator should be greater in value than piDenominator.
		''' </summary>
		''' <param name="piNumerator"> value to use in place of the factorial of the numerator</param>
		''' <param name="piDenominator"> value to use in place of the factorial of the denominator</param>
		''' <returns>The numerator divided by the denominator.</returns>
		''' <remarks></remarks>
		Public Shared Function FactorialDiv(ByVal piNumerator As Integer, ByVal piDenominator As Integer) As Double?
			' Double? holds both the product and the reciprocal below; the catch sets Nothing
			' on failure.
			Dim curFactorialDiv As Double? = 1
			Try
				If piNumerator = piDenominator Then
					Return 1
				End If

				If piNumerator > piDenominator Then
					' Multiplies the terms from piNumerator down to piDenominator + 1. (5, 2)
					' gives 5 × 4 × 3 = 60, which is 5!/2!.
					For i As Integer = 0 To piNumerator - piDenominator - 1
						curFactorialDiv *= piNumerator - i
					Next

				ElseIf piDenominator > piNumerator Then
					For i As Integer = 0 To piDenominator - piNumerator - 1
						curFactorialDiv *= piDenominator - i
					Next

					' With the denominator larger the product is inverted, so (2, 5) gives
					' 1/60.
					curFactorialDiv = 1 / curFactorialDiv
				End If

			Catch ex As Exception
				curFactorialDiv = Nothing
				System.Diagnostics.Trace.WriteLine(String.Format("Shared::FactorialDiv Error:  {0}", ex.ToString()))
			End Try

			Return curFactorialDiv
		End Function

		''' <summary>
		'''     Choose is also known as combinations
		''' </summary>
		''' <param name="n"> the number of items to select from</param>
		''' <param name="k"> the items to select</param>
		''' <returns>The number of possible combinations.</returns>
		''' <remarks>
		'''     C = ( n ) = n! / (k! * (n - k)!)
		'''         ( k )
		''' </remarks>
		Friend Shared Function Combinations(ByVal n As Integer, ByVal k As Integer) As Integer?
			Dim curCombination As Integer? = Nothing
			Try
				' Worked example: n = 5, k = 2 gives 60 here and 1/6 below, so 60 × 1/6 = 10.
				Dim curCombinations As Double? = FactorialDiv(n, k)
				' If n - k is above 12, Factorial returns 0, this quotient is infinite and
				' CInt throws, so the result is Nothing.
				Dim curCombination2 As Double? = 1 / Factorial(n - k)

				Dim curCombination3 As Double? = curCombinations * curCombination2

				If curCombination3.HasValue Then
					' CInt rounds to the nearest integer, absorbing tiny floating errors in
					' the product.
					curCombination = CInt(curCombination3.Value)
				End If

			Catch ex As Exception
				curCombination = Nothing
				System.Diagnostics.Trace.WriteLine(String.Format("Shared::Combinations Error:  {0}", ex.ToString()))
			End Try

			Return curCombination
		End Function

		''' <summary>
		''' Clamps value into min..max, with max passed before min. ApplyBounds(0.00001,
		''' VOLATILITYMAX, VOLATILITYMIN) gives 0.0001. If min exceeds max, max wins because Min
		''' is applied last; NaN passes through unchanged.
		''' </summary>
		Public Shared Function ApplyBounds(value As Double, max As Double, min As Double) As Double
			Return Math.Min(Math.Max(value, min), max)
		End Function

		Public Shared Function GetSymbol(outputtype As ModelOutputType) As Char?
			Dim enumType As System.Type = outputtype.GetType
			Dim symbol As Char? = Nothing

			' Walks every defined value to find the member with the same integer; an undefined
			' value finds none and returns Nothing.
			For Each enumField As Object In [Enum].GetValues(enumType)
				If CInt(enumField) = CType(outputtype, Integer) Then
					Dim attrs = enumType.GetField(enumField.ToString()).GetCustomAttributes(GetType(GreekSymbolAttribute), False)
					' Only d, g, v, t and r carry GreekSymbolAttribute; every other member
					' returns Nothing.
					If (attrs.Length >= 1) Then
						Dim myattr As GreekSymbolAttribute = TryCast(attrs(0), GreekSymbolAttribute)
						If Not String.IsNullOrEmpty(myattr.Symbol) Then
							symbol = myattr.Symbol
							Exit For
						End If
					End If
				End If
			Next

			Return symbol
		End Function
	End Class

	''' <summary>
	''' Futures Options distinguish between American and European type options.
	''' </summary>
	''' <remarks></remarks>
	Public Enum AmericanEuropeanType
		<Description("")>
		Undefined = 0
		<Description("American")>
		American = 1
		<Description("European")>
		European = 2
	End Enum

	Public Enum ConfidenceLevelType
		''' <summary>
		''' Upper and Lower take the implicit values 1 and 2.
		''' </summary>
		Undefined = 0
		Upper
		Lower
	End Enum

	''' <summary>
	''' Values are Unicode code points that GreekSymbolAttribute turns into characters; Vega
	''' uses Latin V because vega is not a Greek letter.
	''' </summary>
	Public Enum GreekUnicodeChar
		Undefined = 0 '0x0000
		Delta = &H394 '  Δ
		[Gamma] = &H393 '  Γ
		Theta = &H3F4 '  ϴ
		Rho = &H3A1 '  Ρ
		Vega = &H56 '  V
	End Enum

	''' <summary>
	''' Values, Greeks and intermediate terms that an option model can output.
	''' </summary>
	''' <remarks>
	''' dd/dv= deltaDvol (aka. Vanna)
	''' dd/dt = deltaDtime (aka. charm)
	''' dg/ds= gammaDvol (aka. Zomma)
	''' dg/dt= gammaDtime
	''' dv/dt= vegaDtime
	''' dv/dv= vegaDvol (aka. Vomma)
	''' dv2/dv= vommaDvol
	''' </remarks>
	Public Enum ModelOutputType
		''' <summary>
		''' Every value is explicit, so adding a member does not renumber existing ones. Only
		''' five members carry a Greek symbol.
		''' </summary>
		<Description("")>
		Undefined = 0

		' Greek Symbols
		<Description("Option Value")> p = 1
		<Description("Delta")>
		<GreekSymbolAttribute(GreekUnicodeChar.Delta)> d = 2
		<Description("Forward Delta")> df = 3
		<Description("DDeltaDvol")> dddv = 4
		<Description("DDeltaDinterest")> dddi = 5
		<Description("DDeltaDvolDvol")> dvv = 6
		<Description("DDeltaDtime or Charm")> dt = 7
		<Description("Elasticity")> e = 8
		<Description("Saddle Gamma")> sg = 9
		<Description("Gamma")>
		<GreekSymbolAttribute(GreekUnicodeChar.Gamma)> g = 10
		<Description("DgammaDspot or Speed")> s = 11
		<Description("DgammaDvol or Zomma")> gv = 12
		<Description("DgammaDtime")> gt = 13
		<Description("GammaP")> gp = 14
		<Description("DgammaPDspot")> gps = 15
		<Description("DgammaPDvol or Zomma")> gpv = 16
		<Description("DgammaPDtime")> gpt = 17
		<Description("Vega")>
		<GreekSymbolAttribute(GreekUnicodeChar.Vega)> v = 18
		<Description("DvegaDtime")> vt = 19
		<Description("DvegaDvol or Vomma")> dvdv = 20
		<Description("DvommaDvol")> vvv = 21
		<Description("VegaP")> vp = 22
		<Description("DvegaPDvol or VommaP")> vpv = 23
		<Description("Vega Leverage")> vl = 24
		<Description("Variance Vega")> varvega = 25
		<Description("Variance Delta")> vardelta = 26
		<Description("Variance Vomma")> varvar = 27
		<Description("Variance Ultima")> varult = 28
		<Description("Theta")>
		<GreekSymbolAttribute(GreekUnicodeChar.Theta)> t = 29
		<Description("Driftless Theta")> Dlt = 30
		<Description("Rho")>
		<GreekSymbolAttribute(GreekUnicodeChar.Rho)> r = 31
		<Description("Rho - Futures Option")> fr = 32
		<Description("Carry Rho")> b = 33
		<Description("Phi or Rho2")> f = 34 ' Rho on the Underlying
		<Description("Zeta or In-the-money risk neutral probability")> z = 35
		<Description("DzetaDvol")> zv = 36
		<Description("DzetaDtime")> zt = 37
		<Description("Brake even probability")> bp = 38
		<Description("Strike Delta")> dx = 39
		<Description("Risk Neutral Density")> dxdx = 40
		<Description("Gamma from delta")> gfd = 41
		<Description("GammaP from delta")> gpfd = 42
		<Description("Vega from delta")> vfd = 43
		<Description("VegaP from delta")> vpfd = 44
		<Description("Strike from delta")> xfd = 45
		<Description("In-the-money probability from delta")> ipfd = 46
		<Description("Strike from in-the-money probability")> xfip = 47
		<Description("Risk neutral density from in-the-money probability")> RNDfip = 48
		<Description("Strike from in-the-money probability")> dfip = 49

		<Description("d1")> d1 = 50
		<Description("d2")> d2 = 51
		<Description("n(d1)")> nd1 = 52
		<Description("n(d2)")> nd2 = 53
		<Description("N(d1)")> CNDd1 = 54
		<Description("N(d2)")> CNDd2 = 55
		<Description("Difference in value between BS Approx and Black-Scholes Merton value")> BSDiff = 56
		<Description("Risk free rate converted to a continuous compounding rate")> ccRate = 57
		<Description("Cost of carry rate converted to a continuous compounding rate")> ccCarry = 58

		' The names 012 and 019 use for the outputs above.
		<Description("Option Value")> Theo = 1
		<Description("Option Value")> TheoreticalPrice = 1
		<Description("Option Value")> Price = 1
		<Description("Option Value")> Premium = 1
		<Description("Option Value")> Value = 1
		<Description("Option Value")> CashValue = 1
		<Description("Option Value")> DUTE = 1
		<Description("Option Value")> SOM = 1
		<Description("Delta")>
		<GreekSymbolAttribute(GreekUnicodeChar.Delta)> Delta = 2
		<Description("Gamma")>
		<GreekSymbolAttribute(GreekUnicodeChar.Gamma)> Gamma = 10
		<Description("Vega")>
		<GreekSymbolAttribute(GreekUnicodeChar.Vega)> Vega = 18
		<Description("Vega")>
		<GreekSymbolAttribute(GreekUnicodeChar.Vega)> EV = 18
		<Description("Vega")>
		<GreekSymbolAttribute(GreekUnicodeChar.Vega)> VegaDollars = 18
		<Description("Theta")>
		<GreekSymbolAttribute(GreekUnicodeChar.Theta)> Theta = 29
		<Description("Theta")>
		<GreekSymbolAttribute(GreekUnicodeChar.Theta)> ThetaDollars = 29
	End Enum

	''' <summary>
	''' Options Pricing Model - Addendum Contract Formulation
	''' </summary>
	''' <value>0=Undefined,1=Analytical,2=Numerical</value>
	''' <remarks></remarks>
	Public Enum NumericalAnalytical
		Undefined = 0
		Analytical = 1
		Numerical = 2
	End Enum

	Public Enum TimeInYearsOutputType
		<Description("")>
		Undefined = 0
		''' <summary>
		''' Days and Years take the implicit values 1 and 2.
		''' </summary>
		<Description("Days")> Days
		<Description("Years")> Years
	End Enum

End Namespace
