' Holds a list of connection server settings and builds it from the element children of an XML
' node, or from Add calls. Each nested ConnectionServer keeps its settings as string values in a
' Hashtable, seeded from XML attributes, a dictionary or built-in defaults. The configuration's
' OurApplication is passed to every server it creates. GetRandomizedBestInternetProviderList
' orders the servers by the provider ranking from BestInternetProvider and matches providers by
' their lowercased InternetProvider setting.
Imports System.Xml
Imports System.Collections
Imports System.Collections.Generic

Public Class ConnectionSvrConfiguration

    Public ReadOnly Property OurApplication As Application = Application.None

    ''' <summary>
    ''' Servers stay in the order they were loaded or added, and the integer indexer and
    ''' GetEnumerator both read from this list.
    ''' </summary>
    Private moList As New List(Of ConnectionServer)

    Public Sub New(Optional peOurAppliation As Application = Application.None)
        _OurApplication = peOurAppliation
    End Sub

    Public Sub New(poNode As XmlNode, Optional peOurAppliation As Application = Application.None)
        ' Assigned before LoadConnections runs so that every server built from the node gets this
        ' application rather than the ConnectionServer default of T4.
        _OurApplication = peOurAppliation

        LoadConnections(poNode)
    End Sub

    ''' <summary>
    ''' Only element children become servers, so comments, text and whitespace nodes under the node
    ''' are skipped. Each element's name becomes that server's Description.
    ''' </summary>
    Private Sub LoadConnections(poNode As XmlNode)

        For Each leNode As XmlNode In poNode.ChildNodes
            ' Node is a server
            If leNode.NodeType = XmlNodeType.Element Then
                Dim loServer As New ConnectionServer(leNode, OurApplication)
                moList.Add(loServer)
            End If
        Next

    End Sub

    ''' <summary>
    ''' The new server starts from the built-in defaults, and callers change settings afterwards
    ''' through ConnectionServer.Add.
    ''' </summary>
    Public Function Add(psDescription As String, pbEnabled As Boolean) As ConnectionServer
        Dim loServer As New ConnectionServer(psDescription, pbEnabled, OurApplication)

        moList.Add(loServer)
        Return loServer
    End Function

    ''' <summary>
    ''' Any exception from the list falls back rather than propagating. With three servers, index 5
    ''' logs an error and returns server 0. With no servers, it returns Nothing, so callers must
    ''' check for Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As ConnectionServer
        Get
            Try
                Return moList(index)
            Catch ex As Exception
                If moList.Count > 0 Then
                    Trace.WriteLine(String.Format("ConnectionSvrConfiguration::Item Error accessing item [{0}], Count [{1}], returning item 0 instead, Error: {2}",
                                                  index, moList.Count, ex.ToString()), "Error")
                    Return moList(0)
                Else
                    Trace.WriteLine(String.Format("ConnectionSvrConfiguration::Item Error accessing item [{0}], Count [{1}], returning nothing, Error: {2}",
                                                  index, moList.Count, ex.ToString()), "Error")
                    Return Nothing
                End If
            End Try

        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Exposing GetEnumerator lets For Each run over the configuration, and it yields the servers
    ''' in list order.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        Dim loEnum As IEnumerator

        loEnum = moList.GetEnumerator()
        Return loEnum
    End Function

    Public Class ConnectionServer

        Public ReadOnly Property OurApplication As Application = Application.None

        Public ReadOnly Description As String
        Public ReadOnly Enabled As Boolean

        ''' <summary>
        ''' Each constructor fills the same 21 keys, so lookups such as "InternetProvider" always
        ''' find an entry.
        ''' </summary>
        Private moHash As New Hashtable

        ''' <summary>
        ''' An entry that is empty, or absent where the dictionary returns Nothing, takes the
        ''' default shown beside it. Description is a new uppercase GUID, so each server made this
        ''' way gets a distinct name. IIf evaluates both branches, and CStr turns the chosen value
        ''' into a string.
        ''' </summary>
        Public Sub New(poConfig As IDictionary, Optional peOurAppliation As Application = Application.None)
            Description = Guid.NewGuid().ToString().ToUpper
            _OurApplication = peOurAppliation

            Enabled = True
            moHash.Add("Type", CStr(IIf(poConfig("Type") <> "", poConfig("Type"), "SSLConnection")))
            moHash.Add("HostAddress", CStr(IIf(poConfig("HostAddress") <> "", poConfig("HostAddress"), "")))
            moHash.Add("Compress", CStr(IIf(poConfig("Compress") <> "", poConfig("Compress"), "False")))
            moHash.Add("Timer", CStr(IIf(poConfig("Timer") <> "", poConfig("Timer"), "30000")))
            moHash.Add("MaxPendingHeartbeats", CStr(IIf(poConfig("MaxPendingHeartbeats") <> "", poConfig("MaxPendingHeartbeats"), "3")))
            moHash.Add("MaxNotReadyMessages", CStr(IIf(poConfig("MaxNotReadyMessages") <> "", poConfig("MaxNotReadyMessages"), "100")))
            moHash.Add("Log", CStr(IIf(poConfig("Log") <> "", poConfig("Log"), "False")))
            moHash.Add("LogPath", CStr(IIf(poConfig("LogPath") <> "", poConfig("LogPath"), "")))
            moHash.Add("LogMaxFileSize", CStr(IIf(poConfig("LogMaxFileSize") <> "", poConfig("LogMaxFileSize"), "5")))
            moHash.Add("LogCompress", CStr(IIf(poConfig("LogCompress") <> "", poConfig("LogCompress"), "False")))
            moHash.Add("LogOrders", CStr(IIf(poConfig("LogOrders") <> "", poConfig("LogOrders"), "False")))
            moHash.Add("LogAccounts", CStr(IIf(poConfig("LogAccounts") <> "", poConfig("LogAccounts"), "False")))
            moHash.Add("LogDepth", CStr(IIf(poConfig("LogDepth") <> "", poConfig("LogDepth"), "False")))
            moHash.Add("LogMisc", CStr(IIf(poConfig("LogMisc") <> "", poConfig("LogMisc"), "False")))
            moHash.Add("LogHeartbeats", CStr(IIf(poConfig("LogHeartbeats") <> "", poConfig("LogHeartbeats"), "False")))
            moHash.Add("MaxReceiveQueueDelay", CStr(IIf(poConfig("MaxReceiveQueueDelay") <> "", poConfig("MaxReceiveQueueDelay"), "30000")))
            moHash.Add("MaxSendQueueDelay", CStr(IIf(poConfig("MaxSendQueueDelay") <> "", poConfig("MaxSendQueueDelay"), "10000")))
            moHash.Add("MaxSendQueueMessages", CStr(IIf(poConfig("MaxSendQueueMessages") <> "", poConfig("MaxSendQueueMessages"), "50000")))
            moHash.Add("MaxSendQueueMemory", CStr(IIf(poConfig("MaxSendQueueMemory") <> "", poConfig("MaxSendQueueMemory"), "100000000")))
            moHash.Add("InternetProvider", CStr(IIf(poConfig("InternetProvider") <> "", poConfig("InternetProvider"), "")))
            moHash.Add("ConnectionDebugHeartbeat", CStr(IIf(poConfig("ConnectionDebugHeartbeat") <> "", poConfig("ConnectionDebugHeartbeat"), "")))

            ' TraceDetails runs only under verbose tracing, after every key has been added, so the
            ' trace shows the full set.
            If goSwitchTrace.TraceVerbose Then
                TraceDetails()
            End If

        End Sub

        ''' <summary>
        ''' The element name becomes Description. Each setting comes from the attribute of the same
        ''' name, with the literal given as its default.
        ''' </summary>
        Public Sub New(poNode As XmlNode, Optional peOurAppliation As Application = Application.T4)
            Description = poNode.Name

            _OurApplication = peOurAppliation

            ' The attribute text is converted implicitly to Boolean, with "True" passed as the
            ' default.
            Enabled = XMLUtil.GetAttribute(poNode, "Enabled", "True")

            moHash.Add("Type", XMLUtil.GetAttribute(poNode, "Type", "SSLConnection"))
            moHash.Add("HostAddress", XMLUtil.GetAttribute(poNode, "HostAddress", ""))
            moHash.Add("Compress", XMLUtil.GetAttribute(poNode, "Compress", "False"))
            moHash.Add("Timer", XMLUtil.GetAttribute(poNode, "Timer", "30000"))
            moHash.Add("MaxPendingHeartbeats", XMLUtil.GetAttribute(poNode, "MaxPendingHeartbeats", "3"))
            moHash.Add("MaxNotReadyMessages", XMLUtil.GetAttribute(poNode, "MaxNotReadyMessages", "100"))
            moHash.Add("Log", XMLUtil.GetAttribute(poNode, "Log", "False"))
            moHash.Add("LogPath", XMLUtil.GetAttribute(poNode, "LogPath", ""))
            moHash.Add("LogMaxFileSize", XMLUtil.GetAttribute(poNode, "LogMaxFileSize", "5"))
            moHash.Add("LogCompress", XMLUtil.GetAttribute(poNode, "LogCompress", "False"))
            moHash.Add("LogOrders", XMLUtil.GetAttribute(poNode, "LogOrders", "False"))
            moHash.Add("LogAccounts", XMLUtil.GetAttribute(poNode, "LogAccounts", "False"))
            moHash.Add("LogDepth", XMLUtil.GetAttribute(poNode, "LogDepth", "False"))
            moHash.Add("LogMisc", XMLUtil.GetAttribute(poNode, "LogMisc", "False"))
            moHash.Add("LogHeartbeats", XMLUtil.GetAttribute(poNode, "LogHeartbeats", "False"))
            moHash.Add("MaxReceiveQueueDelay", XMLUtil.GetAttribute(poNode, "MaxReceiveQueueDelay", "30000"))
            moHash.Add("MaxSendQueueDelay", XMLUtil.GetAttribute(poNode, "MaxSendQueueDelay", "10000"))
            moHash.Add("MaxSendQueueMessages", XMLUtil.GetAttribute(poNode, "MaxSendQueueMessages", "50000"))
            moHash.Add("MaxSendQueueMemory", XMLUtil.GetAttribute(poNode, "MaxSendQueueMemory", "100000000"))
            moHash.Add("InternetProvider", XMLUtil.GetAttribute(poNode, "InternetProvider", ""))
            moHash.Add("ConnectionDebugHeartbeat", XMLUtil.GetAttribute(poNode, "ConnectionDebugHeartbeat", "False"))

            If goSwitchTrace.TraceVerbose Then
                TraceDetails()
            End If

        End Sub

        ''' <summary>
        ''' Friend, so outside the assembly, servers without a node or dictionary are made through
        ''' ConnectionSvrConfiguration.Add.
        ''' </summary>
        Friend Sub New(psDescription As String, pbEnabled As Boolean, Optional peOurAppliation As Application = Application.T4)
            Description = psDescription

            _OurApplication = peOurAppliation

            Enabled = pbEnabled

            moHash.Add("Type", "SSLConnection")
            moHash.Add("HostAddress", "")
            moHash.Add("Compress", "False")
            moHash.Add("Timer", "30000")
            moHash.Add("MaxPendingHeartbeats", "3")
            moHash.Add("MaxNotReadyMessages", "100")
            moHash.Add("Log", "False")
            moHash.Add("LogPath", "")
            moHash.Add("LogMaxFileSize", "5")
            moHash.Add("LogCompress", "False")
            moHash.Add("LogOrders", "False")
            moHash.Add("LogAccounts", "False")
            moHash.Add("LogDepth", "False")
            moHash.Add("LogMisc", "False")
            moHash.Add("LogHeartbeats", "False")
            moHash.Add("MaxReceiveQueueDelay", "30000")
            moHash.Add("MaxSendQueueDelay", "10000")
            moHash.Add("MaxSendQueueMessages", "50000")
            moHash.Add("MaxSendQueueMemory", "100000000")
            moHash.Add("InternetProvider", "")
            moHash.Add("ConnectionDebugHeartbeat", "False")

            If goSwitchTrace.TraceVerbose Then
                TraceDetails()
            End If

        End Sub

        ''' <summary>
        ''' Writes every setting as an attribute on a throwaway ConnectionServer element, then logs
        ''' the formatted XML under the "T4Connection" category.
        ''' </summary>
        Private Sub TraceDetails()
            Dim loXML As New XmlDocument
            Dim loNode As XmlNode = loXML.CreateNode(XmlNodeType.Element, "ConnectionServer", "")
            loXML.AppendChild(loNode)

            For Each loEntry As DictionaryEntry In moHash
                XMLUtil.SaveAttribute(loNode, CStr(loEntry.Key), CStr(loEntry.Value))
            Next

            Trace.WriteLine("ConnectionSvrConfiguration::ConnectionServer::TraceDetails " & XMLUtil.FormatXML(loNode.OuterXml), "T4Connection")
        End Sub

        ''' <summary>
        ''' Replaces any existing value. Hashtable.Add throws on a duplicate key, so the old entry
        ''' is removed first. The value is stored as given and becomes a string only when read
        ''' through the indexer.
        ''' </summary>
        Public Sub Add(psTag As String, poValue As Object)
            If moHash.Contains(psTag) Then
                moHash.Remove(psTag)
            End If
            moHash.Add(psTag, poValue)
        End Sub

        ''' <summary>
        ''' The value at that position in the order GetEnumerator yields them.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As String
            Get
                ' Hashtable order does not follow insertion order, so a given index is not tied to
                ' any particular setting. An index outside 0 to Count - 1 throws from the
                ' ArrayList.
                Return CStr((New ArrayList(moHash.Values))(index))
            End Get
        End Property

        Default Public ReadOnly Property Item(key As String) As String
            Get
                ' A key that is not present gives Nothing from the Hashtable before CStr is
                ' applied.
                Return CStr(moHash(key))
            End Get
        End Property


        Public ReadOnly Property Count As Integer
            Get
                Return moHash.Count
            End Get
        End Property

        ''' <summary>
        ''' Yields the setting values only, without their keys.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator
            Dim loEnum As IEnumerator

            loEnum = moHash.Values.GetEnumerator()
            Return loEnum
        End Function

        ''' <summary>
        ''' Returns only 0 or 1, so it tells whether two servers are equal rather than how they
        ''' sort. Description, Enabled and OurApplication are ignored. Servers count as equal when
        ''' they have the same number of keys and every key's value matches as a string.
        ''' </summary>
        Public Function CompareTo(ByVal poServer As ConnectionServer) As Integer

            If poServer Is Nothing Then
                Return (1)
            End If

            If Not moHash.Count = poServer.moHash.Count Then
                Return (1)
            End If

            For Each lsKey As String In moHash.Keys
                ' Reading a key the other server lacks yields Nothing there, so the values then
                ' compare as unequal.
                If Not Item(lsKey) = poServer(lsKey) Then
                    Return (1)
                End If
            Next

            Return 0

        End Function

        Public Overrides Function ToString() As String
            ' Used by the trace in GetRandomizedBestInternetProviderList, for example "[Primary,
            ' ProvX]".
            Return String.Format("[{0}, {1}]", Description, moHash("InternetProvider"))
        End Function

    End Class

    ''' <summary>
    ''' Servers are grouped by lowercased provider, and the groups are appended in the order of the
    ''' ranked provider list. Groups whose provider is not in that list go last. For example, with
    ''' servers A on "ProvX", B on "provy" and C with no provider, and the ranking ProvY, ProvX, the
    ''' result is B, A, C.
    ''' </summary>
    Public Function GetRandomizedBestInternetProviderList() As List(Of ConnectionServer)
        Trace.WriteLine("ConnectionSvrConfiguration::GetRandomizedBestInternetProviderList", "T4Connection")
        Dim loReturnList As New List(Of ConnectionServer)

        ' Group connection by Internet provider, shuffle each internet provider list
        Dim loInternetProviderListDictionary As New Dictionary(Of String, RandomArrayList(Of ConnectionServer))
        For Each loConnection In moList
            ' Lowercasing makes "ProvX" and "provx" fall into one group. A server with an empty
            ' provider goes into the group keyed by an empty string.
            Dim lcInternetProvider As String = loConnection("InternetProvider").ToLower
            Dim loRandomizedList As RandomArrayList(Of ConnectionServer) = Nothing

            If Not loInternetProviderListDictionary.TryGetValue(lcInternetProvider, loRandomizedList) Then
                loRandomizedList = New RandomArrayList(Of ConnectionServer)
                loInternetProviderListDictionary.Add(lcInternetProvider, loRandomizedList)
            End If
            loRandomizedList.Add(loConnection)
        Next

        ' Get the best internet provider list, in the correct order
        Dim loProviderList = BestInternetProvider.GetInternetProviderList(False)

        ' Create the final list, ordered by the provider list
        Dim lcProvidersAdded As New List(Of String)
        For Each loProvider In loProviderList
            Dim loConnectionList As RandomArrayList(Of ConnectionServer) = Nothing
            ' The provider name is lowercased to match the group keys.
            If loInternetProviderListDictionary.TryGetValue(loProvider.Name.ToLower, loConnectionList) Then
                ' The group's servers are appended in the order its RandomArrayList enumerates
                ' them.
                loReturnList.AddRange(loConnectionList)
            End If
            ' Every ranked name is recorded, even one with no servers, so the leftover pass below
            ' skips only names that appear in the ranking.
            lcProvidersAdded.Add(loProvider.Name.ToLower)
        Next

        ' Add any left
        Dim loOtherList As New RandomArrayList(Of ConnectionServer)
        ' Servers from all unranked groups go into one combined list, which is appended after all
        ' ranked groups.
        For Each loEntry In loInternetProviderListDictionary
            If Not lcProvidersAdded.Contains(loEntry.Key) Then
                For Each loConnection In loEntry.Value
                    loOtherList.Add(loConnection)
                Next
            End If
        Next

        loReturnList.AddRange(loOtherList)

        Trace.WriteLine($"ConnectionSvrConfiguration::GetRandomizedBestInternetProviderList: {String.Join(", ", loReturnList)}", "T4Connection")
        Return loReturnList
    End Function

End Class
