/*
 * Keeps one socket link to a local RTD server and tries the server types in ServerTypes in turn
 * until one answers. Start opens the first link. A failed connect, a dropped link or FailAndRetry
 * detaches the current Connection, and ScheduleNext arms a one-shot timer that opens the next
 * type, waiting RetryDelay between full rounds. moLock guards the current connection, the type
 * index and the started flag. The handlers act only on events from the current connection, so
 * events of a closed or replaced link are ignored. The Message, Connected, Disconnected and
 * ConnectionFailed events pass the current link's events on to the owner.
 */
using System;
using System.Collections;
using DALLEDEX.Connections;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA;

/// <summary>
/// The front-end server types; the front-end's RTD server listens on port 111NN, NN being its
/// server type as two digits.
/// </summary>
public enum RTDServerType
{
    Unknown = 0,
    Live = 1,
    Simulator = 2,
    Test = 3,
    Mirror = 4,
    LiveSim = 5,
    Paper = 6,
    ApiTest = 7,
    ApiSimulation = 8,
    Hub = 9,
}

/// <summary>
/// The link to the front-end's RTD server: a socket connection to 127.0.0.1:111NN that tries one
/// server type after another until a front-end answers, and starts over when the link drops.
/// </summary>
internal class RTDConnection : IDisposable
{
    /// <summary>The server types tried, in this order.</summary>
    public static RTDServerType[] ServerTypes =
    {
        RTDServerType.Live, RTDServerType.Simulator, RTDServerType.Test, RTDServerType.Mirror,
        RTDServerType.LiveSim, RTDServerType.Paper, RTDServerType.ApiTest, RTDServerType.ApiSimulation, RTDServerType.Hub,
    };

    /// <summary>
    /// Host of every link; ConnectNext builds the port from the server type.
    /// </summary>
    public static string HostName = "127.0.0.1";

    /// <summary>Wait before a new round over the server types, once every one has failed.</summary>
    public static int RetryDelay = 5000;

    public event Action<Message> Message;
    public event Action Connected;
    public event Action<string> Disconnected;
    public event Action<string> ConnectionFailed;

    /// <summary>
    /// Guards moConnection, miServerTypeIndex, mbStarted, moRetryTimer and moFailed against callers
    /// and the retry timer's callback.
    /// </summary>
    private readonly object moLock = new();
    private readonly bool mbConnectionLogs;
    private readonly string msLogPath;
    private Connection moConnection;
    /// <summary>
    /// Index into ServerTypes of the type tried last. Starting at -1 makes the first ConnectNext
    /// pick index 0, Live.
    /// </summary>
    private int miServerTypeIndex = -1;
    private bool mbStarted;
    private System.Threading.Timer moRetryTimer;
    /// <summary>
    /// A connection detached by Retry. It is kept until the retry timer fires and disposes it,
    /// rather than disposed inside its own event handler.
    /// </summary>
    private Connection moFailed;

    public RTDConnection(bool connectionLogs, string logPath)
    {
        mbConnectionLogs = connectionLogs;
        msLogPath = logPath;
    }

    public RTDServerType LastServerType { get; private set; } = RTDServerType.Unknown;

    public bool IsConnected
    {
        get
        {
            // The field is read once, so a concurrent CloseConnection that sets it to null cannot
            // slip in between the null test and the IsConnected call.
            Connection loConnection = moConnection;
            return loConnection != null && loConnection.IsConnected;
        }
    }

    public void Start()
    {
        lock (moLock)
        {
            mbStarted = true;
            ConnectNext();
        }
    }

    public void Stop()
    {
        lock (moLock)
        {
            mbStarted = false;
            moRetryTimer?.Dispose();
            moRetryTimer = null;
            CloseConnection();
        }
    }

    public bool SendMessage(Message message)
    {
        // Uses the same single read as IsConnected. The result is false when there is no link, the
        // link is down, or the send fails.
        Connection loConnection = moConnection;
        return loConnection != null && loConnection.IsConnected && loConnection.SendMessage(message);
    }

    /// <summary>Drops the link; it is made again from the next server type.</summary>
    public void FailAndRetry()
    {
        // Disconnect runs outside the lock. If this connection's Disconnected event has already
        // gone through Retry, moConnection no longer matches and nothing is scheduled twice. After
        // Stop, mbStarted is false and nothing is scheduled.
        Connection loConnection = moConnection;
        loConnection?.Disconnect();
        lock (moLock)
        {
            if (mbStarted && ReferenceEquals(loConnection, moConnection))
            {
                CloseConnection();
                ScheduleNext();
            }
        }
    }

