' A themed popup for setting up a series of orders timed before a market's next close: how many
' seconds before the close the first and last orders go out, and how many orders to send. Display
' or Init must run first with a market. Init keeps the passed settings object or creates a new
' one, saves and turns off the global XMouse setting, and applies theme colours. On Load the
' fields are filled in, OK validates them and raises MOCChanged with the updated object, and
' closing the form restores the saved XMouse value.
Imports DALLEDEX.APIPlus

Public Class frmMOC
    Inherits frmThemePopup

    Public Event MOCChanged(ByVal poMOC As MarketOnClose)

    Private mblnXMouse As Boolean
    ''' <summary>
    ''' The settings being edited; once Init runs with a market it is never Nothing, so the button
    ''' handlers use it without checks.
    ''' </summary>
    Private moMOC As MarketOnClose
    Private moMarket As Market

#Region "Initialization"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeScreenText()

    End Sub

    Public Overloads Sub Display(ByVal pOwner As Form, ByVal poLoc As Point, ByVal poMarket As Market, ByVal poMOC As MarketOnClose)
        ' A missing market shows nothing, because SetupDialog reads the market's contract trading
        ' schedule.
        If poMarket Is Nothing Then Return
        Init(poMarket, poMOC)
        T4Grid.Util.PopupHelper.ShowPopup(pOwner, Me, poLoc)
    End Sub

    Public Sub Init(ByVal poMarket As Market, ByVal poMOC As MarketOnClose)

        If poMarket Is Nothing Then Return

        moMarket = poMarket
        moMOC = poMOC

        If moMOC Is Nothing Then
            ' A new object is made when none is passed, so OK and Cancel always have one to
            ' update.
            moMOC = New MarketOnClose
        End If

        ' save xmouse value and turn it off - if it is on when the user clicks the combo drop arrow,
        ' it will close and select the item under the mouse pointer.
        mblnXMouse = GlobalCore.Settings.ContractSettings.XMouse
        GlobalCore.Settings.ContractSettings.XMouse = False

        Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
        Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        pnlBorder.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        txtValidationMessages.ForeColor = Theme.Instance.Styles.ImportantDisplay.FontColor
        txtValidationMessages.BackColor = Theme.Instance.Styles.ImportantDisplay.BackColor

        ClearMessages()

    End Sub

    Private Sub frmMOC_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetupDialog()
    End Sub

    Private Sub frmMOC_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        GlobalCore.Settings.ContractSettings.XMouse = mblnXMouse
    End Sub

    Private Sub SetupDialog()
        ' The next close comes from the contract's trading schedule, using the host's remote time
        ' and the market's last trading date, and is shown in general date/time format.
        Dim nextClose As DateTime = moMarket.Contract.TradingSchedule.GetNextClosedTime(GlobalCore.Host.RemoteTime(), moMarket.LastTradingDate)
        lblNextCloseTime.Text = String.Format("{0:G}", nextClose)

        If moMOC IsNot Nothing Then
            ' Math.Max raises each stored value to at least 1, so a zero or negative setting shows
            ' as 1.
            numStartSeconds.Value = Math.Max(1, moMOC.StartSeconds)
            numEndSeconds.Value = Math.Max(1, moMOC.EndSeconds)
            numNumberOfOrders.Value = Math.Max(1, moMOC.NumberOfOrders)
        End If
    End Sub

#End Region

#Region "Button Events"

    Private Sub bbCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        ' Cancel disables the edited object in place without raising MOCChanged.
        moMOC.Enabled = False
        Me.Close()
    End Sub

    Private Sub bbOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbOK.Click

        ' Start must be strictly greater than End; for example, start 10 with end 10 fails.
        If numStartSeconds.Value <= numEndSeconds.Value Then
            txtValidationMessages.Text = "Start seconds must be greater than End seconds"
            txtValidationMessages.Visible = True
            pnlBorder.Visible = True
            Exit Sub
        End If

        ' The window must allow at least one second per order: start 30 and end 10 give 20
        ' seconds, so 20 orders pass and 21 fail.
        If numStartSeconds.Value - numEndSeconds.Value < numNumberOfOrders.Value Then
            txtValidationMessages.Text = "No more than 1 order per second is allowed"
            txtValidationMessages.Visible = True
            pnlBorder.Visible = True
            Exit Sub
        End If

        moMOC.Enabled = True
        ' CInt rounds each control value to a whole number of seconds.
        moMOC.StartSeconds = CInt(numStartSeconds.Value.Value)
        moMOC.EndSeconds = CInt(numEndSeconds.Value.Value)
        moMOC.NumberOfOrders = CInt(numNumberOfOrders.Value.Value)

        ' Listeners receive the same object that was edited, not a copy.
        RaiseEvent MOCChanged(moMOC)
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Hides the message box together with its border panel, the pair that the OK checks show
    ''' together.
    ''' </summary>
    Private Sub ClearMessages()
        txtValidationMessages.Text = ""
        txtValidationMessages.Visible = False
        pnlBorder.Visible = False
    End Sub

    ''' <summary>
    ''' Initialize any staticly defined screen text here.
    ''' </summary>
    Protected Sub InitializeScreenText()
        ' Each text is looked up by its English wording as the key, scoped to this form's type.
        bbOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
        bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
        txtValidationMessages.Text = ""
        lblStartSeconds.Text = ResourceManager.GetResourceString(Me.GetType(), "Number of seconds before the Close to submit the first order")
        lblEndSeconds.Text = ResourceManager.GetResourceString(Me.GetType(), "Number of seconds before the Close to submit the last order")
        lblNumberOfOrders.Text = ResourceManager.GetResourceString(Me.GetType(), "Number of orders to submit")
        lblNextClose.Text = ResourceManager.GetResourceString(Me.GetType(), "Next Close is at")
    End Sub

End Class
