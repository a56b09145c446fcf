' Describes an option grid row, which gives its cells as an object array, a unique ID and its
' market.
Imports System.ComponentModel

Namespace OptionBoard
    Interface IOptionGridRow

        Function ToArray() As Object()

        ReadOnly Property UniqueID As String

        ReadOnly Property Market As DALLEDEX.APIPlus.Market
    End Interface
End Namespace
