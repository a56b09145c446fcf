Namespace ContractWindow
    ''' <summary>
    ''' The contract window built under the alpha setting (Forms.CreateNewWindow): the same window,
    ''' as its own class so that alpha-only changes have a place.
    ''' </summary>
    Public Class frmContract2
        Inherits frmContract

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.Contract)
        End Sub

    End Class
End Namespace
