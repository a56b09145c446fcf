// Stand-in for NDde (not served here; Windows DDE is absent under Mono). It gives what 019's DDE.vb uses:
// NDde.Server.DdeServer (constructor(service), Register, Unregister, Disconnect, Dispose, Advise(topic, item),
// the overridable OnBeforeConnect / OnAfterConnect / OnDisconnect / OnStartAdvise / OnStopAdvise / OnRequest /
// OnAdvise, nested RequestResult) and DdeConversation. Services are registered in a process-wide registry;
// NDde.Client.DdeClient connects a conversation to a registered service, requests items and runs advise loops.
using System;
using System.Collections.Generic;

namespace NDde
{
    /// <summary>A DDE operation that failed (no such service, conversation refused, request not served).</summary>
    public class DdeException : Exception
    {
        public DdeException(string message) : base(message) { }
    }

    /// <summary>Registered services by name (case-insensitive, as DDE service names are).</summary>
    internal static class DdeRegistry
    {
        internal static readonly object Sync = new object();
        /// <summary>
        /// Services live in this one process only and are found by direct lookup, unlike Windows
        /// DDE, where a registered service is visible to clients in other processes.
        /// </summary>
        internal static readonly Dictionary<string, Server.DdeServer> Services =
            new Dictionary<string, Server.DdeServer>(StringComparer.OrdinalIgnoreCase);
    }
}

namespace NDde.Server
{
    /// <summary>One client's conversation with a server on one topic.</summary>
    public sealed class DdeConversation
    {
        private static int _nextHandle;

        internal DdeConversation(string service, string topic, Client.DdeClient client)
        {
            Service = service;
            Topic = topic;
            Client = client;
            // Handle here is just a process-wide counter starting at 1, not a conversation handle
            // issued by the Windows DDE library as in NDde.
            Handle = (IntPtr)System.Threading.Interlocked.Increment(ref _nextHandle);
        }

        public string Service { get; private set; }
        public string Topic { get; private set; }
        public IntPtr Handle { get; private set; }
        public object Tag { get; set; }

        internal Client.DdeClient Client { get; private set; }
        /// <summary>Advise loops of this conversation: item -> clipboard format.</summary>
        internal readonly Dictionary<string, int> AdviseItems = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>A DDE server for one service name; subclasses answer connects, requests and advise loops.</summary>
    public abstract class DdeServer : IDisposable
    {
        private readonly List<DdeConversation> _conversations = new List<DdeConversation>();

        protected DdeServer(string service)
        {
            if (string.IsNullOrEmpty(service)) throw new ArgumentNullException("service");
            Service = service;
        }

        public string Service { get; private set; }
        public bool IsRegistered { get; private set; }

        /// <summary>Makes the service visible to clients.</summary>
        public virtual void Register()
        {
            lock (DdeRegistry.Sync)
            {
                if (IsRegistered) throw new InvalidOperationException("The server is already registered.");
                if (DdeRegistry.Services.ContainsKey(Service))
                    throw new DdeException("The service " + Service + " is already registered.");
                DdeRegistry.Services.Add(Service, this);
                IsRegistered = true;
            }
        }

        /// <summary>Hides the service; open conversations are ended.</summary>
        public virtual void Unregister()
        {
            Disconnect();
            lock (DdeRegistry.Sync)
            {
                if (IsRegistered) DdeRegistry.Services.Remove(Service);
                IsRegistered = false;
            }
        }

        /// <summary>Ends every open conversation.</summary>
        public virtual void Disconnect()
        {
            DdeConversation[] all;
            lock (_conversations) all = _conversations.ToArray();
            foreach (DdeConversation c in all) EndConversation(c);
        }

        /// <summary>Notifies the clients advising the item (or every item with "*") of the topic with fresh data from OnAdvise.</summary>
        public virtual void Advise(string topic, string item)
        {
            if (topic == null) throw new ArgumentNullException("topic");
            if (item == null) throw new ArgumentNullException("item");
            DdeConversation[] all;
            lock (_conversations) all = _conversations.ToArray();
            foreach (DdeConversation c in all)
            {
                if (!string.Equals(c.Topic, topic, StringComparison.OrdinalIgnoreCase)) continue;
                KeyValuePair<string, int>[] loops;
                lock (c.AdviseItems) loops = new List<KeyValuePair<string, int>>(c.AdviseItems).ToArray();
                foreach (KeyValuePair<string, int> loop in loops)
                {
                    if (item != "*" && !string.Equals(loop.Key, item, StringComparison.OrdinalIgnoreCase)) continue;
                    byte[] data = OnAdvise(c.Topic, loop.Key, loop.Value);
                    // OnAdvise runs and the client's Advise event fires synchronously on the
                    // caller's thread before Advise returns, whereas NDde passes the data through
                    // DDE messages that the client receives later.
                    if (data != null) c.Client.RaiseAdvise(loop.Key, loop.Value, data);
                }
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing && IsRegistered) Unregister();
        }

