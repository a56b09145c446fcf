''' <summary>
''' A dialog that shows a chart's share link, lets the user copy it, and either toggles sharing or
''' offers to unfollow the chart. The first constructor sets up unfollow mode: it hides the toggle,
''' relabels OK as Unfollow, and shows Cancel and the prompt. The second constructor uses the given
''' details, or requests a new share asynchronously when none are passed. The one ShareChartArgs
''' object is changed in place. OK clears Following, closing writes the toggle state into Sharing,
''' and callers read the result through Details.
''' </summary>
Public Class frmShareChart
    Private sShareID As String = ""
    Private sLink As String = ""
    Private moDetails As ShareChartArgs
    ''' <summary>
    ''' Created on the first copy, reused for later copies, and disposed when the form closes.
    ''' </summary>
    Private moCopyTip As ToolTip
    Public ReadOnly Property Details As ShareChartArgs
        Get
            Return moDetails
        End Get
    End Property
    ''' <summary>
    ''' poDetails must not be Nothing, because its Link is read without a check.
    ''' </summary>
    Public Sub New(poDetails As ShareChartArgs)
        InitializeComponent()
        moDetails = poDetails
        toggleSharing.Visible = False 'Hardcode the toggle sharing to always be on.
        txtLink.Text = moDetails.Link
        bbOk.Text = ResourceManager.GetResourceString(Me.GetType(), "Unfollow")
        bbOk.Location = New Point(160, bbOk.Location.Y)
        bbCancel.Visible = True
        lblUnfollow.Visible = True
        InitializeText()
    End Sub

    Public Sub New(poDetails As ShareChartArgs, poNode As Xml.XmlNode)
        InitializeComponent()
        If Not poDetails Is Nothing Then
            moDetails = poDetails
            txtLink.Text = moDetails.Link
            toggleSharing.Checked = moDetails.Sharing
        Else
            ' InitializeSharing is an Async Sub, so this constructor returns before the link
            ' arrives, and moDetails stays Nothing until the await finishes.
            InitializeSharing(poNode)
        End If
        InitializeText()
    End Sub

    Private Sub InitializeText()
        ' This runs again on every toggle click, so the On/Off label follows the current Checked
        ' state.
        If toggleSharing.Checked Then
            toggleSharing.Text = ResourceManager.GetResourceString(Me.GetType(), "On")
        Else
            toggleSharing.Text = ResourceManager.GetResourceString(Me.GetType(), "Off")
        End If
        bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
        lblUnfollow.Text = ResourceManager.GetResourceString(Me.GetType(), "Would you like to unfollow this chart?")
        txtLink.SelectionStart = 0
        txtLink.ScrollToCaret()
    End Sub

    Private Sub UpdateShareDetails()
        ' This check is needed when the async share request has not finished or has failed.
        If moDetails Is Nothing Then Exit Sub
        moDetails.Sharing = toggleSharing.Checked
    End Sub

    Private Sub bbSharing_Click(sender As Object, e As EventArgs) Handles toggleSharing.Click
        InitializeText()
    End Sub

    Private Sub bbOk_Click(sender As Object, e As EventArgs) Handles bbOk.Click
        ' OK only clears Following. Close then raises FormClosing, which saves Sharing.
        If Not moDetails Is Nothing AndAlso moDetails.Following Then
            moDetails.Following = False
        End If
        Me.Close()
    End Sub

    Private Sub txtLink_TextChanged(sender As Object, e As EventArgs) Handles txtLink.TextChanged
        txtLink.SelectionStart = 0
    End Sub

    Private Sub frmShareChart_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        UpdateShareDetails()
        If Not moCopyTip Is Nothing Then
            moCopyTip.Dispose()
            moCopyTip = Nothing
        End If
    End Sub

    Private Sub bbCopy_Click(sender As Object, e As EventArgs) Handles bbCopy.Click
        If String.IsNullOrEmpty(txtLink.Text) Then Exit Sub
        Clipboard.SetText(txtLink.Text)

        ' The tooltip appears at the centre of the client area for 2000 ms. A 300x200 client puts
        ' it at (150, 100).
        If moCopyTip Is Nothing Then moCopyTip = New APIPlus.BetterTip
        Dim oToolTip As ToolTip = moCopyTip
        oToolTip.ShowAlways = False
        oToolTip.UseFading = True
        oToolTip.UseAnimation = True
        oToolTip.IsBalloon = False
        oToolTip.InitialDelay = 0
        oToolTip.AutoPopDelay = 2000
        oToolTip.ReshowDelay = 500

        oToolTip.Show("Link copied to clipboard", Me, CInt(Me.ClientSize.Width / 2), CInt(Me.ClientSize.Height / 2), 2000)
    End Sub

    Private Async Sub InitializeSharing(poNode As Xml.XmlNode)
        Try
            moDetails = Await GlobalCore.ShareChart(poNode, "")
            txtLink.Text = moDetails.Link
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
End Class

Public Class ShareChartArgs
    Public ShareID As String
    Public OwnerID As String
    Public ReadOnly Property Link As String
        Get
            ' The link is rebuilt from ShareID on every read, so changing ShareID changes Link.
            Return "t4://share.example/chartshare/" & ShareID
        End Get
    End Property
    Public Sharing As Boolean
    Public Following As Boolean
End Class
