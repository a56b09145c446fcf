''' <summary>
''' A popup form that shows items in a sorted checked list and raises CheckedItemsChanged only when
''' the user confirms a checked set that differs from the one at display time. Display fills the
''' list, records the starting checked items in moItemsChecked and then shows the popup. The OK
''' handler compares the current checked items against that record.
''' </summary>
Public Class frmSelectItems

    Private mblnOK As Boolean
    Private mstrDefault As String
    Private moItemsChecked() As Object

    Public Event CheckedItemsChanged(ByVal poItemsChecked() As Object)

    Public Function Display(ByVal owner As Form, _
                               ByVal location As Point, _
                               ByVal poItems As Object(), _
                               Optional ByVal poItemChecked As Boolean() = Nothing) As String
        Dim strReturn As String = ""
        Dim blnChecked As Boolean
        Try
            If Not poItems Is Nothing AndAlso poItems.Length > 0 Then
                clbItems.Sorted = True
                Dim oItem As Object
                For i As Integer = 0 To poItems.Length - 1
                    oItem = poItems(i)
                    ' Checked flags are used only when the array has the same length as poItems;
                    ' otherwise every item starts unchecked.
                    If poItemChecked Is Nothing OrElse _
                        Not poItemChecked.Length = poItems.Length Then
                        blnChecked = False
                    Else
                        blnChecked = poItemChecked(i)
                    End If
                    clbItems.Items.Add(oItem, blnChecked)
                Next
            End If
            ' With nothing checked, the range 0 To -1 gives an empty array, so the OK comparison
            ' still has something to compare against.
            ReDim moItemsChecked(0 To clbItems.CheckedItems.Count - 1)
            clbItems.CheckedItems.CopyTo(moItemsChecked, 0)
            clbItems.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
            clbItems.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
            T4Grid.Util.PopupHelper.ShowPopup(owner, Me, location)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return strReturn
    End Function

    Private Sub bbOK_Click(ByVal sender As System.Object,
                           ByVal e As System.EventArgs) Handles bbOK.Click
        Dim oItemsChecked(0 To clbItems.CheckedItems.Count - 1) As Object
        clbItems.CheckedItems.CopyTo(oItemsChecked, 0)
        ' Checked items keep list order, so an unchanged set matches position by position. For
        ' example, start {A,B} and end {A,C}: the counts are equal, index 1 differs, and the event
        ' is raised once.
        If Not oItemsChecked.Length = moItemsChecked.Length Then
            RaiseEvent CheckedItemsChanged(oItemsChecked)
        Else
            For i As Integer = 0 To oItemsChecked.Length - 1
                If Not oItemsChecked(i) Is moItemsChecked(i) Then
                    RaiseEvent CheckedItemsChanged(oItemsChecked)
                    Exit For
                End If
            Next
        End If
        Me.Close()
    End Sub

    Private Sub bbCancel_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles bbCancel.Click
        Me.Close()
    End Sub

    Private Sub bbClear_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles bbClear.Click
        ' Only unchecks the items; nothing is reported unless OK is then pressed.
        For i As Integer = 0 To clbItems.Items.Count - 1
            clbItems.SetItemChecked(i, False)
        Next
    End Sub

End Class