        protected virtual bool OnBeforeConnect(string topic) { return true; }
        protected virtual void OnAfterConnect(DdeConversation conversation) { }
        protected virtual void OnDisconnect(DdeConversation conversation) { }
        protected virtual bool OnStartAdvise(DdeConversation conversation, string item, int format) { return false; }
        protected virtual void OnStopAdvise(DdeConversation conversation, string item) { }
        protected virtual RequestResult OnRequest(DdeConversation conversation, string item, int format) { return RequestResult.NotProcessed; }
        protected virtual byte[] OnAdvise(string topic, string item, int format) { return null; }

        // Entry points used by DdeClient.
        internal DdeConversation Connect(string topic, Client.DdeClient client)
        {
            if (!OnBeforeConnect(topic)) return null;
            DdeConversation c = new DdeConversation(Service, topic, client);
            lock (_conversations) _conversations.Add(c);
            OnAfterConnect(c);
            return c;
        }

        internal void EndConversation(DdeConversation c)
        {
            bool removed;
            lock (_conversations) removed = _conversations.Remove(c);
            if (!removed) return;
            OnDisconnect(c);
            c.Client.ConversationEnded();
        }

        internal byte[] Request(DdeConversation c, string item, int format)
        {
            RequestResult r = OnRequest(c, item, format);
            return r.Data;
        }

        internal bool StartAdvise(DdeConversation c, string item, int format)
        {
            if (!OnStartAdvise(c, item, format)) return false;
            lock (c.AdviseItems) c.AdviseItems[item] = format;
            return true;
        }

        internal void StopAdvise(DdeConversation c, string item)
        {
            bool removed;
            lock (c.AdviseItems) removed = c.AdviseItems.Remove(item);
            if (removed) OnStopAdvise(c, item);
        }

        /// <summary>The answer to a request: the data, or NotProcessed (no data).</summary>
        public struct RequestResult
        {
            public static readonly RequestResult NotProcessed = new RequestResult(null);

            public RequestResult(byte[] data) : this() { Data = data; }

            public byte[] Data { get; set; }
        }
    }
}

namespace NDde.Client
{
    /// <summary>Data pushed by an advise loop.</summary>
    public class DdeAdviseEventArgs : EventArgs
    {
        internal DdeAdviseEventArgs(string item, int format, byte[] data)
        {
            Item = item; Format = format; Data = data;
        }

        public string Item { get; private set; }
        public int Format { get; private set; }
        public byte[] Data { get; private set; }
        public string Text { get { return Data == null ? null : System.Text.Encoding.ASCII.GetString(Data); } }
    }

    /// <summary>A client conversation with a registered service on one topic.</summary>
    public class DdeClient : IDisposable
    {
        private const int CF_TEXT = 1;
        private Server.DdeServer _server;
        private Server.DdeConversation _conversation;

        public DdeClient(string service, string topic)
        {
            Service = service;
            Topic = topic;
        }

        public string Service { get; private set; }
        public string Topic { get; private set; }
        public bool IsConnected { get { return _conversation != null; } }

        public event EventHandler<DdeAdviseEventArgs> Advise;
        public event EventHandler Disconnected;

        public void Connect()
        {
            if (IsConnected) throw new InvalidOperationException("The client is already connected.");
            Server.DdeServer server;
            lock (DdeRegistry.Sync) DdeRegistry.Services.TryGetValue(Service, out server);
            if (server == null) throw new DdeException("The client failed to connect: service " + Service + " is not registered.");
            Server.DdeConversation c = server.Connect(Topic, this);
            if (c == null) throw new DdeException("The client failed to connect: the server refused topic " + Topic + ".");
            _server = server;
            _conversation = c;
        }

        public void Disconnect()
        {
            if (IsConnected) _server.EndConversation(_conversation);
        }

        /// <summary>Requests the item as CF_TEXT.</summary>
        public string Request(string item, int timeout)
        {
            return System.Text.Encoding.ASCII.GetString(Request(item, CF_TEXT, timeout)).TrimEnd('\0');
        }

        public byte[] Request(string item, int format, int timeout)
        {
            EnsureConnected();
            // The timeout argument is never used in this stub; in NDde a request that is not
            // answered within it fails with a DdeException.
            byte[] data = _server.Request(_conversation, item, format);
            if (data == null) throw new DdeException("The server did not process the request for " + item + ".");
            return data;
        }

        public void StartAdvise(string item, int format, bool hot, int timeout)
        {
            EnsureConnected();
            // The hot and timeout arguments are ignored here, so every advise raises the event
            // with data; in NDde a warm loop (hot false) sends notifications without data.
            if (!_server.StartAdvise(_conversation, item, format))
                throw new DdeException("The server refused the advise loop for " + item + ".");
        }

        public void StopAdvise(string item, int timeout)
        {
            EnsureConnected();
            _server.StopAdvise(_conversation, item);
        }

        public void Dispose()
        {
            Disconnect();
        }

        internal void RaiseAdvise(string item, int format, byte[] data)
        {
            EventHandler<DdeAdviseEventArgs> h = Advise;
            if (h != null) h(this, new DdeAdviseEventArgs(item, format, data));
        }

        internal void ConversationEnded()
        {
            _conversation = null;
            _server = null;
            EventHandler h = Disconnected;
            if (h != null) h(this, EventArgs.Empty);
        }

        private void EnsureConnected()
        {
            if (!IsConnected) throw new InvalidOperationException("The client is not connected.");
        }
    }
}
