''' <summary>
''' Shows a sorted, themed list of items supplied by the caller in a popup, and calls back when the
''' user confirms a selection. Display stores the callback, fills the list and shows the popup. The
''' OK handler calls the callback only if an item is selected. Because the callback takes no
''' arguments, the caller reads the choice from SelectedItem. Display always returns an empty
''' string.
''' </summary>
Public Class frmSelectItem
    Inherits APIPlus.frmTheme
    Dim mblnOK As Boolean

    Dim mstrDefault As String

    Dim mfnSelectionCommitted As Action

    Public Sub New()
        InitializeComponent()
    End Sub


    Public Property SelectedItem As Object
        Get
            Return Me.lstItems.SelectedItem
        End Get
        Set
            Me.lstItems.SelectedItem = Value
        End Set
    End Property

    Public Function Display(owner As Form, location As Point, poItems As Object(), selectioncommited As Action) As String
        Dim strRet As String = ""

        Try

            mfnSelectionCommitted = selectioncommited
            ' A null or empty array leaves the list empty, but the popup is still shown.
            If poItems IsNot Nothing AndAlso poItems.Length > 0 Then
                Dim value As Object

                ' Sorted is set before the items are added, so they display in sorted order rather
                ' than in array order.
                Me.lstItems.Sorted = True
                For x As Integer = 0 To poItems.Length - 1
                    'get value 
                    value = poItems(x)
                    'add to list
                    Me.lstItems.Items.Add(value)

                Next
            End If

            'apply theme
            Me.lstItems.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
            Me.lstItems.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor

            DALLEDEX.T4Grid.Util.PopupHelper.ShowPopup(owner, Me, location)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return strRet
    End Function

    Private Sub bbOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbOK.Click
        Me.Close()
        ' With no selection, OK only closes the form, the same as Cancel.
        If Me.lstItems.SelectedItem IsNot Nothing Then
            If (mfnSelectionCommitted IsNot Nothing) Then
                mfnSelectionCommitted()
            End If
        End If
    End Sub

    Private Sub bbCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        Me.Close()
    End Sub
End Class
