Imports DALLEDEX.Plugin
Imports T4.Serialization
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports System.Drawing
Imports T4.T4Message
Imports T4.SDK
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration

#Region " Dev Code "
#If DEBUG Then
Namespace OptionSavedStrategy

    Partial Class frmOptionSavedStrategy
        Inherits APIPlus.frmMdi
    End Class

End Namespace
#End If
#End Region