    private void ConnectNext()
    {
        // Closes the current link first, so at most one Connection is held, even when Start is
        // called on a running instance.
        CloseConnection();
        if (!mbStarted || ServerTypes.Length == 0) return;

        // Example with nine types: after Hub at index 8, (8 + 1) % 9 gives 0 and the round
        // restarts at Live.
        miServerTypeIndex = (miServerTypeIndex + 1) % ServerTypes.Length;
        LastServerType = ServerTypes[miServerTypeIndex];

        Hashtable loConfig = new()
        {
            { "Type", "SocketConnection" },
            { "HostAddress", string.Format("{0}:111{1:00}", HostName, (int)LastServerType) },
            { "Timer", "5000" },
            { "MaxPendingHeartbeats", "3" },
        };
        // The logging options are added only when the instance was constructed with connectionLogs
        // true.
        if (mbConnectionLogs)
        {
            loConfig.Add("Log", "True");
            loConfig.Add("LogPath", msLogPath);
        }

        Connection loConnection = Connection.CreateConnection(loConfig);
        loConnection.Name = "T4RTDConnection";
        loConnection.Message += OnMessage;
        loConnection.Connected += OnConnected;
        loConnection.Disconnected += OnDisconnected;
        loConnection.ConnectFailed += OnConnectFailed;
        loConnection.ReadyForMessages = true;
        // Stored before Connect, so Retry's ReferenceEquals check matches events raised by this
        // attempt.
        moConnection = loConnection;
        Tracing.InfoTrace("RTDConnection::ConnectNext " + loConfig["HostAddress"]);
        loConnection.Connect();
    }

    /// <summary>The next server type at once, or after RetryDelay when a round is complete.</summary>
    private void ScheduleNext()
    {
        // Example: a failure at index 0 (Live) reconnects at once. A failure at index 8 (Hub), the
        // last, waits RetryDelay (5000 ms by default) before wrapping to Live.
        int liDelay = miServerTypeIndex == ServerTypes.Length - 1 ? RetryDelay : 0;
        // Only one retry is pending at a time; a new schedule replaces the previous timer.
        moRetryTimer?.Dispose();
        moRetryTimer = new System.Threading.Timer(_ =>
        {
            lock (moLock)
            {
                moFailed?.Dispose();
                moFailed = null;
                // Does nothing if Stop ran meanwhile or a link has already been made again.
                if (mbStarted && moConnection == null) ConnectNext();
            }
        }, null, liDelay, System.Threading.Timeout.Infinite);
    }

    private void CloseConnection()
    {
        Connection loConnection = moConnection;
        // Cleared first, and the handlers are removed before Disconnect. The deliberate close
        // therefore raises none of this class's events, and Retry finds no current link to match.
        moConnection = null;
        if (loConnection != null)
        {
            loConnection.Message -= OnMessage;
            loConnection.Connected -= OnConnected;
            loConnection.Disconnected -= OnDisconnected;
            loConnection.ConnectFailed -= OnConnectFailed;
            loConnection.Disconnect();
            loConnection.Dispose();
        }
    }

    private void OnMessage(Connection poConnection, Message poMessage)
    {
        Message?.Invoke(poMessage);
    }

    private void OnConnected(Connection poConnection)
    {
        Connected?.Invoke();
    }

    private void OnDisconnected(Connection poConnection, string psReason, ref bool pbRetry)
    {
        // Clearing pbRetry leaves reconnecting to Retry, which moves on to the next server type.
        pbRetry = false;
        Disconnected?.Invoke(psReason);
        Retry(poConnection);
    }

    private void OnConnectFailed(Connection poConnection, string psReason, ref bool pbRetry)
    {
        pbRetry = false;
        ConnectionFailed?.Invoke(psReason);
        Retry(poConnection);
    }

    private void Retry(Connection poConnection)
    {
        lock (moLock)
        {
            // Only the current link of a started instance is retried; events from a closed or
            // replaced link are dropped.
            if (mbStarted && ReferenceEquals(poConnection, moConnection))
            {
                moConnection = null;
                poConnection.Message -= OnMessage;
                poConnection.Connected -= OnConnected;
                poConnection.Disconnected -= OnDisconnected;
                poConnection.ConnectFailed -= OnConnectFailed;
                // Not disposed here; the timer callback set up by ScheduleNext disposes it.
                moFailed = poConnection;
                ScheduleNext();
            }
        }
    }

    public void Dispose()
    {
        Stop();
    }
}
