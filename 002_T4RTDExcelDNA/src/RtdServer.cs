/*
 * Serves the workbook's RTD topics from one RTDConnection that starts a second after ServerStart.
 * ConnectData offers each topic's strings to MarketData, then AccountData, then the general
 * topics, and records every accepted topic in moAllTopics. Messages from the link go through a
 * receive queue and are handled in batches under moLock. Connection and notification messages
 * become cell updates here; market and account messages go to their handlers, which report back
 * through TopicUpdate. Connection events become MsgRTDConnection states queued on the same path,
 * and the last state is cached for Connection cells made later. The link counts as usable only
 * after the front-end answers the security token with a verified connection message.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using DALLEDEX;
using DALLEDEX.Messages;
using ExcelDna.Integration.Rtd;

namespace T4RTDExcelDNA;

/// <summary>
/// The RTD server behind every worksheet function: it links to the front-end's RTD server, sends
/// the security token, turns each topic into requests through MarketData and AccountData, and
/// pushes the answers into the cells.
/// </summary>
[ComVisible(true), ProgId("T4RTDExcelDNA.RtdServer")]
public class RtdServer : ExcelRtdServer
{
    public delegate void DisconnectedEventHandler(string reason);

    public event EventHandler ConnectionVerified;
    public event DisconnectedEventHandler Disconnected;

    /// <summary>
    /// Returned to the cell when no handler accepts the topic strings.
    /// </summary>
    private const string INVALIDTOPIC = "Error: Invalid Topic";

    private readonly object moLock = new();
    private RTDConnection moConnection;
    /// <summary>
    /// Counts messages found older than 30 seconds. The first five each trigger a reconnect; later
    /// ones post a backlog notification.
    /// </summary>
    private long mlRTDMessageBacklogFailedCount = 0;
    /// <summary>
    /// General topics by UniqueID. TryProcessConnection, TryProcessNotification and
    /// QueueConnectionState look cells up here under the keys "Connection" and "Notifications".
    /// </summary>
    private readonly Dictionary<string, T4RTDExcelDNA.Topic> moTopicsByKey = new();
    /// <summary>
    /// General topics by Excel topic id, used by TryRemoveTopic.
    /// </summary>
    private readonly Dictionary<int, T4RTDExcelDNA.Topic> moTopicsByID = new();
    /// <summary>
    /// Every accepted topic, market and account ones included, by Excel topic id. ApplyUpdates
    /// reaches cells only through this map.
    /// </summary>
    private readonly Dictionary<int, T4RTDExcelDNA.Topic> moAllTopics = new();
    private EventQueue moReceiveQueue;
    private readonly MarketData moMarketData;
    private readonly AccountData moAccountData;
    /// <summary>
    /// The last connection state. A Connection cell created later shows it at once.
    /// </summary>
    private MsgRTDConnection mmsgLastConnection;
    /// <summary>
    /// Read only when the RTDConnection is created. Once a ConnectionLogs cell sets it, nothing
    /// shown clears it.
    /// </summary>
    private bool mbConnectionLogs = false;
    /// <summary>
    /// Set by a verified connection message from the server and cleared on disconnect; required by
    /// IsConnected.
    /// </summary>
    private bool mbVerified = false;
    private string msLogPath = "";

    public RtdServer()
    {
        // The initial state, shown by Connection cells created before any connection event.
        mmsgLastConnection = new MsgRTDConnection("T4ToServer");
        moMarketData = new MarketData(this);
        moAccountData = new AccountData(this);
        moMarketData.TopicUpdate += OnTopicUpdate;
        moAccountData.TopicUpdate += OnTopicUpdate;
    }

    internal MarketData MarketData => moMarketData;

    internal AccountData AccountData => moAccountData;

    /// <summary>True while the link is up and the front-end has accepted the security token.</summary>
    public bool IsConnected
    {
        get { return moConnection != null && moConnection.IsConnected && mbVerified; }
    }

    public bool SendMessage(Message message)
    {
        RTDConnection loConnection = moConnection;
        return loConnection != null && loConnection.SendMessage(message);
    }

    // ====================================================================================================
    // Excel calls
    // ====================================================================================================

    protected override bool ServerStart()
    {
        Tracing.InfoTrace("RTDServer::ServerStart");
        // The folder that the ConnectionLogs and TraceLogs cells display and that is passed to the
        // connection when logging is on.
        msLogPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WELVANIX", "RTD", "Trace");

        // The connection starts a second later on another thread, so topics of the opening sheet
        // (ConnectionLogs among them) are known first.
        Task.Delay(1000).ContinueWith(a =>
        {
            lock (moLock)
            {
                // The null check keeps a repeated ServerStart from creating a second connection.
                if (moConnection == null)
                {
                    moConnection = new RTDConnection(mbConnectionLogs, msLogPath);
                    moConnection.Message += moConnection_Message;
                    moConnection.Connected += moConnection_Connected;
                    moConnection.Disconnected += moConnection_Disconnected;
                    moConnection.ConnectionFailed += moConnection_ConnectionFailed;
                    moConnection.Start();
                }
            }
        });

        if (moReceiveQueue == null)
        {
            Tracing.InfoTrace("RTDServer::ServerStart Creating Queue");
            // OnReceiveQueue is handed each batch of queued messages as an ICollection.
            moReceiveQueue = new EventQueueLockFreeThread("T4RTDServerReceive", OnReceiveQueue);
        }

        return true;
    }

    protected override object ConnectData(Topic topic, IList<string> topicInfo, ref bool newValues)
    {
        // The value returned below becomes the cell's first value.
        newValues = true;
        try
        {
            lock (moLock)
            {
                if (TryAddTopic(topic, topicInfo.ToArray(), out T4RTDExcelDNA.Topic oTopic, out UpdateData oUpdate))
                {
                    // Recorded whichever handler accepted the topic, so ApplyUpdates can reach it.
                    moAllTopics[topic.TopicId] = oTopic;
                    // Shows "--" until a first value arrives.
                    return oUpdate != null ? oUpdate.Value : "--";
                }
            }

            return INVALIDTOPIC;
        }
        catch (Exception ex)
        {
            // The exception text is shown in the cell rather than thrown to Excel.
            return "T4RTDExcelDNA RTD Error: " + ex.ToString();
        }
    }

    protected override void DisconnectData(Topic topic)
    {
        lock (moLock)
        {
            // Removed from the shared map first, then from whichever handler owns it, in the same
            // order as TryAddTopic.
            moAllTopics.Remove(topic.TopicId);
            TryRemoveTopic(topic.TopicId);
        }
    }

    protected override int Heartbeat()
    {
        // A positive heartbeat tells Excel the server is alive.
        return 1;
    }

    protected override void ServerTerminate()
    {
        // The connection stops before the queue drains, so nothing new is queued meanwhile.
        lock (moLock)
        {
            if (moConnection != null)
            {
                moConnection.Stop();
                moConnection.Dispose();
            }
        }

        moReceiveQueue?.JoinAndDispose();
        // Releases the market data handler after the queue is done with it.
        moMarketData.Dispose();
    }

    // ====================================================================================================
    // Topics
    // ====================================================================================================

    private bool TryAddTopic(ExcelRtdServer.Topic excelTopic, string[] strings, out T4RTDExcelDNA.Topic topic, out UpdateData update)
    {
        topic = null;
        update = null;
        // Empty strings are refused, and ConnectData then returns INVALIDTOPIC.
        if (strings == null || strings.Length == 0) return false;

        // Market data, then account data, then the general topics: the first that accepts the
        // strings claims the topic.
        if (moMarketData.TryAddTopic(excelTopic, strings, out topic)) return true;
        if (moAccountData.TryAddTopic(excelTopic, strings, out topic)) return true;
        if (TopicGeneral.TryCreateTopic(excelTopic, strings, out topic))
        {
            // General topics go into both maps: by key for the lookups by field, and by id for
            // removal.
            moTopicsByKey[topic.UniqueID] = topic;
            moTopicsByID[topic.TopicID] = topic;

            switch (topic.Field)
            {
                case "ConnectionLogs":
                    // Read only when the connection is made, a second after ServerStart.
                    mbConnectionLogs = true;
                    update = new UpdateData(topic.TopicID, msLogPath);
                    break;
                case "TraceLogs":
                    update = new UpdateData(topic.TopicID, msLogPath);
                    break;
                case "Connection":
                    // A new Connection cell shows the last known state at once.
                    if (TryProcessConnection(mmsgLastConnection, false, out UpdateData connection)) update = connection;
                    break;
                default:
                    update = new UpdateData(topic.TopicID, "--");
                    break;
            }

            return true;
        }

        return false;
    }

    private bool TryRemoveTopic(int topicid)
    {
        if (moMarketData.TryRemoveTopic(topicid)) return true;
        if (moAccountData.TryRemoveTopic(topicid)) return true;

        if (moTopicsByID.TryGetValue(topicid, out T4RTDExcelDNA.Topic oTopic))
        {
            moTopicsByKey.Remove(oTopic.UniqueID);
            moTopicsByID.Remove(topicid);
            return true;
        }

        return false;
    }

    private void OnTopicUpdate(object sender, TopicUpdateEventArgs e)
    {
        lock (moLock)
        {
            ApplyUpdates(e.UpdateData);
        }
    }

    /// <summary>
    /// Updates whose topic id is no longer in moAllTopics belong to removed cells and are skipped.
    /// </summary>
    private void ApplyUpdates(Dictionary<int, UpdateData> updates)
    {
        foreach (UpdateData loUpdate in updates.Values)
        {
            if (moAllTopics.TryGetValue(loUpdate.TopicID, out T4RTDExcelDNA.Topic oTopic))
            {
                oTopic.RaiseNewValue(loUpdate);
            }
        }
    }

    // ====================================================================================================
    // Message dispatching: messages are queued and handled in batches on the queue thread.
    // ====================================================================================================

    private void moConnection_Message(Message poMsg)
    {
        if (moReceiveQueue == null)
        {
            // Before the queue exists, messages are handled at once on the calling thread.
            OnReceiveQueue(new[] { poMsg });
        }
        else
        {
            moReceiveQueue.Enqueue(poMsg);
        }
    }

    private void OnReceiveQueue(ICollection poMsgs)
    {
        PerformanceTimer tmr = new(true);
        int iBatchIndex = 0;
        if (poMsgs.Count == 0) return;

        lock (moLock)
        {
            // Keyed by topic id, so when a batch carries several connection or notification
            // updates for one cell, only the last reaches Excel.
            Dictionary<int, UpdateData> RTDUpdates = new();
            foreach (Message poMsg in poMsgs)
            {
                try
                {
                    iBatchIndex += 1;
                    // Example: a message 1500 ms old is only traced as a warning. One 31000 ms old
                    // stops the batch.
                    double dMessageAge = (double)poMsg.TagAge;
                    // Past 30 seconds the backlog is stale: the first five times the link is made
                    // again, after that the Notifications cell reports it.
                    if (dMessageAge > 30000)
                    {
                        Tracing.ErrorTrace(string.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.", poMsg.MessageType, dMessageAge, iBatchIndex));
                        mlRTDMessageBacklogFailedCount += 1;
                        // Example: stale messages one to five each call FailAndRetry; from the
                        // sixth on, a notification is posted instead.
                        if (mlRTDMessageBacklogFailedCount > 5)
                        {
                            MsgNotification omsgNotify = new();
                            omsgNotify.Text = "RTDServer::OnReceiveQueue Message backlog.";
                            if (TryProcessNotification(omsgNotify.Text, out UpdateData rtdNotify))
                            {
                                RTDUpdates[rtdNotify.TopicID] = rtdNotify;
                            }
                        }
                        else
                        {
                            moConnection?.FailAndRetry();
                        }

                        // Leaves the loop, so the rest of the batch is dropped. Updates collected
                        // so far are still applied below.
                        break;
                    }
                    else if (dMessageAge > 1000)
                    {
                        Tracing.WarnTrace(string.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", poMsg.MessageType, dMessageAge, iBatchIndex));
                    }

                    switch (poMsg.MessageType)
                    {
                        case MessageType.RTDNotification:
                            if (poMsg is MsgRTDNotification loNotification && TryProcessNotification(loNotification.Text, out UpdateData rtdNotify))
                            {
                                RTDUpdates[rtdNotify.TopicID] = rtdNotify;
                            }
                            break;

                        case MessageType.Connection:
                            // States queued by QueueConnectionState also arrive here. A message
                            // that is not a MsgRTDConnection becomes null, and
                            // TryProcessConnection returns false.
                            if (TryProcessConnection(poMsg as MsgRTDConnection, true, out UpdateData rtdConnect))
                            {
                                RTDUpdates[rtdConnect.TopicID] = rtdConnect;
                            }
                            break;

                        case MessageType.RTDMarketDetails:
                        case MessageType.RTDMarketDetails2:
                        case MessageType.RTDMarketDetailsResponse:
                        case MessageType.RTDMarketDepth:
                        case MessageType.RTDMarketIdent:
                        case MessageType.RTDMarketSettlement:
                        case MessageType.RTDMarketHighLow:
                        case MessageType.RTDExchangeList:
                        case MessageType.RTDContractList:
                        case MessageType.RTDMarketList:
                            // If MarketData raises TopicUpdate within this call, OnTopicUpdate
                            // re-enters moLock on the same thread, which Monitor allows. The same
                            // holds for AccountData below.
                            moMarketData.Message(poMsg);
                            break;

                        case MessageType.rtdAccountDetails:
                        case MessageType.rtdAccountDetailsResponse:
                        case MessageType.rtdAccountUpdate:
                        case MessageType.rtdAccountNotify:
                        case MessageType.rtdPositionUpdate:
                            moAccountData.Message(poMsg);
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // The catch is per message, so one bad message does not drop the rest of the
                    // batch.
                    Tracing.ErrorTrace($"RTDServerOnReceiveQueue Error: {ex}");
                }
            }

            ApplyUpdates(RTDUpdates);
        }

        if (tmr.StopMilliseconds() > 1000)
        {
            Tracing.WarnTrace(string.Format("RTDServerOnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", tmr.ElapsedMilliseconds, iBatchIndex));
        }
    }

    private bool TryProcessNotification(string text, out UpdateData data)
    {
        data = null;
        // The notification is still traced when there is no Notifications cell; only the return
        // value shows whether a cell update was made.
        if (moTopicsByKey.TryGetValue("Notifications", out T4RTDExcelDNA.Topic oTopic))
        {
            data = new UpdateData(oTopic.TopicID, text);
        }

        Tracing.InfoTrace("Host::TryProcessNotification Notification: {0}", text);
        return data != null;
    }

    /// <summary>
    /// Shows the connection state in the Connection cell; a message from the front-end that says
    /// the token was accepted raises ConnectionVerified.
    /// </summary>
    private bool TryProcessConnection(MsgRTDConnection msgConnection, bool fromServer, out UpdateData data)
    {
        data = null;
        if (msgConnection == null) return false;

        if (moTopicsByKey.TryGetValue("Connection", out T4RTDExcelDNA.Topic oTopic))
        {
            data = new UpdateData(oTopic.TopicID, msgConnection.ConnectionDetail);
        }

        // Cached even when no Connection cell exists, for cells made later.
        mmsgLastConnection = msgConnection;

        // Only messages from the server can verify, so local states and the cached state never
        // raise ConnectionVerified.
        if (fromServer && msgConnection.Verified)
        {
            mbVerified = true;
            ConnectionVerified?.Invoke(this, EventArgs.Empty);
        }

        Tracing.InfoTrace("Host::TryProcessConnection Text={0}", msgConnection.ConnectionDetail);
        return data != null;
    }

    // ====================================================================================================
    // Connection events
    // ====================================================================================================

    private void moConnection_Connected()
    {
        Tracing.InfoTrace("RTDServer::moConnection_Connected: Connection Established");

        // The token goes out at once; ConnectionVerified follows when the front-end accepts it.
        string token = FingerPrint.FingerPrint();
        // mbVerified stays false until the front-end's verified reply is processed in
        // OnReceiveQueue.
        SendMessage(new MsgRTDConnection("Fingerprint", false, "RTD Security Token Verification", token));

        MsgRTDConnection loMsg = new("T4ToServer");
        loMsg.ConnectionDetail = "RTD Connected to DALLEDEX " + moConnection.LastServerType + " - Verifying Security Token...";
        QueueConnectionState(loMsg);
    }

    private void moConnection_Disconnected(string psReason)
    {
        Tracing.ErrorTrace("RTDServer::moConnection_Disconnected: " + psReason);
        // IsConnected turns false here and stays false until a new verification arrives.
        mbVerified = false;
        QueueConnectionState(new MsgRTDConnection("T4ToServer", false, "RTD Disconnected from DALLEDEX " + moConnection.LastServerType + " - " + psReason, ""));

        lock (moLock)
        {
            // Subscribers run while moLock is held.
            Disconnected?.Invoke(psReason);
        }
    }

    private void moConnection_ConnectionFailed(string psReason)
    {
        Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: " + psReason);
        QueueConnectionState(new MsgRTDConnection("T4ToServer", false, "RTD Connection to DALLEDEX " + moConnection.LastServerType + " - Failed  " + psReason, ""));
    }

    /// <summary>
    /// Keeps the state for Connection cells made later and, when one exists, queues it for them.
    /// </summary>
    private void QueueConnectionState(MsgRTDConnection msg)
    {
        lock (moLock)
        {
            mmsgLastConnection = msg;
            // Without a Connection cell, the state is only cached. With one, it goes through the
            // receive queue and is shown by the batch handling like a server message.
            if (moTopicsByKey.ContainsKey("Connection"))
            {
                moReceiveQueue?.Enqueue(msg);
            }
        }
    }

    /// <summary>
    /// The price in the form the cell asked for; false when there is no price or the form is
    /// unknown.
    /// </summary>
    internal static bool TryGetPrice(Price? price, Market market, string pricevolume, out object rtdprice)
    {
        // Returns false with rtdprice null when price is null or pricevolume names none of the
        // forms below.
        bool bSuccess = false;
        rtdprice = null;
        if (price != null)
        {
            switch (pricevolume)
            {
                case "Decimal":
                    rtdprice = price.Value.DecimalValue;
                    bSuccess = true;
                    break;
                case "RealDecimal":
                    rtdprice = price.Value.ToRealDecimal(market);
                    bSuccess = true;
                    break;
                case "ClearingDecimal":
                    rtdprice = price.Value.ToClearingDecimal(market);
                    bSuccess = true;
                    break;
                case "PriceFormatAndDecimal":
                    rtdprice = Price.ToDisplay(market, price, 9, PriceDisplayMode.Clearing);
                    bSuccess = true;
                    break;
                case "PriceFormatAndRealDecimal":
                    rtdprice = Price.ToDisplay(market, price, 9, PriceDisplayMode.RealDecimal);
                    bSuccess = true;
                    break;
                case "PriceFormatAndClearingDecimal":
                    rtdprice = Price.ToDisplay(market, price, 9, PriceDisplayMode.ClearingDecimal);
                    bSuccess = true;
                    break;
            }
        }

        return bSuccess;
    }
}
