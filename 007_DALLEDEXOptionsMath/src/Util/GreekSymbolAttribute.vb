Namespace Util

	''' <summary>
	''' Attribute for Greek character values that can be used in string
	''' invocations when enumerating model evaluations using the Greeks Enumeration 
	'''  </summary>
	<AttributeUsage(AttributeTargets.Field)> _
	Public Class GreekSymbolAttribute
		Inherits Attribute

		Public Sub New(ByVal greeksymbol As Util.GreekUnicodeChar)
			mintGreekSymbol = CType(greeksymbol, Integer)
			' ChrW turns the code point into its character, so GreekUnicodeChar.Delta (&H394)
			' yields Δ from Symbol.
			mchrGreekSymbol = ChrW(CType(greeksymbol, Integer))
		End Sub

		Private mintGreekSymbol As Integer
		Private mchrGreekSymbol As Char
		Public ReadOnly Property Symbol() As Char
			Get
				Return mchrGreekSymbol
			End Get
		End Property
	End Class

End Namespace
