' Defines a firm board grid column that sets its text alignment when built and keeps an optional
' configuration caption that falls back to the grid caption.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.StackedGrid

Public Class FirmBoardColumn
    Inherits StackedPerfGridColumn

#Region "Constructor"
    Public Sub New(colname As String, dataindex As Integer, 
                   Optional caption As String = "", Optional textalign As Global.DALLEDEX.T4Grid.TextAlignment = DALLEDEX.T4Grid.TextAlignment.MiddleRight, Optional formattype As Global.DALLEDEX.T4Grid.FormatType = DALLEDEX.T4Grid.FormatType.StringFormatted, 
                   Optional formatstring As String = "", Optional width As Integer = 80)
        MyBase.New(colname, caption, dataindex, formattype, formatstring, False, width)
        ' Alignment is not passed to the base constructor, so it is applied to the column style
        ' after it.
        Style.TextAlignment = textalign
    End Sub
#End Region

#Region "Instance variables"
    Private msConfigCaption As String = ""
#End Region

#Region "Properties"
    Public Property ConfigCaption() As String
        Get
            ' Nothing and an empty string both count as unset, so assigning either restores the
            ' fallback to Caption.
            If String.IsNullOrEmpty(msConfigCaption) Then
                Return Caption
            Else
                Return msConfigCaption
            End If
        End Get
        Set(ByVal Value As String)
            msConfigCaption = Value
        End Set
    End Property
#End Region

End Class
