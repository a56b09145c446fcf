' Shows a themed input popup with a message and a text box, and hands the typed text back through
' a callback when the user confirms. Display stores the callback and shows the form through
' PopupHelper; OK, or Enter, closes the form and then invokes the callback, while Cancel just
' closes.
Imports DALLEDEX.APIPlus.Util
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.APIPlus
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class frmInput
    Inherits frmTheme

    Private mblnOK As Boolean
    Private mstrDefault As String

    ''' <summary>
    ''' Receives the entered text; Nothing means confirmation only closes the form.
    ''' </summary>
    Private mfnInputComitted As Action(Of String)

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


    End Sub

    Public Function Display(ByVal owner As System.Windows.Forms.Form, ByVal location As System.Drawing.Point, ByVal message As String, ByVal title As String, ByVal inputcomitted As Action(Of String)) As String


        ' Never assigned afterwards; the text reaches the caller only through the callback.
        Dim lstrReturn As String = ""

        Try
            mfnInputComitted = inputcomitted
            Me.Text = title
            lblMessage.Text = message


            DALLEDEX.T4Grid.Util.PopupHelper.ShowPopup(owner, Me, location)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return lstrReturn

    End Function

    Private Sub bbOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbOK.Click

        ' Read before Close so the text is captured while the form is still open.
        Dim lstrinput As String = txtInput.Text

        Me.Close()

        If Not mfnInputComitted Is Nothing Then
            mfnInputComitted.Invoke(lstrinput)
        End If


    End Sub

    Private Sub bbCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        Me.Close()
    End Sub

    Private Sub frmInput_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter reuses the OK path; the handler ignores its arguments, so Nothing is passed.
            bbOK_Click(Nothing, Nothing)
        End If

    End Sub

End Class
