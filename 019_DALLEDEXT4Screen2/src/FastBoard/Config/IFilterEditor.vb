' Defines a configurable filter editor that reports whether it is set up, tests a value against
' itself and copies itself.
Imports DALLEDEX.T4Grid.Configuration

Namespace FastBoard.Config
    Public Interface IFilterEditor
        Inherits IConfigurable

        Function IsConfigured() As Boolean
        Function CheckValue(obj As Object) As Boolean
        Function CopyTo() As IFilterEditor

    End Interface
End Namespace
