// Stand-in for ExcelDna.Integration (ExcelDna is not served here): the worksheet-function
// attributes, XlCall.RTD and ExcelRtdServer with its Topic, as far as 002_T4RTDExcelDNA uses them.
// XlCall.RTD does what Excel does for an RTD formula: it makes the RTD server class named by the
// ProgId once, connects each distinct topic once (ConnectData) and returns the topic's current
// value, which the server changes through Topic.UpdateValue.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ExcelDna.Integration.Rtd;

namespace ExcelDna.Integration
{
    [AttributeUsage(AttributeTargets.Method)]
    public class ExcelFunctionAttribute : Attribute
    {
        public string Name;
        public string Description;
    }

    [AttributeUsage(AttributeTargets.Parameter)]
    public class ExcelArgumentAttribute : Attribute
    {
        public string Name;
        public string Description;
    }

    public static class XlCall
    {
        static readonly object moLock = new object();
        static readonly Dictionary<string, ExcelRtdServer> moServers = new Dictionary<string, ExcelRtdServer>();
        static readonly Dictionary<string, ExcelRtdServer.Topic> moTopics = new Dictionary<string, ExcelRtdServer.Topic>();
        static int miNextTopicId;

        /// <summary>
        /// The value of the topic the strings name on the RTD server progId; the first call for a
        /// topic connects it and gives the value ConnectData returns.
        /// </summary>
        public static object RTD(string progId, string server, params string[] topics)
        {
            lock (moLock)
            {
                ExcelRtdServer loServer = GetServer(progId);
                string lsKey = progId + "\u0001" + string.Join("\u0001", topics ?? new string[0]);
                ExcelRtdServer.Topic loTopic;
                if (!moTopics.TryGetValue(lsKey, out loTopic))
                {
                    loTopic = new ExcelRtdServer.Topic(loServer, ++miNextTopicId, topics ?? new string[0]);
                    moTopics[lsKey] = loTopic;
                    // As in Excel, the value ConnectData returns shows first; a value the server
                    // gave the topic meanwhile (UpdateValue) follows it.
                    bool lbNewValues = true;
                    object loValue = loServer.ConnectDataCall(loTopic, loTopic.Strings, ref lbNewValues);
                    if (lbNewValues && !loTopic.Updated) loTopic.UpdateValue(loValue);
                }
                return loTopic.Value;
            }
        }

        /// <summary>
        /// What Excel does when no cell uses a topic any more (DisconnectData) and when it closes
        /// (DisconnectData for every topic, then ServerTerminate).
        /// </summary>
        public static void RTDDisconnect(string progId, params string[] topics)
        {
            lock (moLock)
            {
                string lsKey = progId + "\u0001" + string.Join("\u0001", topics ?? new string[0]);
                ExcelRtdServer.Topic loTopic;
                if (moTopics.TryGetValue(lsKey, out loTopic))
                {
                    moTopics.Remove(lsKey);
                    loTopic.Server.DisconnectDataCall(loTopic);
                }
            }
        }

        public static void RTDTerminateAll()
        {
            lock (moLock)
            {
                foreach (var loEntry in moTopics.ToList())
                {
                    loEntry.Value.Server.DisconnectDataCall(loEntry.Value);
                }
                moTopics.Clear();
                foreach (ExcelRtdServer loServer in moServers.Values)
                {
                    loServer.ServerTerminateCall();
                }
                moServers.Clear();
            }
        }

        static ExcelRtdServer GetServer(string progId)
        {
            ExcelRtdServer loServer;
            if (moServers.TryGetValue(progId, out loServer)) return loServer;

            Type loType = FindServerType(progId);
            if (loType == null) throw new ArgumentException("RTD server not found: " + progId);
            loServer = (ExcelRtdServer)Activator.CreateInstance(loType, true);
            if (!loServer.ServerStartCall()) throw new InvalidOperationException("RTD server did not start: " + progId);
            moServers[progId] = loServer;
            return loServer;
        }

        /// <summary>A class deriving from ExcelRtdServer whose ProgId attribute or full name is progId.</summary>
        static Type FindServerType(string progId)
        {
            foreach (Assembly loAssembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] loTypes;
                try { loTypes = loAssembly.GetTypes(); }
                catch (ReflectionTypeLoadException ex) { loTypes = ex.Types.Where(t => t != null).ToArray(); }
                foreach (Type loType in loTypes)
                {
                    if (!typeof(ExcelRtdServer).IsAssignableFrom(loType) || loType.IsAbstract) continue;
                    var loProgId = loType.GetCustomAttribute<System.Runtime.InteropServices.ProgIdAttribute>();
                    if ((loProgId != null && loProgId.Value == progId) || loType.FullName == progId) return loType;
                }
            }
            return null;
        }
    }
}

namespace ExcelDna.Integration.Rtd
{
    /// <summary>Base of an RTD server; Excel (here XlCall) calls the overridable members.</summary>
    public abstract class ExcelRtdServer
    {
        protected virtual bool ServerStart() { return true; }
        protected virtual void ServerTerminate() { }
        protected virtual object ConnectData(Topic topic, IList<string> topicInfo, ref bool newValues) { return null; }
        protected virtual void DisconnectData(Topic topic) { }
        protected virtual int Heartbeat() { return 1; }

        internal bool ServerStartCall() { return ServerStart(); }
        internal void ServerTerminateCall() { ServerTerminate(); }
        internal object ConnectDataCall(Topic topic, IList<string> topicInfo, ref bool newValues) { return ConnectData(topic, topicInfo, ref newValues); }
        internal void DisconnectDataCall(Topic topic) { DisconnectData(topic); }

        /// <summary>One connected topic: its id and the value the cells show.</summary>
        public class Topic
        {
            readonly int miTopicId;
            volatile object moValue;
            internal readonly ExcelRtdServer Server;
            internal readonly string[] Strings;

            internal Topic(ExcelRtdServer server, int topicId, string[] strings)
            {
                Server = server;
                miTopicId = topicId;
                Strings = strings;
            }

            public int TopicId { get { return miTopicId; } }

            public void UpdateValue(object value)
            {
                moValue = value;
                Updated = true;
            }

            internal volatile bool Updated;

            internal object Value { get { return moValue; } }
        }
    }
}
