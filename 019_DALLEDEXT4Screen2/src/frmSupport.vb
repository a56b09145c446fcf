' Builds the Help and Support window, which packages local diagnostic files into zip archives,
' opens related folders in Explorer, recenters windows that are off screen, shows live market
' subscription counts and opens a simulator subscription page. A gather goes from the combo text
' in GatherDetails to one of the TryZip methods, which each pick source files and name an archive,
' and then to ZipFiles, which stages copies in a scratch folder and compresses them. The
' subscription label is refreshed whenever the market data object raises its count change event.
' The subscription link sends an authentication token request and finishes in the response
' handler, which opens the browser.
Imports DALLEDEX.Messages
Imports DALLEDEX.APIPlus
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.IO
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports System.Windows.Forms
Imports System.Threading


Public Class frmSupport
    Inherits frmCore

    Private Const PASSWORD As String = "<PASSWORD>"
    Private Const USER As String = "<USER>"
    Private Const HOST1 As String = "ftp.support.example"
    Private Const HOST2 As String = "ftp2001.support.example"
    Private moDisplayAllSize As Size
    Private moHost As DALLEDEX.APIPlus.Host

#Region "Construction"
    ''' <summary>
    ''' Parameterless constructor used by the designer; it skips the base setup, screen text and
    ''' paint styles that the parameterized constructor applies.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)

        ' Registers the window with the base form as the Support window with the help icon before
        ' any controls are created.
        MyBase.New(poParams, T4ClientWindow.Support, IcoResource.Help)

        InitializeComponent()

        ' This call suspends the layout logic.
        Me.SuspendLayout()

        ' Initialize Form
        InitializeScreenText()

        ' Double buffering with all painting in WM_PAINT, plus a redraw on every resize, keeps the
        ' themed surface from flickering as the fixed-size form is moved or repainted.
        SetStyle(ControlStyles.ResizeRedraw Or _
                 ControlStyles.DoubleBuffer Or _
                 ControlStyles.AllPaintingInWmPaint, True)

        ' SetStyle alone only records the flags; UpdateStyles pushes them to the existing window
        ' handle.
        UpdateStyles()

        ' This call resumes the layout logic, notifying the control container only 
        ' one time after all of the layouts have occured. This is done to avoid double 
        ' layout method executions due to the Add method behaviour.
        Me.ResumeLayout(False)
    End Sub
#End Region

#Region "Form Loading"
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' This call suspends the layout logic.
        Me.SuspendLayout()

        ' The bottom panel stays hidden while the rest of the form is filled in. It is shown again
        ' after the Try block, so it reappears even if setup throws partway.
        pnlBottom.Visible = False

        ' The crash test button is offered only in alpha builds.
        cmdCrashMe.Visible = DALLEDEX.APIPlus.Settings.IsAlpha()

        ' Startup parameters to set up form before showing
        Try
            ' Line breaks are stripped so the contact and about markup run together as one block
            ' in the markup label.
            mkupLabel.Text = (GlobalCore.Host.Settings.SupportDetails.ContactDetails.Replace(vbCrLf, "")) _
            & (GlobalCore.Host.Settings.SupportDetails.About.Replace(vbCrLf, ""))

            ' moHost is captured only for simulator subscribers, the same users who can see the
            ' link. This keeps it set whenever the link click handler can run.
            If GlobalCore.Host.UserData.InRoleSimSubscriber Then
                llblManageSimulatorSubscription.Visible = True
                moHost = GlobalCore.Host
            End If


            ' Fixed starting size of 600 by 500, applied before the theme and icons are set up.
            Me.Size = New Size(600, 500)

            '---Set the color
            OnThemeChanged(Me, EventArgs.Empty)


            bbHelp.ImageResource = PngResource.images_toolbar_help_48x48xARGB_U4_png
            bbGather.ImageResource = PngResource.export_24x24xARGB_U4_png
            bbGather.DynamicImageMode = DynamicImageMode.IconColor

            bbViewLogs.ImageResource = PngResource.table_chart_24x24xARGB_U4_png
            bbViewLogs.DynamicImageMode = DynamicImageMode.IconColor

            bbDeleteLogs.ImageResource = PngResource.screen_cleaner_24x24xARGB_U4_png
            bbDeleteLogs.DynamicImageMode = DynamicImageMode.IconColor


            ' These texts double as commands: GatherDetails matches them character for character,
            ' so any edit here must be mirrored in its Select Case.
            cboSupport.Items.Add("Gather Today's Trace Logs")
            cboSupport.Items.Add("Gather 2 Days Trace Logs")
            cboSupport.Items.Add("Gather 3 Days Trace Logs")
            cboSupport.Items.Add("Gather All Trace Logs")
            cboSupport.Items.Add("Gather Chart Data")
            cboSupport.Items.Add("Gather Today's Connection Logs")
            cboSupport.Items.Add("Gather 2 Days Connection Logs")
            cboSupport.Items.Add("Center Off Screen Windows")
            cboSupport.Items.Add("Open RTD Folder")
            cboSupport.SelectedItem = "Gather Today's Trace Logs"


            ' Assigning the WithEvents field hooks SubscriptionCountChange, so it must happen
            ' before the first count refresh. If anything earlier in the Try throws, the field
            ' stays Nothing and the refresh below is never reached.
            moMarketData = GlobalCore.Host.MarketData
            UpdateSubscriptionCounts()

        Catch ex As Exception
            Trace.WriteLine("frmDefaultWindows::Display Error: " & ex.ToString, "Error")
        End Try
        pnlBottom.Visible = True
        ' The form is reported as loaded even when setup logged an error, so the window collection
        ' always learns of it.
        If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)

        ' This call resumes the layout logic, notifying the control container only 
        ' one time after all of the layouts have occured. This is done to avoid double 
        ' layout method executions due to the Add method behaviour.
        Me.ResumeLayout(False)
    End Sub
#End Region

#Region "Methods"
    Public Overrides Sub OnThemeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.OnThemeChanged(sender, e)

        ' Theme changes can arrive while the form is being torn down, and restyling disposed
        ' controls there would throw.
        If Not (Me.Disposing) Then

            Try
                cboSupport.ApplyThemeToCombo()

                mkupLabel.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                mkupLabel.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                mkupLabel.AnchorForeColor = Theme.Instance.Styles.URLDisplay.FontColor
                llblManageSimulatorSubscription.LinkColor = Theme.Instance.Styles.URLDisplay.FontColor

                ' Invalidating with True also repaints the child controls, so the new colors show
                ' at once.
                Me.Invalidate(True)


            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If


    End Sub

    Private Sub VScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)
        Me.Invalidate()
    End Sub
    Private Sub HScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)
        Me.Invalidate()
    End Sub

    Private Sub bbHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles bbHelp.Click

        GlobalCore.ShowHelp()

    End Sub

    Private Sub bbGather_Click(sender As Object, e As EventArgs) Handles bbGather.Click
        GatherDetails()
    End Sub

    Private Sub bbViewLogs_Click(sender As Object, e As EventArgs) Handles bbViewLogs.Click
        Try
            Trace.WriteLine(String.Format("frmSupport::ViewLogs_Click DataPath:{0}", GlobalCore.Host.GetDataPath()))
            ' Opens Explorer on the raw data folder rather than the Support subfolder where
            ' gathered archives land.
            Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath())
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbDeleteLogs_Click(sender As Object, e As EventArgs) Handles bbDeleteLogs.Click
        GlobalCore.DeleteFiles(Me)
    End Sub

    ''' <summary>
    ''' Copies every file matching each pattern from the top level of pstrFileFromDir into a fresh
    ''' Support\ziptemp folder, zips that folder into pstrLocalZipName and then deletes it. Returns
    ''' True only if every step finished; any exception is logged and gives False. With no matching
    ''' files the archive is still made, with no entries in it.
    ''' </summary>
    Private Function ZipFiles(ByVal pstrDataPath As String, ByVal pstrLocalZipName As String, ByVal pstrFileFromDir As String, ByVal pstrFilePattern() As String) As Boolean
        Dim blnOk As Boolean = False

        Try
            If Not Directory.Exists(pstrDataPath & "\Support") Then
                Directory.CreateDirectory(pstrDataPath & "\Support")
            End If

            ' Any scratch folder left by an earlier failed run is wiped first, so stale copies
            ' can't slip into this archive.
            If Directory.Exists(pstrDataPath & "\Support\ziptemp") Then
                Directory.Delete(pstrDataPath & "\Support\ziptemp", True)
            End If

            Directory.CreateDirectory(pstrDataPath & "\Support\ziptemp")
            For Each strPattern As String In pstrFilePattern
                Dim di As New DirectoryInfo(pstrFileFromDir)
                If di IsNot Nothing Then
                    Dim fi() As FileInfo = di.GetFiles(strPattern, SearchOption.TopDirectoryOnly)
                    For Each fiLooper As FileInfo In fi
                        ' Files accessed within the last minute are skipped, which leaves out logs
                        ' that are still being written. For example, a trace file touched 30
                        ' seconds ago is left out, while one last touched 2 minutes ago is copied.
                        If fiLooper.LastAccessTime < Now.Subtract(New TimeSpan(0, 1, 0)) Then
                            fiLooper.CopyTo(pstrDataPath & "\Support\ziptemp\" & fiLooper.Name, True)
                        End If
                    Next
                End If
            Next

            ' False for includeBaseDirectory puts the files at the archive root, not under a
            ' ziptemp folder. CreateFromDirectory throws if the target zip already exists, which
            ' is why GatherDetails deletes older archives first.
            ZipFile.CreateFromDirectory(pstrDataPath & "\Support\ziptemp", pstrLocalZipName, CompressionLevel.Optimal, False)

            If Directory.Exists(pstrDataPath & "\Support\ziptemp") Then
                Directory.Delete(pstrDataPath & "\Support\ziptemp", True)
            End If

            blnOk = True

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return blnOk

    End Function

    ''' <summary>
    ''' Removes each of the characters *&lt;&gt;[]=+/\,.;: from the trimmed name, so "a.b/c" becomes
    ''' "abc". An empty or all-space name returns Nothing instead of an empty string.
    ''' </summary>
    Private Function GetSafeFileName(ByVal pstrName As String) As String
        If Trim(pstrName).Length > 0 Then
            Dim strCleanStr As String = ""
            For Each strChar As Char In Trim(pstrName)
                If InStr("*<>[]=+/\,.;:", strChar, CompareMethod.Text) <= 0 Then
                    strCleanStr = strCleanStr & strChar
                End If
            Next
            Return strCleanStr
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the combo's selected action on the UI thread with a wait cursor and the Gather button
    ''' disabled. Each zip option first deletes older archives with the same suffix, zips, and then
    ''' opens Explorer on Support. The TryZip results are ignored, so Explorer opens even when
    ''' zipping failed.
    ''' </summary>
    Private Sub GatherDetails()
        Dim prevCursor = Me.Cursor
        Try
            Dim strTraceZipFile As String = ""
            Dim strPath As String = GlobalCore.Host.GetDataPath()

            Trace.WriteLine(String.Format("frmSupport::GatherDetails DataPath:{0}", GlobalCore.Host.GetDataPath()))

            Me.Cursor = Cursors.WaitCursor

            bbGather.Enabled = False

            If cboSupport.SelectedItem IsNot Nothing Then
                Select Case cboSupport.SelectedItem.ToString
                    Case "Gather Today's Trace Logs"
                        ' Clearing older *Trace.zip files leaves only the new archive in the
                        ' folder and keeps CreateFromDirectory from failing on an existing name
                        ' from the same day.
                        GlobalCore.DeleteFiles(GlobalCore.Host.GetDataPath() & "\Support", "*Trace.zip", Nothing)
                        ' The hour counts are rolling windows measured back from now, not calendar
                        ' days. So "Today's" at 09:00 still takes files written after 09:00
                        ' yesterday.
                        TryZipTraceFiles(strPath, 24)
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath() & "\Support")
                    Case "Gather 2 Days Trace Logs"
                        GlobalCore.DeleteFiles(GlobalCore.Host.GetDataPath() & "\Support", "*Trace.zip", Nothing)
                        TryZipTraceFiles(strPath, 48)
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath() & "\Support")
                    Case "Gather 3 Days Trace Logs"
                        GlobalCore.DeleteFiles(GlobalCore.Host.GetDataPath() & "\Support", "*Trace.zip", Nothing)
                        TryZipTraceFiles(strPath, 72)
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath() & "\Support")
                    Case "Gather All Trace Logs"
                        GlobalCore.DeleteFiles(GlobalCore.Host.GetDataPath() & "\Support", "*Trace.zip", Nothing)
                        ' Minus one tells TryZipTraceFiles to skip the age filter and use a
                        ' wildcard pattern.
                        TryZipTraceFiles(strPath, -1)
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath() & "\Support")
                    Case "Gather Chart Data"
                        GlobalCore.DeleteFiles(GlobalCore.Host.GetDataPath() & "\Support", "*Cache.zip", Nothing)
                        TryZipCacheFiles(strPath)
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath() & "\Support")
                    Case "Gather Today's Connection Logs"
                        GlobalCore.DeleteFiles(GlobalCore.Host.GetDataPath() & "\Support", "*ConnectionLog.zip", Nothing)
                        TryZipConnectionLogs(strPath, 24)
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath() & "\Support")
                    Case "Gather 2 Days Connection Logs"
                        GlobalCore.DeleteFiles(GlobalCore.Host.GetDataPath() & "\Support", "*ConnectionLog.zip", Nothing)
                        TryZipConnectionLogs(strPath, 48)
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath() & "\Support")
                    Case "Center Off Screen Windows"
                        TryMoveOffScreenWindows()
                    Case "Open RTD Folder"
                        ' Cuts the last segment off the data path and appends RTD, so a data path
                        ' of C:\App\Data opens C:\App\RTD. A path with no backslash makes
                        ' Substring throw, and the Catch below logs it.
                        System.Diagnostics.Process.Start("Explorer.exe", GlobalCore.Host.GetDataPath().Substring(0, GlobalCore.Host.GetDataPath().LastIndexOf("\")) & "\RTD")
                End Select
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            ' The cursor and the Gather button are restored even when a gather throws.
            Me.Cursor = prevCursor
            ' Runs in Finally so the cursor and the button come back even if a gather throws.
            bbGather.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Zips trace files into a per-user daily archive named user_yyyyMMdd_Trace.zip. With lasthours
    ''' at minus one it passes one wildcard pattern. Otherwise it lists Trace and its subfolders and
    ''' passes the exact names of files written within the window, one pattern per name.
    ''' </summary>
    Private Function TryZipTraceFiles(path As String, lasthours As Integer) As Boolean
        Dim blnOk As Boolean = False
        Try
            Dim traceFileName = String.Format("{0}_{1:yyyyMMdd}_Trace.zip", GlobalCore.Host.UserData.Username, HighResolutionDateTime.Now)
            Dim traceZipFullName = path & "\Support\" & traceFileName

            Dim filePattern = New List(Of String)

            If lasthours = -1 Then
                filePattern.Add("*.T4Trace*")
            Else
                Dim dirInfo = New IO.DirectoryInfo(String.Format("{0}\Trace", path))
                Dim files() = dirInfo.GetFiles("*.T4Trace*", SearchOption.AllDirectories)
                For Each fi In files
                    ' TimeSpan(0, lasthours, 0, 0) is days, hours, minutes, seconds, so 48 means
                    ' files written in the last 48 hours. This test uses the last write time,
                    ' whereas ZipFiles filters on the last access time.
                    If fi.LastWriteTime >= Now.Subtract(New TimeSpan(0, lasthours, 0, 0)) Then
                        filePattern.Add(fi.Name)
                    End If
                Next
            End If

            ' ZipFiles searches only the top level of the Trace folder, so names gathered from
            ' subfolders are copied only if a file of that name also sits directly in Trace.
            If Not ZipFiles(path, traceZipFullName, path & "\Trace", filePattern.ToArray()) Then
                Trace.WriteLine(String.Format("frmSupport::TryZipTraceFiles Error zipping trace files Path={0} TraceZipFullName={1} OnePattern={2}", path, traceZipFullName, filePattern(0)))
            Else
                blnOk = True
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return blnOk
    End Function

    ''' <summary>
    ''' Same flow as TryZipTraceFiles, but for connection log files, with a ConnectionLog archive
    ''' suffix. GatherDetails calls it with 24 or 48 hours only, so the wildcard branch is not
    ''' reached from this form.
    ''' </summary>
    Private Function TryZipConnectionLogs(path As String, lasthours As Integer) As Boolean
        Dim blnOk As Boolean = False
        Try
            Dim traceFileName = String.Format("{0}_{1:yyyyMMdd}_ConnectionLog.zip", GlobalCore.Host.UserData.Username, HighResolutionDateTime.Now)
            Dim traceZipFullName = path & "\Support\" & traceFileName

            Dim filePattern = New List(Of String)

            If lasthours = -1 Then
                filePattern.Add("*.T4Connection*")
            Else
                Dim dirInfo = New IO.DirectoryInfo(String.Format("{0}\Trace", path))
                Dim files() = dirInfo.GetFiles("*.T4Connection*", SearchOption.AllDirectories)
                For Each fi In files
                    If fi.LastWriteTime >= Now.Subtract(New TimeSpan(0, lasthours, 0, 0)) Then
                        filePattern.Add(fi.Name)
                    End If
                Next
            End If

            If Not ZipFiles(path, traceZipFullName, path & "\Trace", filePattern.ToArray()) Then
                Trace.WriteLine("frmSupport::TryZipTraceFiles Error Zipping Trace Files")
            Else
                blnOk = True
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")

        End Try

        Return blnOk
    End Function

    ''' <summary>
    ''' Zips every .dat file at the top level of the Cache folder into user_yyyyMMdd_Cache.zip, with
    ''' no age filter apart from the one-minute access rule in ZipFiles.
    ''' </summary>
    Private Function TryZipCacheFiles(path As String) As Boolean
        Dim blnOk = False

        Try
            Try
                Dim cacheFileName = String.Format("{0}_{1:yyyyMMdd}_Cache.zip", GlobalCore.Host.UserData.Username, HighResolutionDateTime.Now)
                Dim filePath = path & "\Support\" & cacheFileName

                Dim filePattern() As String = New String() {"*.dat"}
                If Not ZipFiles(path, filePath, path & "\Cache", filePattern) Then
                    Trace.WriteLine("frmSupport::TryZipCacheFiles Error Zipping Cache Files")
                Else
                    blnOk = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")

        End Try

        Return blnOk
    End Function

    ''' <summary>
    ''' Asks every open frmCore window to center itself if it is off screen, then does the same for
    ''' tickets. It returns True if at least one window moved.
    ''' </summary>
    Private Function TryMoveOffScreenWindows() As Boolean
        Dim blnOk = False

        Try
            ' The form collection is copied into an array sized from its current count, so the
            ' loop works on a snapshot and not the live collection.
            Dim screens(GlobalCore.Forms.Count - 1) As System.Windows.Forms.Form
            GlobalCore.Forms.CopyTo(screens, 0)
            For Each frm In screens
                ' Only frmCore windows can recenter themselves; any other form in the collection
                ' is skipped.
                Dim x = TryCast(frm, frmCore)
                If x IsNot Nothing Then
                    If x.TryCenterIfOffScreen() = True Then
                        blnOk = True
                    End If
                End If
            Next

            If GlobalCore.TryCenterTicketsIfOffScreen() = True Then
                blnOk = True
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return blnOk
    End Function

#End Region

#Region "Screen Text"
    Private Sub frmSupport_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim strMsg0 As String = GetResourceString(Me.GetType(), "Closing will stop the files being sent to WELVANIX.")
        Dim strMsg1 As String = GetResourceString(Me.GetType(), "Are you sure you want to continue closing?")
        Dim strMsg2 As String = String.Format("{0}{1}{2}", strMsg0, vbCrLf, strMsg1)
        Dim strCaption As String = GetResourceString(Me.GetType(), "Help and Support")


    End Sub

    ''' <summary>
    ''' Initializing screen Text
    ''' </summary>
    Protected Sub InitializeScreenText()
        Me.lblViewLogs.Text = GetResourceString(Me.GetType(), "View Support Logs")
        Me.lblHelp.Text = GetResourceString(Me.GetType(), "Help Contents and Index")
        Me.lblDeleteLogs.Text = GetResourceString(Me.GetType(), "Delete Data and Logs")
        Me.llblManageSimulatorSubscription.Text = GetResourceString(Me.GetType(), "Manage Simulator Subscription")

        Text = GetResourceString(Me.GetType(), "Help and Support")
    End Sub
