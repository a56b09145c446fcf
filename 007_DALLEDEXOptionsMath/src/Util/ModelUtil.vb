Namespace Util

	''' <summary>
	''' All members are Shared and the class holds no state.
	''' </summary>
	Public Class ModelUtil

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
				' Only Call and Put map to a side; every other contract type gives Undefined.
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
			' Returned only when either price is Nothing.
			Dim result As CallPutType = CallPutType.Undefined

			If strikecash IsNot Nothing AndAlso
			   futurecash IsNot Nothing Then
				' A strike at or above the future counts as Call, so 100 against 100 gives
				' Call.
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
			' Plain Call and Put are treated as options on futures (FOP).
			If ContractType.OOF = contracttype Then
				Return FutureOptionType.OOF
			ElseIf ContractType.FOP = contracttype OrElse
				  ContractType.Call = contracttype OrElse
				  ContractType.Put = contracttype Then
				Return FutureOptionType.FOP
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
			' OOF wins whatever callput is.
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
				' An n of 0 or less leaves the product at 1.
				result = 1

				For i As Integer = 1 To n
					' Past 12! the Integer product overflows, and the caught exception turns
					' the result into 0.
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
			Dim curFactorialDiv As Double? = 1
			Try
				If piNumerator = piDenominator Then
					Return 1
				End If

				If piNumerator > piDenominator Then
					' (7, 4) multiplies 7 × 6 × 5 = 210, which equals 7!/4!.
					For i As Integer = 0 To piNumerator - piDenominator - 1
						curFactorialDiv *= piNumerator - i
					Next

				ElseIf piDenominator > piNumerator Then
					For i As Integer = 0 To piDenominator - piNumerator - 1
						curFactorialDiv *= piDenominator - i
					Next

					' With the denominator larger the product is inverted, so (4, 7) gives
					' 1/210.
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
				Dim curCombinations As Double? = FactorialDiv(n, k)
				' When Factorial returns 0 on overflow this is infinite, CInt then throws, and
				' the result is Nothing.
				Dim curCombination2 As Double? = 1 / Factorial(n - k)

				' With n = 7 and k = 4: 210 × 1/6 = 35.
				Dim curCombination3 As Double? = curCombinations * curCombination2

				If curCombination3.HasValue Then
					curCombination = CInt(curCombination3.Value)
				End If

			Catch ex As Exception
				curCombination = Nothing
				System.Diagnostics.Trace.WriteLine(String.Format("Shared::Combinations Error:  {0}", ex.ToString()))
			End Try

			Return curCombination
		End Function

		''' <summary>
		''' Argument order is max then min; max prevails when the limits are inverted.
		''' </summary>
		Public Shared Function ApplyBounds(value As Double, max As Double, min As Double) As Double
			Return Math.Min(Math.Max(value, min), max)
		End Function

		Public Shared Function GetSymbol(outputtype As ModelOutputType) As Char?
			Dim enumType As System.Type = outputtype.GetType
			Dim symbol As Char? = Nothing

			For Each enumField As Object In [Enum].GetValues(enumType)
				If CInt(enumField) = CType(outputtype, Integer) Then
					' The attribute is looked up by field name, taken from the matching enum
					' value.
					Dim attrs = enumType.GetField(enumField.ToString()).GetCustomAttributes(GetType(GreekSymbolAttribute), False)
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

End Namespace
