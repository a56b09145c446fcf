' Adds a configuration caption and a text alignment setting to a stacked performance grid column.
' The caption falls back to the column's base Caption when no configuration caption is set.
Imports DALLEDEX.T4Grid

Public Class AccountBoardColumn
    Inherits StackedPerfGridColumn


    Private msConfigCaption As String = ""
    Public Sub New(colname As String, dataindex As Integer _
                   , Optional caption As String = "", Optional textalign As TextAlignment = 18 _
                   , Optional formattype As FormatType = FormatType.Default, Optional formatstring As String = "", Optional width As Integer = 80)
        MyBase.New(colname, caption, dataindex, formattype, formatstring, False, width, "")
        MyBase.Style.TextAlignment = textalign
    End Sub
    Public Property ConfigCaption As String
        Get
            ' An empty string counts the same as Nothing here, so assigning "" clears the override
            ' and restores the base caption.
            If String.IsNullOrEmpty(msConfigCaption) Then
                Return MyBase.Caption
            Else
                Return msConfigCaption
            End If
        End Get
        Set(value As String)
            msConfigCaption = value
        End Set
    End Property
End Class