#End Region


    Private Sub MarkupLabel_AnchorClick(sender As Object, e As T4Grid.TextRendering.AnchorClickEventArgs) _
        Handles mkupLabel.AnchorClick
        Try
            If Not (e.Anchor Is Nothing) AndAlso (Not String.IsNullOrWhiteSpace(e.Anchor.HRef)) Then
                System.Diagnostics.Process.Start(e.Anchor.HRef)
            End If

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(String.Format("frmSupport::MarkupLablel_AnchorClick Error: {0}", ex.Message))
        End Try
    End Sub

    Private WithEvents moMarketData As DALLEDEX.APIPlus.MarketData

    ''' <summary>
    ''' The count change event is not assumed to arrive on the UI thread, so the label update goes
    ''' through GUIInvoke. It is skipped until a window handle exists, since a control cannot be
    ''' invoked on before that.
    ''' </summary>
    Private Sub moMarketData_SubscriptionCountChange() Handles moMarketData.SubscriptionCountChange
        If IsHandleCreated Then
            GUIInvoke(Me, New MethodInvoker(AddressOf UpdateSubscriptionCounts), Nothing, False)
        End If
    End Sub

    ''' <summary>
    ''' Thousands separators come from #,##0, so a depth count of 12345 out of 20000 shows as
    ''' [12,345/20,000]. The Windows figure is the number of forms in GlobalCore.Forms.
    ''' </summary>
    Private Sub UpdateSubscriptionCounts()
        Try
            Me.lblSubscriptionCount.Text = GetResourceString(Me.GetType(), _
                                                         String.Format("Market Subscriptions: Depth: [{0:#,##0}/{1:#,##0}] TradeOnly: [{2:#,##0}/{3:#,##0}] Windows: [{4}]", _
                                                                       moMarketData.MarketDepthSubscriptionCount, _
                                                                       moMarketData.MarketMaxDepthSubscriptionCount, _
                                                                       moMarketData.MarketTradeSubscriptionCount, _
                                                                       moMarketData.MarketMaxTradeSubscriptionCount, _
                                                                       GlobalCore.Forms.Count), True)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The exception is raised on a thread pool thread, outside any handler on this form, so it
    ''' stays unhandled and shows how the application copes with a crash off the UI thread.
    ''' </summary>
    Private Sub cmdCrashMe_Click(sender As Object, e As EventArgs) Handles cmdCrashMe.Click
        ThreadPool.QueueUserWorkItem(AddressOf CrashMe)
    End Sub

    Private Sub CrashMe(state As Object)
        Throw New Exception("Crash Me!")
    End Sub

    ''' <summary>
    ''' The response handler is attached before the request is sent, so a quick reply is not missed.
    ''' It is detached again if sending throws, so no stale handler is left behind.
    ''' </summary>
    Private Sub llblManageSimulatorSubscription_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblManageSimulatorSubscription.LinkClicked
        Try
            AddHandler moHost.AuthenticationToken, AddressOf moHost_MsgAuthenticationToken
            Dim poMsg As New MsgAuthenticationTokenRequest
            poMsg.UserID = moHost.UserData.UserID
            poMsg.Unprepared()
            moHost.SendMessage(poMsg, False)
        Catch ex As Exception
            RemoveHandler moHost.AuthenticationToken, AddressOf moHost_MsgAuthenticationToken

            Trace.WriteLine("frmSupport::llblManageSimulatorSubscription Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub moHost_MsgAuthenticationToken(poMsg As MsgAuthenticationTokenResponse)
        Try
            RemoveHandler moHost.AuthenticationToken, AddressOf moHost_MsgAuthenticationToken

            If poMsg.FailureReason = "" Then
                Dim b As UriBuilder = Nothing

                b = New UriBuilder("https://simsubapi.example")
                b.Path += "customer"
                b.Scheme = "https"
                b.Query = "Token=" & poMsg.Token
                b.Port = -1

                Dim startInfo As New ProcessStartInfo
                startInfo.FileName = b.ToString
                startInfo.UseShellExecute = True
                Process.Start(startInfo)
            Else
                Trace.WriteLine("frmSupport::moHost_MsgAuthenticationToken Error: " & poMsg.FailureReason, "Error")
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class
