' Keeps a thread-safe set of named values for one market-data item, identified by exchange,
' contract and an optional market ID, and saves and loads it as XML through ISettings. Values
' loaded from XML are held as strings until a typed read converts them with a TypeConverter under
' the invariant culture and writes the typed value back. After that, later reads of the same name
' take the exact-type path. Each add, change or removal sets a save deadline five seconds ahead,
' exposed by SaveRequiredAsOfTime and reset by ClearSaveRequired. Key is built by
' TryGetMarketDataUniqueKey from the storage type and the IDs.
Imports System.Collections.Concurrent
Imports System.Xml
Imports System.ComponentModel
Imports DALLEDEX.APIPlus

Namespace Settings
Friend Class MarketDataKeyValueBucket
    Implements ISettings

    ''' <summary>
    ''' Holds either typed objects set by AddOrUpdateValue or raw strings from LoadSettings. Names
    ''' use the default string comparer, so they are case-sensitive.
    ''' </summary>
    Private mKeyValues As New ConcurrentDictionary(Of String, Object)
    Private msExchangeID As String
    Private msContractID As String
    Private msMarketID As String
    Private msDBUniqueID As String
    Private msKey As String
    Private meMarketDataStorage As MarketDataStorageType

    ''' <summary>
    ''' Leaves the IDs, Key and DB unique ID as Nothing until LoadSettings fills them.
    ''' </summary>
    Public Sub New(storage As MarketDataStorageType)
        meMarketDataStorage = storage
    End Sub


    Public Sub New(storage As MarketDataStorageType, exchangeid As String, contractid As String, marketid As String)
        msExchangeID = exchangeid
        msContractID = contractid
        msMarketID = marketid
        ' Guid.ToString gives lowercase hex; SaveSettings upper-cases it when writing.
        msDBUniqueID = System.Guid.NewGuid().ToString
        ' The Boolean result is ignored, so if exchange or contract is blank, msKey stays Nothing.
        MarketDataKeyValueBucket.TryGetMarketDataUniqueKey(storage, exchangeid, contractid, marketid, msKey)
        meMarketDataStorage = storage
    End Sub

    Public ReadOnly Property MarketDataStorage As MarketDataStorageType
        Get
            Return meMarketDataStorage
        End Get
    End Property

    ''' <summary>
    ''' Nothing means no save is pending.
    ''' </summary>
    Private mdtSaveRequiredAsOfTime As Nullable(Of DateTime) = Nothing
    Private Sub SetSaveRequired()
        ' Each change pushes the deadline again, so a burst of changes ends with one deadline five
        ' seconds after the last change.
        mdtSaveRequiredAsOfTime = HighResolutionDateTime.Now.Add(New TimeSpan(0, 0, 5)) 'Delay the save by 5 seconds to avoid multiple saves
    End Sub
    Public ReadOnly Property SaveRequiredAsOfTime As Nullable(Of DateTime)
        Get
            Return mdtSaveRequiredAsOfTime
        End Get
    End Property
    Public Sub ClearSaveRequired()
        mdtSaveRequiredAsOfTime = Nothing
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mKeyValues.Count
        End Get
    End Property

    Public ReadOnly Property ExchangeID As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID As String
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property MarketID As String
        Get
            Return msMarketID
        End Get
    End Property


    ''' <summary>
    ''' The storage enum is written as its number. For example, storage 2 with "EX1", "C1" and a
    ''' blank market gives "2,EX1,C1", and market "M1" gives "2,EX1,C1,M1". A blank exchange or
    ''' contract returns False and leaves key as it was.
    ''' </summary>
    Public Shared Function TryGetMarketDataUniqueKey(storage As MarketDataStorageType, exchangeid As String, contractid As String, marketid As String, ByRef key As String) As Boolean
        If String.IsNullOrWhiteSpace(exchangeid) Then Return False
        If String.IsNullOrWhiteSpace(contractid) Then Return False
        Dim stbKey As New System.Text.StringBuilder
        stbKey.Append(Convert.ToInt32(storage))
        stbKey.Append(",")
        stbKey.Append(exchangeid)
        stbKey.Append(",")
        stbKey.Append(contractid)
        If Not String.IsNullOrWhiteSpace(marketid) Then
            stbKey.Append(",")
            stbKey.Append(marketid)
        End If
        key = stbKey.ToString
        Return True
    End Function

    Public Function GetDBUniqueID() As String
        Return msDBUniqueID
    End Function

    Public ReadOnly Property Key As String
        Get
            Return msKey
        End Get
    End Property

    Public Function TryRemoveValue(name As String) As Boolean
        Dim blnRemoved As Boolean = False
        Try
            ' Blank names are ignored, and a save is flagged only when an entry was actually
            ' removed.
            If name IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(name) Then
                Dim oValue As Object = Nothing
                If mKeyValues.TryRemove(name, oValue) Then
                    blnRemoved = True
                    SetSaveRequired()
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return blnRemoved
    End Function


    ''' <summary>
    ''' Reads the entry as T through TryGetValue, which may convert a stored string and write it
    ''' back, then compares. For a value type T, a missing or unconvertible entry leaves oValue at
    ''' T's default, so comparing with that default (for example 0) returns True.
    ''' </summary>
    Public Function ValueExists(Of T)(name As String, comparevalue As T) As Boolean
        Dim blnMatch As Boolean = False
        Dim oValue As T = Nothing
        Try
            TryGetValue(Of T)(name, oValue)
            If comparevalue Is Nothing AndAlso oValue Is Nothing Then
                blnMatch = True 'Nothing matches
            ElseIf (comparevalue Is Nothing AndAlso oValue IsNot Nothing) OrElse (comparevalue IsNot Nothing AndAlso oValue Is Nothing) Then
                blnMatch = False 'One is nothing and the other is not - not a match
            ElseIf comparevalue.GetType Is oValue.GetType AndAlso comparevalue.Equals(oValue) Then
                blnMatch = True
            Else
                blnMatch = False
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return blnMatch
    End Function

    ''' <summary>
    ''' Works like the two-argument overload, except that a miss (absent, wrong type or unparsable)
    ''' sets value to defaultvalue.
    ''' </summary>
    Public Function TryGetValue(Of T)(name As String, defaultvalue As T, ByRef value As T) As Boolean
        Dim blnFound As Boolean = False
        Try
            Dim oValue As Object = Nothing
            If mKeyValues.TryGetValue(name, oValue) Then
                ' Requires an exact runtime type match. An Integer stored but Long requested falls
                ' through to the mismatch warning.
                If GetType(T).Equals(oValue.GetType) = True Then
                    value = CType(oValue, T)
                    blnFound = True
                ElseIf oValue.GetType.Equals(GetType(String)) Then
                    Dim strValue As String = DirectCast(oValue, String)
                    Dim tNewValue As T = Nothing
                    If TryParse(strValue, tNewValue) Then
                        ' TryUpdate replaces the string only if it is still the same instance, so
                        ' a concurrent write is not overwritten. For example, "1.5" loaded from
                        ' XML and read as Double becomes a stored Double 1.5. This conversion does
                        ' not flag a save.
                        mKeyValues.TryUpdate(name, tNewValue, oValue)
                        value = tNewValue
                        blnFound = True
                    Else
                        Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValueBucket::TryGetValue  Unable to parse string to desired type:  name={0} stringvalue={1} type={2}",
                                                                                    name, strValue, GetType(T).ToString), "Warning")
                    End If
                Else
                    Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValueBucket::TryGetValue  The value being requested is not of the expected type: name={0} stored type={1} desired type={2}",
                                                                                name, oValue.GetType.ToString, GetType(T).ToString), "Warning")
                End If
            End If
            ' An exception thrown earlier skips this step, leaving value as it was passed in.
            If blnFound = False Then
                value = defaultvalue
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return blnFound
    End Function


    ''' <summary>
    ''' On a miss, value is left untouched, so callers must preset it.
    ''' </summary>
    Public Function TryGetValue(Of T)(name As String, ByRef value As T) As Boolean
        Dim blnFound As Boolean = False
        Try
            Dim oValue As Object = Nothing
            If mKeyValues.TryGetValue(name, oValue) Then
                If GetType(T).Equals(oValue.GetType) = True Then
                    value = CType(oValue, T)
                    blnFound = True
                ElseIf oValue.GetType.Equals(GetType(String)) Then
                    Dim strValue As String = DirectCast(oValue, String)
                    Dim tNewValue As T = Nothing
                    If TryParse(strValue, tNewValue) Then
                        mKeyValues.TryUpdate(name, tNewValue, oValue)
                        value = tNewValue
                        blnFound = True
                    Else
                        Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValueBucket::TryGetValue  Unable to parse string to desired type:  name={0} stringvalue={1} type={2}",
                                                                                    name, strValue, GetType(T).ToString), "Warning")
                    End If
                Else
                    Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValueBucket::TryGetValue  The value being requested is not of the expected type: name={0} stored type={1} desired type={2}",
                                                                                name, oValue.GetType.ToString, GetType(T).ToString), "Warning")
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return blnFound
    End Function

    ''' <summary>
    ''' A Nothing value removes the entry. A save is flagged only for a new name or a changed value.
    ''' Because ValueExists converts first, a loaded string "5" set again as Integer 5 counts as
    ''' unchanged.
    ''' </summary>
    Public Sub AddOrUpdateValue(Of T)(name As String, value As T)
        Try
            If Not String.IsNullOrWhiteSpace(name) Then
                If value Is Nothing Then
                    Dim oValue As Object = Nothing
                    If mKeyValues.TryRemove(name, oValue) Then
                        SetSaveRequired()
                    End If
                Else
                    If Not mKeyValues.ContainsKey(name) OrElse ValueExists(Of T)(name, value) = False Then
                        SetSaveRequired()
                    End If
                    ' Always written, so the stored object becomes typed T even when no save is
                    ' flagged.
                    mKeyValues(name) = value
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the invariant culture to match SaveSettings' invariant formatting, so "1.5" parses the
    ''' same under any locale. Any failure, whether no converter or a bad format, is caught and
    ''' returns False.
    ''' </summary>
    Private Shared Function TryParse(Of T)(toparse As String, ByRef value As T) As Boolean
        Dim blnParsed As Boolean = False
        Try
            Dim conv As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
            Dim oValue As Object = conv.ConvertFromString(Nothing, Globalization.CultureInfo.InvariantCulture, toparse)

            value = CType(oValue, T)

            blnParsed = True
        Catch ex As Exception
            Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValueBucket::TryParse string={0} to type={1} Error:{2}", toparse, GetType(T).ToString, ex.Message), "Warning")
        End Try
        Return blnParsed
    End Function

    ''' <summary>
    ''' Clears all values first, so with no node, or no KeyValues element, the bucket ends empty. It
    ''' uses the first KeyValues element at or below the node, and missing attributes become empty
    ''' strings.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
        Try
            mKeyValues.Clear()
            If poNode IsNot Nothing Then
                Dim oNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::KeyValues")
                If oNode IsNot Nothing Then
                    msExchangeID = XMLUtil.GetAttribute(oNode, "exchangeid", "")
                    msContractID = XMLUtil.GetAttribute(oNode, "contractid", "")
                    msMarketID = XMLUtil.GetAttribute(oNode, "marketid", "")

                    ' The storage type comes from the constructor, since it is not written to XML.
                    ' If exchange or contract is blank, msKey keeps its previous value.
                    TryGetMarketDataUniqueKey(meMarketDataStorage, msExchangeID, msContractID, msMarketID, msKey)
                    ' A missing uniqueid gets a fresh GUID. Upper-casing keeps loaded IDs in the
                    ' same form SaveSettings writes.
                    msDBUniqueID = XMLUtil.GetAttribute(oNode, "uniqueid", System.Guid.NewGuid.ToString)
                    If Not String.IsNullOrWhiteSpace(msDBUniqueID) Then
                        msDBUniqueID = msDBUniqueID.ToUpper
                    End If

                    ' Reads only direct Pair children. Values stay strings until read, pairs with
                    ' blank keys are skipped, and for a repeated key the last pair wins.
                    Dim oNodes As XmlNodeList = oNode.SelectNodes("Pair")
                    If oNodes IsNot Nothing Then
                        For Each oPairNode As XmlNode In oNodes
                            Dim strKey As String = XMLUtil.GetAttribute(oPairNode, "key", "")
                            Dim strValue As String = XMLUtil.GetAttribute(oPairNode, "value", "")
                            If Not String.IsNullOrWhiteSpace(strKey) Then
                                mKeyValues(strKey) = strValue
                            End If

                        Next 'pair node
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a new KeyValues element on each call, so saving twice into the same node yields two
    ''' elements, and LoadSettings reads only the first. Blank IDs are omitted and read back as
    ''' empty strings.
    ''' </summary>
    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Try
            If poNode IsNot Nothing Then
                Dim oNode As XmlNode = poNode.OwnerDocument.CreateElement("KeyValues")
                poNode.AppendChild(oNode)

                If Not String.IsNullOrWhiteSpace(msExchangeID) Then
                    XMLUtil.SaveAttribute(oNode, "exchangeid", msExchangeID)
                End If

                If Not String.IsNullOrWhiteSpace(msContractID) Then
                    XMLUtil.SaveAttribute(oNode, "contractid", msContractID)
                End If

                If Not String.IsNullOrWhiteSpace(msMarketID) Then
                    XMLUtil.SaveAttribute(oNode, "marketid", msMarketID)
                End If

                If Not String.IsNullOrWhiteSpace(msDBUniqueID) Then
                    XMLUtil.SaveAttribute(oNode, "uniqueid", msDBUniqueID.ToUpper)
                End If

                ' The KeyValues element and its ID attributes are still written when there are no
                ' values.
                If mKeyValues.Count = 0 Then Exit Sub

                ' Works on a snapshot so concurrent writes cannot disturb the loop.
                Dim oArray As KeyValuePair(Of String, Object)() = mKeyValues.ToArray
                For Each item In oArray
                    Dim oNewNode As XmlNode = poNode.OwnerDocument.CreateElement("Pair")
                    oNode.AppendChild(oNewNode)
                    Dim value As String = ""
                    ' The "r" format round-trips, so a Double parsed back from the saved text
                    ' equals the stored one. Other types use Convert.ToString, and whether they
                    ' read back depends on their TypeConverter.
                    If item.Value.GetType Is GetType(Double) Then
                        value = DirectCast(item.Value, Double).ToString("r", Globalization.CultureInfo.InvariantCulture) 'Roundtrip will preserve precision
                    Else
                        value = Convert.ToString(item.Value, Globalization.CultureInfo.InvariantCulture)
                    End If
                    XMLUtil.SaveAttribute(oNewNode, "key", item.Key)
                    XMLUtil.SaveAttribute(oNewNode, "value", value)
                Next item
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

End Class
End Namespace
