' Implements an Excel real-time data server exposed through COM: Excel registers topics through
' ConnectData, and messages from the connection are handled in batches by OnReceiveQueue and
' turned into topic updates. Market and account messages are passed to the MarketData and
' AccountData helpers, which own their own topics and report changes through TopicUpdate events.
' General topics such as Connection and Notifications live in the two local dictionaries. Update
' batches from all three sources go into one concurrent queue, and UpdateNotify asks Excel to call
' RefreshData, which drains that queue. ServerStart must run before messages flow, because it
' stores the callback and creates the receive queue.
Option Explicit On

Imports DALLEDEX.Messages
Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.Configuration
Imports System
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent

''' <summary>
''' The ProgId is the name a worksheet RTD formula uses to find this server, and the fixed Guid
''' keeps its COM registration stable across builds.
''' </summary>
<ComVisible(True), ProgId("DALLEDEX"), Guid("20027f12-3ee7-470e-8042-d805a6290f62")> _
Public Class RTD
    Implements Microsoft.Office.Interop.Excel.IRtdServer

    Private moSettings As New Settings
    Private WithEvents moConnection As RTDConnection
    ''' <summary>
    ''' Counts messages found older than 30 seconds. Nothing in this class resets it, so the first
    ''' five such events trigger a reconnect and every later one posts a backlog notification
    ''' instead.
    ''' </summary>
    Private mlRTDMessageBacklogFailedCount As Long = 0
    ''' <summary>
    ''' Excel's callback is stored by ServerStart and cleared by ServerTerminate. Every UpdateNotify
    ''' call goes through it.
    ''' </summary>
    Private moRTDUpdate As Excel.IRTDUpdateEvent
    ''' <summary>
    ''' General topics are indexed both by key and by Excel topic id. TryAddTopic inserts into both
    ''' dictionaries and TryRemoveTopic removes from both, so they stay in step.
    ''' </summary>
    Private moTopicsByKey As New Dictionary(Of String, Topic)
    Private moTopicsByID As New Dictionary(Of Integer, Topic)
    ''' <summary>
    ''' Stays Nothing until ServerStart runs. Until then, incoming messages are processed inline on
    ''' the connection's thread.
    ''' </summary>
    Private moReceiveQueue As EventQueue
    Private moSendQueue As EventQueue
    ''' <summary>
    ''' Each entry is one batch keyed by topic id. Producers are the queue thread and the helper
    ''' events; the consumer is RefreshData on Excel's call.
    ''' </summary>
    Private mqRTDDataToExcel As New ConcurrentQueue(Of Dictionary(Of Integer, UpdateData))
    Private WithEvents moMarketData As MarketData
    Private WithEvents moAccountData As AccountData
    ''' <summary>
    ''' Holds the latest connection status, so a Connection topic added later can show it at once.
    ''' </summary>
    Private mmsgLastConnection As Messages.MsgRTDConnection
    ''' <summary>
    ''' Turned on when a ConnectionLogs topic is added. It is read only when the delayed task in
    ''' ServerStart creates RTDConnection, so it has no effect on a connection that already exists.
    ''' </summary>
    Private mbConnectionLogs As Boolean = False
    Private msLogPath As String = ""

    Public Event ConnectionVerified()
    Public Event Disconnected(reason As String)

    ''' <summary>
    ''' Tracing is set up first so the trace calls made by later steps reach the configured
    ''' listener. The helpers receive Me so they can call back into the server.
    ''' </summary>
    Public Sub New()
        AddTraceListener()

        mmsgLastConnection = New Messages.MsgRTDConnection("T4ToServer")
        moMarketData = New MarketData(Me)
        moAccountData = New AccountData(Me)
    End Sub

    ' ====================================================================================================
    ' Initialization and Settings
    ' ====================================================================================================

    Private Sub AddTraceListener()
        ' Opening the configuration by this assembly's own path reads the .config file that sits
        ' next to the DLL, not the one belonging to the host process.
        Dim sExePath As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath
        Dim oConfig As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(sExePath)
        Dim sConfigPath As String = oConfig.FilePath

        Dim xmlDoc As New Xml.XmlDocument()
        xmlDoc.Load(sConfigPath)

        ' The XPath matches every listener add element under system.diagnostics/trace/listeners,
        ' wherever it appears in the file.
        Dim oTraceListenerNodes As Xml.XmlNodeList = xmlDoc.SelectNodes("descendant-or-self::system.diagnostics/trace/listeners/add")
        For Each oTraceListenerNode As XmlNode In oTraceListenerNodes
            Dim sTraceName As String = ""
            Dim sTraceType As String = ""
            Dim sTraceInit As String = ""
            For Each oAttribute As XmlAttribute In oTraceListenerNode.Attributes
                Select Case oAttribute.Name
                    Case "name"
                        sTraceName = oAttribute.Value
                    Case "type"
                        sTraceType = oAttribute.Value
                    Case "initializeData"
                        sTraceInit = oAttribute.Value
                End Select
            Next

            ' Only an entry whose name and type both match these exact strings is added by hand;
            ' all other listener entries are ignored here.
            If sTraceName = "T4RTDTrace" _
                AndAlso sTraceType = "DALLEDEX.TraceListener.T4TraceListener, T4TraceListener.47" Then
                Dim sAppDataLocal As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                ' The placeholder becomes the per-user local application data folder, so the trace
                ' path differs for each user. For example, "{APPDATALOCAL}\x.log" becomes that
                ' folder followed by "\x.log".
                sTraceInit = Replace(sTraceInit, "{APPDATALOCAL}", sAppDataLocal)

                Trace.Listeners.Add(New DALLEDEX.TraceListener.T4TraceListener(sTraceInit))
            End If
        Next

    End Sub

    Friend ReadOnly Property MarketData() As MarketData
        Get
            Return moMarketData
        End Get
    End Property

    Friend ReadOnly Property AccountData() As AccountData
        Get
            Return moAccountData
        End Get
    End Property

    ' ====================================================================================================
    ' Events
    ' ====================================================================================================

    Private Sub moConnection_Message(poMsg As Message) Handles moConnection.Message
        ' Before ServerStart creates the queue, each message is handled at once on the caller's
        ' thread as a one-element batch.
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue({poMsg})
            Dim msg As New MsgHeartbeatResponse

        Else
            ' Queue message for processing on message queue thread
            moReceiveQueue.Enqueue(poMsg)
        End If
    End Sub

    ' ====================================================================================================
    ' Message Dispatching
    '
    ' Messages are buffered into a queue and processed on a separate thread.  This provides both
    ' responsiveness and improved performance as messages are processed in a batch directly
    ' on the server and the queue thread.
    ' ====================================================================================================

    Private Sub OnReceiveQueue(poMsgs As ICollection)
        ' Processes one batch of messages. Notification and connection messages become topic
        ' updates here, while market and account messages are forwarded to their helpers. The
        ' elapsed time is traced at the end.
        Dim tmr As New PerformanceTimer(True)

        Dim iBatchIndex As Integer = 0
        ' An empty batch skips straight to the timing trace.
        If poMsgs.Count > 0 Then
            ' The batch is keyed by TopicID, so a later message for the same topic overwrites an
            ' earlier one and only the last value reaches Excel.
            Dim RTDUpdates As New Dictionary(Of Integer, UpdateData)
            For Each poMsg As Message In poMsgs
                Try
                    iBatchIndex += 1
                    Dim dMessageAge As Double = CDbl(poMsg.TagAge)
                    ' The message age, in milliseconds, picks the action. Above 30000 the message
                    ' is treated as stale, above 1000 a warning is traced, and above 1 an info
                    ' line is traced. For example, an age of 1500 gives a warning and processing
                    ' continues.
                    If dMessageAge > 30000 Then
                        Tracing.ErrorTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.", poMsg.MessageType, dMessageAge, iBatchIndex))
                        mlRTDMessageBacklogFailedCount += 1
                        ' The first five stale events ask the connection to fail and retry. From
                        ' the sixth on, a notification text is written to the Notifications topic
                        ' instead.
                        If mlRTDMessageBacklogFailedCount > 5 Then
                            Dim omsgNotify As New Messages.MsgRTDNotification
                            omsgNotify.Text = "RTDServer::OnReceiveQueue Message backlog."
                            Dim rtdNotify As UpdateData = Nothing
                            If TryProcessNotification(omsgNotify, rtdNotify) Then
                                RTDUpdates(rtdNotify.TopicID) = rtdNotify
                            End If
                        Else
                            If moConnection IsNot Nothing Then
                                moConnection.FailAndRetry()
                            End If
                        End If

                        ' Leaving the loop drops the stale message and the rest of the batch.
                        ' Updates gathered before this point are still delivered below.
                        Exit For
                    ElseIf dMessageAge > 1000 Then
                        Tracing.WarnTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", poMsg.MessageType, dMessageAge, iBatchIndex))
                    ElseIf dMessageAge > 10 Then
                        Tracing.InfoTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", poMsg.MessageType, dMessageAge, iBatchIndex), "T4RTDServer")
                    ElseIf dMessageAge > 1 Then
                        Tracing.InfoTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", poMsg.MessageType, dMessageAge, iBatchIndex), "T4RTDServer")
                    End If


                    ' Only notification and connection messages add to RTDUpdates. Market and
                    ' account helpers send their changes back through their TopicUpdate events.
                    Select Case poMsg.MessageType
                        Case Messages.MessageType.RTDNotification
                            Dim rtdNotify As UpdateData = Nothing
                            If TryProcessNotification(poMsg, rtdNotify) Then
                                RTDUpdates(rtdNotify.TopicID) = rtdNotify
                            End If

                        Case Messages.MessageType.RTDConnection
                            Dim rtdConnect As UpdateData = Nothing
                            If TryProcessConnection(poMsg, rtdConnect) Then
                                RTDUpdates(rtdConnect.TopicID) = rtdConnect
                            End If

                        Case Messages.MessageType.RTDSecurityType, Messages.MessageType.RTDSecurityOrder, Messages.MessageType.RTDSecurityFill,
                        Messages.MessageType.CustomPosition
                            MarketData.Message(poMsg)

                        Case Messages.MessageType.RTDSecurityPrice, Messages.MessageType.RTDSecurityProfile
                            MarketData.Message(poMsg)

                        Case Messages.MessageType.RTDAccountSecurityPosition, Messages.MessageType.RTDAccountSecurityWorkingOrder, Messages.MessageType.RTDAccountSecurityFill, Messages.MessageType.RTDAccountSecurityOrderRoute
                            AccountData.Message(poMsg)

                        Case Messages.MessageType.RTDAccountExpense
                            AccountData.Message(poMsg)

                    End Select
                Catch ex As Exception
                    ' A failing message is traced and the loop moves on to the next one, so one
                    ' bad message does not lose the rest of the batch.
                    Tracing.ErrorTrace($"RTDServerOnReceiveQueue Error: {ex.ToString()}")
                End Try

            Next

            ' Excel is notified only when something changed; it then calls RefreshData to collect
            ' the queued batches.
            If RTDUpdates.Count > 0 Then
                mqRTDDataToExcel.Enqueue(RTDUpdates)
                moRTDUpdate.UpdateNotify()
            End If
        End If

        ' Batches taking over a second are traced as warnings, and all others as info under the
        ' timing category.
        If tmr.StopMilliseconds() > 1000 Then
            Tracing.WarnTrace(String.Format("RTDServerOnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", tmr.ElapsedMilliseconds, iBatchIndex))
        ElseIf tmr.ElapsedMilliseconds > 1 Then
            Tracing.InfoTrace(String.Format("RTDServerOnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", tmr.ElapsedMilliseconds, iBatchIndex), "Timing")
        Else
            Tracing.InfoTrace(String.Format("RTDServerOnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", tmr.ElapsedMilliseconds, iBatchIndex), "Timing")
        End If
    End Sub

    ''' <summary>
    ''' Helper updates take the same path as local ones: they are queued, and then Excel is told to
    ''' refresh.
    ''' </summary>
    Private Sub moMarketData_TopicUpdate(sender As Object, e As TopicUpdateEventArgs) Handles moMarketData.TopicUpdate
        mqRTDDataToExcel.Enqueue(e.UpdateData)
        moRTDUpdate.UpdateNotify()
    End Sub

    Private Sub moAccountData_TopicUpdate(sender As Object, e As TopicUpdateEventArgs) Handles moAccountData.TopicUpdate
        mqRTDDataToExcel.Enqueue(e.UpdateData)
        moRTDUpdate.UpdateNotify()
    End Sub

    ' ====================================================================================================
    ' Settings
    ' ====================================================================================================

    Friend ReadOnly Property Settings() As Settings
        Get
            Return moSettings
        End Get
    End Property

    ' ====================================================================================================
    ' Miscellaneous
    ' ====================================================================================================

    Friend Function RemoteTime() As DateTime
        ' Returns the local clock time.
        Return Now()
    End Function

    ''' <summary>
    ''' Yields an update only when a Notifications topic is registered. Otherwise it returns False,
    ''' leaves data untouched, and the text is only traced.
    ''' </summary>
    Private Function TryProcessNotification(poMessage As Message, ByRef data As UpdateData) As Boolean
        Dim bSuccess As Boolean = False

        Dim msg As MsgRTDNotification = TryCast(poMessage, MsgRTDNotification)
        Dim oTopic As Topic = Nothing
        If msg IsNot Nothing Then
            If moTopicsByKey.TryGetValue("Notifications", oTopic) Then
                data = New UpdateData(oTopic.TopicID, msg.Text)
                bSuccess = True
            End If

        End If

        Tracing.InfoTrace(String.Format("Host::TryProcessNotification Important: {0} Notification: {1}", msg.Important, msg.Text), "T4RTDServer")

        Return bSuccess
    End Function

    ''' <summary>
    ''' Yields an update only when a Connection topic exists. ConnectionVerified is raised whether
    ''' or not one exists. The message is kept as the last status so that a topic added later can
    ''' replay it.
    ''' </summary>
    Private Function TryProcessConnection(poMessage As Message, ByRef data As UpdateData) As Boolean
        Dim bSuccess As Boolean = False

        Dim oTopic As Topic = Nothing
        Dim msgConnection As MsgRTDConnection = TryCast(poMessage, MsgRTDConnection)
        Dim ConnectionDetail As String = ""
        If msgConnection IsNot Nothing Then
            If moTopicsByKey.TryGetValue("Connection", oTopic) Then
                ConnectionDetail = msgConnection.ConnectionDetail
                data = New UpdateData(oTopic.TopicID, ConnectionDetail)
                bSuccess = True
            End If

            If msgConnection.Verified Then
                RaiseEvent ConnectionVerified()
            End If

            mmsgLastConnection = msgConnection
        End If

        Tracing.InfoTrace(String.Format("Host::TryProcessConnection Text={0}", ConnectionDetail), "T4RTDServer")

        Return bSuccess
    End Function

    '#########################################################################################################################################
    '
    '#########################################################################################################################################

    Public Function ServerStart(ByVal CallbackObject As Microsoft.Office.Interop.Excel.IRTDUpdateEvent) As Integer Implements Microsoft.Office.Interop.Excel.IRtdServer.ServerStart

        ' The return value of 1 tells Excel the server started.
        Tracing.InfoTrace("RTDServer::ServerStart")
        msLogPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\WELVANIX\RTD\Trace"

        ' Initialize Connection in seperate thread after delay
        Task.Delay(1000).ContinueWith(Sub(a)
                                          ' The connection is created on a thread-pool thread one
                                          ' second later. The Nothing check stops a repeated
                                          ' ServerStart from creating a second connection.
                                          If moConnection Is Nothing Then
                                              moConnection = New RTDConnection(mbConnectionLogs, msLogPath)
                                              moConnection.Start()
                                          End If
                                      End Sub)

        If moReceiveQueue Is Nothing Then
            Tracing.InfoTrace("RTDServer::ServerStart Creating Queue")
            ' The queue's thread calls OnReceiveQueue with the collected messages as a batch.
            moReceiveQueue = New EventQueueLockFreeThread("T4RTDServerReceive", AddressOf OnReceiveQueue)
        End If

        moRTDUpdate = CallbackObject
        Return 1
    End Function

    Public Function ConnectData(ByVal topicid As Integer, ByRef strings As System.Array, ByRef getnewvalues As Boolean) As Object Implements Microsoft.Office.Interop.Excel.IRtdServer.ConnectData
        ' Setting getnewvalues to True makes Excel use the value returned here.
        getnewvalues = True

        Try
            Dim oTopic As Topic = Nothing
            Dim oRTDData As UpdateData = Nothing
            ' The first handler that accepts the strings supplies the topic and its initial
            ' update. Strings that no handler accepts give an error text in the cell.
            If TryAddTopic(topicid, strings, oTopic, oRTDData) AndAlso oRTDData IsNot Nothing Then
                getnewvalues = True
                Return oRTDData
            End If

            Return "Error: Invalid Topic"

        Catch ex As Exception
            ' An exception is returned as text, so it shows in the cell instead of failing the COM
            ' call.
            Return "DALLEDEX RTD Error: " + ex.ToString()
        End Try
    End Function

    ' ====================================================================================================
    ' Topics
    ' ====================================================================================================

    Private Function TryAddTopic(topicid As Integer, strings As System.Array, ByRef topic As Topic, ByRef update As UpdateData) As Boolean
        Dim bSuccess As Boolean = False
        ' An empty or missing strings array adds nothing and returns False.
        If strings IsNot Nothing AndAlso strings.Length > 0 Then
            Dim oTopic As Topic = Nothing
            Dim oTopicUpdate As UpdateData = Nothing

            ' Select Case True tries MarketData, then AccountData, then general topics, and stops
            ' at the first that returns True. Strings accepted by MarketData therefore never reach
            ' AccountData.
            Select Case True
                Case MarketData.TryAddTopic(topicid, strings, oTopic, oTopicUpdate)
                    topic = oTopic
                    update = oTopicUpdate
                    bSuccess = True

                Case AccountData.TryAddTopic(topicid, strings, oTopic, oTopicUpdate)
                    topic = oTopic
                    update = oTopicUpdate
                    bSuccess = True

                Case TopicGeneral.TryCreateTopic(topicid, strings, oTopic)
                    If oTopic IsNot Nothing Then
                        ' General topics are stored under both keys so that RefreshData ids and
                        ' message handlers can each find them.
                        moTopicsByKey(oTopic.UniqueID) = oTopic
                        moTopicsByID(oTopic.TopicID) = oTopic
                    End If
                    topic = oTopic
                    bSuccess = True

                    ' The field picks the first value. ConnectionLogs also turns on connection
                    ' logging, Connection replays the last known status, and any other field shows
                    ' "--" until its first update.
                    Select Case oTopic.Field
                        Case "ConnectionLogs"
                            mbConnectionLogs = True
                            update = New UpdateData(oTopic.TopicID, msLogPath)

                        Case "TraceLogs"
                            update = New UpdateData(oTopic.TopicID, msLogPath)
                        Case "Connection"
                            If TryProcessConnection(mmsgLastConnection, oTopicUpdate) Then update = oTopicUpdate
                        Case Else
                            update = New UpdateData(oTopic.TopicID, "--")
                    End Select
            End Select
        End If

        Return bSuccess
    End Function

    Friend Function TryRemoveTopic(topicid As Integer) As Boolean
        Dim bSuccess As Boolean = False
        ' Removal tries the same order as adding, and the general dictionaries are checked last.
        ' An unknown id returns False.
        Select Case True
            Case MarketData.TryRemoveTopic(topicid)
                bSuccess = True

            Case AccountData.TryRemoveTopic(topicid)
                bSuccess = True

            Case Else
                Dim oTopic As Topic = Nothing
                If moTopicsByID.TryGetValue(topicid, oTopic) Then
                    moTopicsByKey.Remove(oTopic.UniqueID)
                    moTopicsByID.Remove(topicid)

                    bSuccess = True
                End If
        End Select

        Return bSuccess
    End Function

    Public Function SendMessage(ByVal message As Messages.Message) As Boolean
        ' moConnection is Nothing until the delayed task in ServerStart has run.
        Return moConnection.SendMessage(message)
    End Function

    Public Function RefreshData(ByRef TopicCount As Integer) As System.Array Implements Microsoft.Office.Interop.Excel.IRtdServer.RefreshData
        Dim iBatchIndex As Integer = 0

        Dim mRTDUpdates As New Dictionary(Of Integer, UpdateData)
        Dim dRTDUpdates As Dictionary(Of Integer, UpdateData) = Nothing
        ' Every queued batch is merged, and later batches overwrite earlier ones per topic. For
        ' example, {5:"x"} followed by {5:"y", 7:"z"} gives {5:"y", 7:"z"} and a TopicCount of 2.
        While mqRTDDataToExcel.TryDequeue(dRTDUpdates)
            For Each rtdupdate In dRTDUpdates.Values
                mRTDUpdates(rtdupdate.TopicID) = rtdupdate
            Next
        End While

        Dim oResult As System.Array = Nothing
        ' When nothing was queued, the result is Nothing and TopicCount keeps the value Excel
        ' passed in.
        If TryGetUpdateArray(mRTDUpdates, oResult) Then
            iBatchIndex = mRTDUpdates.Count
            TopicCount = iBatchIndex
        End If

        Tracing.InfoTrace("RTDServer::RefreshData TopicCount=" & iBatchIndex, "T4RTDServer")
        Return oResult
    End Function

    Public Sub DisconnectData(ByVal TopicID As Integer) Implements Microsoft.Office.Interop.Excel.IRtdServer.DisconnectData
        ' Excel calls this when no cell refers to the topic any longer.
        TryRemoveTopic(TopicID)

    End Sub

    Public Function Heartbeat() As Integer Implements Microsoft.Office.Interop.Excel.IRtdServer.Heartbeat
        ' Returning 1 tells Excel the server is still alive.
        Return 1
    End Function

    Public Sub ServerTerminate() Implements Microsoft.Office.Interop.Excel.IRtdServer.ServerTerminate
        ' The connection is stopped before the queue thread is joined, so it stops feeding the
        ' queue while the queue shuts down.
        If moConnection IsNot Nothing Then
            moConnection.Stop()
            moConnection.Dispose()
        End If

        If moReceiveQueue IsNot Nothing Then
            moReceiveQueue.JoinAndDispose()
        End If

        moRTDUpdate = Nothing
    End Sub

    ' ====================================================================================================
    ' Utilities
    ' ====================================================================================================

    Private Function TryGetUpdateArray(rtddatalist As Dictionary(Of Integer, UpdateData), ByRef updates As Array) As Boolean
        ' Builds the two-row array Excel expects: row 0 holds topic ids and row 1 holds values,
        ' one column per topic. Two topics give an Object(1, 1) array. An empty input returns
        ' False and leaves updates untouched.
        Dim bSuccess As Boolean = False
        If rtddatalist IsNot Nothing AndAlso rtddatalist.Count > 0 Then
            Dim oResult(1, rtddatalist.Count - 1) As Object
            Dim Index As Integer
            For Each rtddata In rtddatalist.Values
                oResult(0, Index) = rtddata.TopicID
                oResult(1, Index) = rtddata.Value
                Index += 1
            Next


            updates = oResult
            bSuccess = True
        End If

        Return bSuccess
    End Function
    Private Function TryGetUpdateArray(rtddata As UpdateData, ByRef update As Object) As Boolean
        ' The single-update form builds the same layout with only one column.
        Dim bSuccess As Boolean = False
        If rtddata IsNot Nothing Then
            Dim oResult(1, 0) As Object

            oResult(0, 0) = rtddata.TopicID
            oResult(1, 0) = rtddata.Value
            update = oResult
            bSuccess = True
        End If

        Return bSuccess
    End Function

    ' ====================================================================================================
    ' Connection Events
    ' ====================================================================================================

    Private Sub moConnection_Disconnected(psReason As String) Handles moConnection.Disconnected
        Tracing.ErrorTrace("RTDServer::moConnection_Disconnected: " & psReason)
        ' The status records that the connection is not verified and includes the reason. It is
        ' stored for later replay and is queued only when a Connection topic exists and the queue
        ' has been created.
        Dim connectionMsg As MsgRTDConnection = New MsgRTDConnection("T4ToServer", False, "RTD Disconnected from DALLEDEX " + moConnection.LastServerType.ToString() + " - " + psReason, "")
        mmsgLastConnection = connectionMsg
        If moTopicsByKey.ContainsKey("Connection") Then
            If moReceiveQueue IsNot Nothing Then
                moReceiveQueue.Enqueue(mmsgLastConnection)
            End If
        End If

        RaiseEvent Disconnected(psReason)
    End Sub

    Private Sub moConnection_Connected() Handles moConnection.Connected
        Tracing.InfoTrace("RTDServer::moConnection_Connected: Connection Established")

        ' The fingerprint token is sent for verification. The status then reads "verifying" until
        ' a verified connection message arrives and raises ConnectionVerified.
        Dim token = FingerPrint.FingerPrint()
        SendMessage(New Messages.MsgRTDConnection("Fingerprint", False, "RTD Security Token Verification", token))

        mmsgLastConnection = New MsgRTDConnection("T4ToServer")
        mmsgLastConnection.ConnectionDetail = "RTD Connected to DALLEDEX " & moConnection.LastServerType.ToString() + " - Verifying Security Token..."

        If moTopicsByKey.ContainsKey("Connection") Then
            If moReceiveQueue IsNot Nothing Then
                moReceiveQueue.Enqueue(mmsgLastConnection)
            End If
        End If

    End Sub

    Private Sub moConnection_ConnectionFailed(psReason As String) Handles moConnection.ConnectionFailed
        Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: " & psReason)
        ' Follows the same pattern as the disconnect handler: the failure text becomes the last
        ' status and is queued only for an existing Connection topic.
        mmsgLastConnection = New MsgRTDConnection("T4ToServer", False, "RTD Connection to DALLEDEX " + moConnection.LastServerType.ToString() + " - Failed  " + psReason, "")

        If moTopicsByKey.ContainsKey("Connection") Then
            If moReceiveQueue IsNot Nothing Then
                moReceiveQueue.Enqueue(mmsgLastConnection)
            End If
        End If

        Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: Enqueue ConnectionFailed")
    End Sub


    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Reads as False until the delayed task in ServerStart has created the connection.
            If moConnection IsNot Nothing Then
                If moConnection.IsConnected Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' The pricevolume text picks the conversion. An unrecognised name sets rtdprice to Nothing and
    ''' returns False, and a null price leaves rtdprice untouched and returns False.
    ''' </summary>
    Friend Shared Function TryGetPrice(price As Price?, market As Market, pricevolume As String, ByRef rtdprice As Object) As Boolean
        Dim bSuccess As Boolean = False
        If price IsNot Nothing Then
            Select Case pricevolume
                Case "Decimal"
                    rtdprice = CType(price, Price).DecimalValue
                    bSuccess = True

                Case "RealDecimal"
                    rtdprice = CType(price, Price).ToRealDecimal(market)
                    bSuccess = True

                Case "ClearingDecimal"
                    rtdprice = CType(price, Price).ToClearingDecimal(market)
                    bSuccess = True

                Case "PriceFormatAndDecimal"
                    rtdprice = Price.ToDisplay(market, price, 9, PriceDisplayMode.Clearing)
                    bSuccess = True

                Case "PriceFormatAndRealDecimal"
                    rtdprice = Price.ToDisplay(market, price, 9, PriceDisplayMode.RealDecimal)
                    bSuccess = True

                Case "PriceFormatAndClearingDecimal"
                    rtdprice = Price.ToDisplay(market, price, 9, PriceDisplayMode.ClearingDecimal)
                    bSuccess = True

                Case Else
                    rtdprice = Nothing

            End Select

        End If

        Return bSuccess
    End Function


End Class
