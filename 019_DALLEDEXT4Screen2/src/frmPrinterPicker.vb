' Lists the installed printers in a themed popup combo and reports the user's choice through the
' PrinterName event. The system default printer is shown as a decorated description, and the OK
' handler maps it back to the plain printer name. Display fills the combo, preselects the default
' and shows the popup. It always returns an empty string, so callers get the choice only from the
' event.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports T4.T4API
Imports System.Drawing.Printing

Public Class frmPrinterPicker
    Inherits frmThemePopup

    Private mblnOK As Boolean

    Private mstrDefaultDescription As String
    Private mstrDefault As String

    Public Sub New()
        InitializeComponent()
        InitializeScreenText()
    End Sub

    Public Event PrinterName(ByVal pstrPrinterName As String)

    Public Function Display(ByVal owner As System.Windows.Forms.Form, ByVal location As System.Drawing.Point) As String
        Dim strRet As String = ""

        Try
            Dim prndoc As New PrintDocument
            For Each printer As String In PrinterSettings.InstalledPrinters
                ' A new PrintDocument starts out on the system default printer, so a name match
                ' here marks the default entry.
                If printer = prndoc.PrinterSettings.PrinterName Then
                    mstrDefault = printer
                    mstrDefaultDescription = "(" & mstrDefault & " - Default)"
                    Me.cboPrinterPicker.Items.Add(mstrDefaultDescription)
                Else
                    Me.cboPrinterPicker.Items.Add(printer)
                End If
            Next

            ' If no installed printer matched, mstrDefault stays Nothing, Trim yields an empty
            ' string, and nothing is preselected.
            If Trim(mstrDefault) <> "" Then
                Me.cboPrinterPicker.SelectedItem = mstrDefaultDescription
            End If

            Me.cboPrinterPicker.ApplyThemeToCombo()

            DALLEDEX.T4Grid.Util.PopupHelper.ShowPopup(owner, Me, location)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return strRet
    End Function

    Private Sub bbOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbOK.Click
        Dim strVal As String

        If Me.cboPrinterPicker.SelectedItem IsNot Nothing Then

            strVal = CType(Me.cboPrinterPicker.SelectedItem, String)
            ' The default entry holds the decorated text, so the stored plain name is raised
            ' instead of the combo text.
            If strVal = mstrDefaultDescription Then
                RaiseEvent PrinterName(mstrDefault)
            Else
                RaiseEvent PrinterName(strVal)
            End If
        End If

        ' The form closes even when nothing is selected, and in that case no event is raised.
        Me.Close()
    End Sub

    Private Sub bbCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        Me.Close()

    End Sub

    Protected Sub InitializeScreenText()
        Me.bbOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
        Me.bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
    End Sub

End Class
