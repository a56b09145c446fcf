Imports System.Drawing
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace Properties.Editors
    ''' <summary>
    ''' The popup of an ObjectListEditor: lists the objects the editor's init function gives (by
    ''' their text); Accept (or a double click) hands the selected object, or in list mode every
    ''' selected object, to the editor's accept action. The cell value itself is left unchanged.
    ''' </summary>
    Friend Class ObjectListEditorPopupForm
        Inherits frmThemePopup
        Implements IPopupEditorForm

        ''' <summary>
        ''' Only one of the two accept actions is set, depending on the constructor. That choice
        ''' decides the list's selection mode and which branch AcceptSelection takes.
        ''' </summary>
        Private ReadOnly mactionAccept As Action(Of Object)
        Private ReadOnly mactionAcceptList As Action(Of List(Of Object))
        ''' <summary>
        ''' Holds the value given to SetValue so GetValue can return it unchanged.
        ''' </summary>
        Private moValue As Object
        ''' <summary>
        ''' Starts as Cancel, so closing the popup without a successful accept reports Cancel.
        ''' </summary>
        Private meResult As PopupResult = PopupResult.Cancel

        Friend WithEvents lstItems As ListBox
        Friend WithEvents bbAccept As BetterButton2
        Friend WithEvents bbCancel As BetterButton2

        Public Event ValueUpdated As EventHandler Implements IPopupEditorForm.ValueUpdated

        ''' <summary>
        ''' Single-object mode: the list allows only one selected item.
        ''' </summary>
        Friend Sub New(ByVal initaction As Func(Of List(Of Object)), ByVal acceptaction As Action(Of Object))
            mactionAccept = acceptaction
            InitializeComponent(initaction, SelectionMode.One)
        End Sub

        ''' <summary>
        ''' List mode: MultiExtended lets the user select several items with Shift and Ctrl.
        ''' </summary>
        Friend Sub New(ByVal initaction As Func(Of List(Of Object)), ByVal acceptaction As Action(Of List(Of Object)))
            mactionAcceptList = acceptaction
            InitializeComponent(initaction, SelectionMode.MultiExtended)
        End Sub

        Private Sub InitializeComponent(ByVal initaction As Func(Of List(Of Object)), ByVal peSelection As SelectionMode)
            lstItems = New ListBox()
            bbAccept = New BetterButton2()
            bbCancel = New BetterButton2()
            SuspendLayout()

            lstItems.Location = New Point(6, 6)
            lstItems.Size = New Size(200, 130)
            lstItems.IntegralHeight = False
            lstItems.SelectionMode = peSelection
            lstItems.TabIndex = 0
            If initaction IsNot Nothing Then
                Dim loItems As List(Of Object) = initaction()
                If loItems IsNot Nothing Then
                    For Each loItem As Object In loItems
                        If loItem IsNot Nothing Then lstItems.Items.Add(loItem)
                    Next
                End If
            End If
            If lstItems.Items.Count > 0 Then lstItems.SelectedIndex = 0

            bbAccept.Location = New Point(50, 142)
            bbAccept.Size = New Size(75, 23)
            bbAccept.Text = ResourceManager.GetResourceString(Me.GetType(), "Accept")
            bbAccept.TabIndex = 1

            bbCancel.Location = New Point(131, 142)
            bbCancel.Size = New Size(75, 23)
            bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
            bbCancel.TabIndex = 2

            ClientSize = New Size(212, 173)
            Controls.Add(lstItems)
            Controls.Add(bbAccept)
            Controls.Add(bbCancel)
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            TopMost = True
            ResumeLayout(False)

            If GlobalCore IsNot Nothing Then
                lstItems.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
                lstItems.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
            End If
        End Sub

        ''' <summary>Gives the selection to the accept action and closes; nothing selected only closes.</summary>
        Private Sub AcceptSelection()
            ' An exception from an accept action is traced and swallowed. The assignment below is
            ' then skipped, the result keeps its earlier value, and the popup still closes.
            Try
                If mactionAccept IsNot Nothing Then
                    If lstItems.SelectedItem IsNot Nothing Then mactionAccept(lstItems.SelectedItem)
                ElseIf mactionAcceptList IsNot Nothing Then
                    If lstItems.SelectedItems.Count > 0 Then mactionAcceptList(lstItems.SelectedItems.Cast(Of Object)().ToList())
                End If
                ' NoChanges rather than a changed value, because the cell value itself is never
                ' replaced. This is set even when nothing was selected and no action ran.
                meResult = PopupResult.NoChanges
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Close()
        End Sub

        Private Sub bbAccept_Click(sender As Object, e As EventArgs) Handles bbAccept.Click
            AcceptSelection()
        End Sub

        Private Sub lstItems_DoubleClick(sender As Object, e As EventArgs) Handles lstItems.DoubleClick
            ' Skips accepting when nothing is selected, for example when the list is empty.
            If lstItems.SelectedItem IsNot Nothing Then AcceptSelection()
        End Sub

        Private Sub bbCancel_Click(sender As Object, e As EventArgs) Handles bbCancel.Click
            ' Resets the result explicitly, even though it already starts as Cancel.
            meResult = PopupResult.Cancel
            Close()
        End Sub

        Public Function ContainsExPoint(pt As Point) As Boolean Implements IPopupEditorForm.ContainsExPoint
            Return False
        End Function

        ''' <summary>The cell value as it was: the accept action does the work.</summary>
        Public Function GetValue() As Object Implements IPopupEditorForm.GetValue
            Return moValue
        End Function

        Public Sub SetValue(val As Object) Implements IPopupEditorForm.SetValue
            moValue = val
        End Sub

        Public ReadOnly Property PopupResult As PopupResult Implements IPopupEditorForm.PopupResult
            Get
                Return meResult
            End Get
        End Property
    End Class
End Namespace
