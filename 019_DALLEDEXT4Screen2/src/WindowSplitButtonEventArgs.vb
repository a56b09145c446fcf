' Carries the window, contract and market for a window split button event, and the constructor
' replaces the Undefined and Nothing defaults with the given values.
Option Strict On
Option Explicit On
Imports DALLEDEX.APIPlus

Public Class WindowSplitButtonEventArgs
    Inherits System.EventArgs

    Property Contract As Contract = Nothing
    Property Window As T4ClientWindow = T4ClientWindow.Undefined
    Property Market As Market = Nothing

    Sub New(window As T4ClientWindow, contract As Contract, market As Market)
        Me.Contract = contract
        Me.Window = window
        Me.Market = market
    End Sub

End Class
