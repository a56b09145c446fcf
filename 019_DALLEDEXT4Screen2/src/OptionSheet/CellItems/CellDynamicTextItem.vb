' Shows a grid cell whose display text comes from a supplied function, called again each time the
' grid asks for the text, so it reflects whatever that function computes at that moment. Once
' disposed, the cell shows an empty string instead.
Namespace OptionSheet.CellItems

    ''' <summary>
    ''' Represents an textitem with as dynamic text (like a calculated expression)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class CellDynamicTextItem

        Inherits SheetCellItem
        Implements IDisposable

#Region "Variables"
        ''' <summary>
        ''' Text source. Both constructors reject a null function before storing it.
        ''' </summary>
        Private mfDisplayValue As Func(Of String)
        Private mbIsDisposed As Boolean = False
#End Region

#Region "Constructors"

        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal fDisplayValue As Func(Of String), ByVal row As Integer, ByVal col As Integer)
            MyBase.New(grid, row, col)
            If fDisplayValue Is Nothing Then
                Throw New Exception("CellDynamicTextItem::New fDisplayValue cannot be nothing")
            End If
            Me.mfDisplayValue = fDisplayValue
        End Sub

        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal fDisplayValue As Func(Of String), ByVal row As Integer, ByVal col As Integer, ByVal style As T4Grid.Style)
            MyBase.New(grid, row, col, style)
            If fDisplayValue Is Nothing Then
                Throw New Exception("CellDynamicTextItem::New fDisplayValue cannot be nothing")
            End If
            Me.mfDisplayValue = fDisplayValue
        End Sub

#End Region

#Region "Public Methods"

        Public Overrides Sub OnCustomizeDisplayText(grid As T4Grid.T4Grid, e As T4Grid.CustomFormatTextEventArgs)
            MyBase.OnCustomizeDisplayText(grid, e)
            If Not mbIsDisposed Then
                ' Nothing is cached: each display-text request invokes the function again, and any
                ' exception it throws is not caught here.
                e.FormattedValue = Me.mfDisplayValue.Invoke
            Else
                e.FormattedValue = ""
            End If
        End Sub

#End Region

#Region "IDisposable Support"

        ''' <summary>
        ''' Only sets the flag. The function reference is kept but is no longer invoked.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                mbIsDisposed = True
            End If
        End Sub

#End Region


    End Class
End Namespace
