' Holds a string-keyed bag of settings that can be saved to XML and loaded back, plus a loader
' that builds a model series from a series message once its contract's markets are loaded.
' KeyValues keeps values as the type they were added with. Values loaded from XML start as strings
' and are converted to the requested type on the first typed read, and the converted value then
' replaces the string. SeriesLoader is built with a contract and success and failure callbacks.
' LoadSeries checks that the message belongs to that contract, starts a ContractMarketsLoader, and
' in its completion callback creates or updates the series and its profiles before reporting
' through one of the callbacks with ObjectID. Most methods catch exceptions and write them to
' Trace instead of throwing.
Imports System
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Linq
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports T4SmtpClient
Imports T4DbMgr


''' <summary>
''' Named values of any type kept in a ConcurrentDictionary, so single reads and writes from several
''' threads do not corrupt the store; compound steps such as read-convert-write are not atomic.
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("System.Design", "CA1034:NestedTypesShouldNotBeVisible")>
<Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)>
Friend Class KeyValues


    ''' <summary>
    ''' Keys use the default string comparer, so they are case-sensitive. Values are either typed
    ''' values from AddOrUpdateValue or raw strings from LoadSettings.
    ''' </summary>
    Private mKeyValues As ConcurrentDictionary(Of String, Object)

    Public Sub New()
        mKeyValues = New ConcurrentDictionary(Of String, Object)
    End Sub


    Public ReadOnly Property Count As Integer
        Get
            Return mKeyValues.Count
        End Get
    End Property


    ''' <summary>
    ''' Returns True only when a non-blank name was present and has been removed; null, empty or
    ''' whitespace names return False without touching the store.
    ''' </summary>
    Public Function TryRemoveValue(name As String) As Boolean
        Dim returnvalue As Boolean = False
        Try
            If name IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(name) Then
                ' The removed value is not needed, so Nothing is passed for the out argument and
                ' the value is discarded.
                If mKeyValues.TryRemove(name, Nothing) Then returnvalue = True
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::TryRemoveValue Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try
        Return returnvalue
    End Function


    ''' <summary>
    ''' Returns true if the stored value, converted to the requested type if required,
    ''' equals the compare value, else false.
    ''' </summary>
    Public Function ValueExists(Of T)(name As String, comparevalue As T) As Boolean
        ' Uses the two-argument TryGetValue, so a stored string may be converted and written back
        ' as a side effect. A missing key leaves value at the default of T; for a value type that
        ' default can match, so ValueExists("missing", 0) with T=Integer compares boxed 0 with 0
        ' and returns True.
        Dim returnvalue As Boolean = False
        Dim value As T = Nothing
        Try
            TryGetValue(name, value)
            If comparevalue Is Nothing AndAlso value Is Nothing Then
                returnvalue = True
            ElseIf (comparevalue Is Nothing AndAlso Not value Is Nothing) OrElse (Not comparevalue Is Nothing AndAlso value Is Nothing) Then
                returnvalue = False
            ElseIf comparevalue.[GetType]() Is value.GetType() AndAlso comparevalue.Equals(value) Then
                returnvalue = True
            Else
                returnvalue = False
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::ValueExists Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try
        Return returnvalue
    End Function


    ''' <summary>
    ''' Same lookup as the two-argument overload, but whenever the result is False the caller's
    ''' value is set to defaultvalue. This lets callers read optional settings in one call.
    ''' </summary>
    Public Function TryGetValue(Of T)(name As String, defaultvalue As T, ByRef value As T) As Boolean

        Dim result As Boolean = False
        Try
            Dim o As Object = Nothing
            ' A missing key leaves result False and falls through to the default.
            If mKeyValues.TryGetValue(name, o) Then
                ' Requires an exact type match; a stored Integer read as Long does not match and,
                ' because it is not a String, is not converted.
                If GetType(T).Equals(o.GetType()) Then
                    value = CType(o, T)
                    result = True
                Else
                    'Attempt to convert:
                    If o.GetType().Equals(GetType(String)) Then
                        Dim sout As String = CType(o, String)
                        Dim vout As T = Nothing
                        If TryParse(sout, vout) Then
                            ' Writes the converted value back over the string so later reads take
                            ' the exact-type path. For example, "2.5" read as Double is stored
                            ' from then on as the Double 2.5.
                            mKeyValues(name) = vout
                            value = vout
                            result = True
                        Else
                            Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValues::TryGetValue  Unable to parse string to desired type:  name={0} stringvalue={1} type={2}", name, sout, GetType(T).ToString()), TraceLevel.Warning.ToString())
                        End If
                    Else
                        'Nothing we can do
                        Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValues::TryGetValue  The value being requested is not of the expected type: name={0} stored type={1} desired type={2}", name, o.GetType().ToString(), GetType(T).ToString()), TraceLevel.Warning.ToString())
                    End If
                End If
            End If
            If Not result Then
                value = defaultvalue
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::TryGetValue Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try
        Return result

    End Function


    ''' <summary>
    ''' Gets the value from the KeyValues and returns true if exists and can be cast to the specified type, else false.
    ''' </summary>
    Public Function TryGetValue(Of T)(name As String, ByRef value As T) As Boolean
        ' Unlike the overload with a default, this leaves the caller's value untouched when the
        ' key is missing or cannot be converted.
        Dim result As Boolean = False
        Try
            Dim o As Object = Nothing
            If mKeyValues.TryGetValue(name, o) Then
                If GetType(T).Equals(o.GetType()) Then
                    value = CType(o, T)
                    result = True
                Else
                    'Attempt to convert:
                    If o.GetType().Equals(GetType(String)) Then
                        Dim sout As String = CType(o, String)
                        Dim vout As T = Nothing
                        If TryParse(sout, vout) Then
                            mKeyValues(name) = vout
                            value = vout
                            result = True
                        Else
                            Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValues::TryGetValue  Unable to parse string to desired type:  name={0} stringvalue={1} type={2}", name, sout, GetType(T).ToString()), TraceLevel.Warning.ToString())
                        End If
                    Else
                        'Nothing we can do
                        Trace.WriteLineIf(goSwitchTrace.TraceWarning, String.Format("KeyValues::TryGetValue  The value being requested is not of the expected type: name={0} stored type={1} desired type={2}", name, o.GetType().ToString(), GetType(T).ToString()), TraceLevel.Warning.ToString())
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::TryGetValue Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Adds (or updates if already exists) and entry in the KeyValues with the specified valued.
    ''' </summary>
    ''' <remarks>If the value passed is nothing, ie. Nothing or null (for a class) then it will remove the 
    ''' the keyvalue entry instead.</remarks>
    Public Sub AddOrUpdateValue(Of T)(name As String, value As T)
        ' Blank names are ignored. A value of Nothing removes the entry, but a value type is never
        ' Nothing, so 0 or False is stored normally.
        Try
            If Not String.IsNullOrWhiteSpace(name) Then
                If value Is Nothing Then
                    mKeyValues.TryRemove(name, Nothing)
                Else
                    ' The indexer adds or overwrites, replacing any earlier value, including an
                    ' unconverted string.
                    mKeyValues(name) = value
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::AddOrUpdateValue Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Converts with the TypeConverter registered for T using the invariant culture, so "1.5"
    ''' parses as 1.5 on any machine locale, matching how SaveSettings writes Double values. A
    ''' conversion failure throws, is logged, and returns False.
    ''' </summary>
    Private Shared Function TryParse(Of T)(toparse As String, ByRef value As T) As Boolean
        Dim returnvalue As Boolean = False
        Try
            Dim conv As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
            Dim v As Object = conv.ConvertFromString(Nothing, CultureInfo.InvariantCulture, toparse)
            value = CType(v, T)
            returnvalue = True
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::TryParse Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try
        Return returnvalue
    End Function


    ''' <summary>
    ''' Clears the store first, so calling with Nothing or with a node that has no KeyValues element
    ''' leaves it empty. The first KeyValues element at or below poNode is used, and only its direct
    ''' Pair children are read.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing)

        Try
            mKeyValues.Clear()
            If Not poNode Is Nothing Then
                Dim oNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::KeyValues")
                If Not oNode Is Nothing Then
                    Dim oPairs As XmlNodeList = oNode.SelectNodes("Pair")
                    If Not oPairs Is Nothing Then
                        For Each node As XmlNode In oPairs
                            Dim sKey As String = XMLUtil.GetAttribute(node, "key", "")
                            Dim sValue As String = XMLUtil.GetAttribute(node, "value", "")
                            ' Pairs with blank keys are skipped. A repeated key overwrites the
                            ' earlier one, so the last Pair wins.
                            If Not String.IsNullOrWhiteSpace(sKey) Then
                                ' Stored as the raw string; the type is only known when a caller
                                ' reads the value through TryGetValue.
                                mKeyValues(sKey) = sValue
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::LoadSettings Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try

    End Sub


    ''' <summary>
    ''' Appends one Pair element per entry directly under poNode and does not remove existing
    ''' children. For LoadSettings to read them back, poNode must itself be a KeyValues element.
    ''' </summary>
    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False)

        Try

            '/// Add the KeyValue Pairs
            If Not poNode Is Nothing Then
                If mKeyValues.Count <> 0 Then
                    ' Takes a snapshot so the loop sees a fixed set of entries even if other
                    ' threads change the store meanwhile.
                    Dim keypairs() As KeyValuePair(Of String, Object) = mKeyValues.ToArray()
                    For Each kvpair As KeyValuePair(Of String, Object) In keypairs
                        Dim oNode As XmlNode = poNode.OwnerDocument.CreateElement("Pair")
                        poNode.AppendChild(oNode)
                        Dim sValue As String = ""
                        If kvpair.Value.GetType() Is GetType(Double) Then
                            ' "r" with the invariant culture writes a Double that parses back to
                            ' the same value, for example 1/3 as 0.3333333333333333.
                            sValue = CDbl(kvpair.Value).ToString("r", CultureInfo.InvariantCulture)
                        Else
                            ' Other types use their own ToString, which for types such as Single
                            ' or Date follows the current culture.
                            sValue = kvpair.Value.ToString
                        End If
                        XMLUtil.SaveAttribute(oNode, "key", kvpair.Key)
                        XMLUtil.SaveAttribute(oNode, "value", sValue)
                    Next
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("KeyValues::SaveSettings Error: {0}", ex.ToString()), TraceLevel.Error.ToString())
        End Try

    End Sub


End Class


''' <summary>
''' Wraps one asynchronous load of a series for one contract and reports the outcome through the
''' callbacks, tagged with ObjectID so the caller can match the result to this loader.
''' </summary>
Public Class SeriesLoader

    Private moContract As Contract
    ''' <summary>
    ''' Set while a markets load is in progress and cleared by the completion callback.
    ''' </summary>
    Private moContractMarketsLoader As ContractMarketsLoader
    ''' <summary>
    ''' Kept so the failure callback and the error trace can report the message being loaded.
    ''' </summary>
    Private moSeriesInfo As SeriesMessageInfo
    Private moLoadSuccess As Action(Of String, ModelSeriesBase)
    Private moLoadFailed As Action(Of String, SeriesMessageInfo)

    ''' <summary>A general guid string forming a unique ObjectID used to track creation and success/fail</summary>
    Public ReadOnly ObjectID As String

    Public Sub New(contract As Contract, loadsuccess As Action(Of String, ModelSeriesBase), loadfailed As Action(Of String, SeriesMessageInfo))
        ' A fresh GUID string for each instance, so concurrent loaders can be told apart in the
        ' callbacks.
        ObjectID = System.Guid.NewGuid().ToString()
        moContract = contract
        moLoadSuccess = loadsuccess
        moLoadFailed = loadfailed
    End Sub

    ''' <summary>
    ''' Proceeds only when the message is not Nothing, the user is in the InRoleANTS1 role, the
    ''' message carries series or profile settings, and its exchange and contract IDs match this
    ''' contract. Otherwise it returns without calling either callback.
    ''' </summary>
    Protected Friend Sub LoadSeries(seriesinfo As SeriesMessageInfo)
        moSeriesInfo = seriesinfo
        Try
            If seriesinfo IsNot Nothing AndAlso moContract.Host.UserData.InRoleANTS1 AndAlso (seriesinfo.HasSeriesSettings OrElse seriesinfo.HasProfileSettings) _
                     AndAlso seriesinfo.ExchangeID = moContract.ExchangeID AndAlso seriesinfo.ContractID = moContract.ContractID Then
                'NOTE! This code only for premium users
                'and requires a group account.
                Dim series As ModelSeriesBase = Nothing

                ' Everything that builds the series runs in this completion callback once the
                ' contract's markets are loaded. If Load invokes it later, exceptions inside it
                ' are not caught by this method's Try.
                moContractMarketsLoader = New ContractMarketsLoader(moContract, New Action(Of Contract)(Sub(loadedcontract)
                                                                                                            ' With no expiries, series stays Nothing and the
                                                                                                            ' failure callback fires.
                                                                                                            If moContract.Expiries.Count() > 0 Then
                                                                                                                ' A message with profile settings but no series
                                                                                                                ' settings passes the outer check yet skips this
                                                                                                                ' block, so it also ends in the failure callback.
                                                                                                                If Not String.IsNullOrWhiteSpace(seriesinfo.SeriesID) AndAlso seriesinfo.HasSeriesSettings Then
                                                                                                                    ' An existing series with this ID is reused and
                                                                                                                    ' updated in place; only a missing one is created
                                                                                                                    ' new.
                                                                                                                    If Not loadedcontract.SeriesList.TryGetSeries(seriesinfo.SeriesID, series) Then
                                                                                                                        'If the server indicates that the series is needed then it will not have updating markets
                                                                                                                        'or volatility active so this is the only option here to manual when first created.
                                                                                                                        series = New ModelSeriesManual(loadedcontract, seriesinfo.Firm, seriesinfo.Storage)
                                                                                                                    End If
                                                                                                                    ' Series settings are loaded before the attach hook
                                                                                                                    ' and before any profile, so profiles are created
                                                                                                                    ' against the configured series.
                                                                                                                    series.Config.LoadSettings(seriesinfo.SeriesSettings)
                                                                                                                    ' Optional shared hook, invoked only when something
                                                                                                                    ' has assigned it.
                                                                                                                    If Not Contract.AttachSeriesConfigEx Is Nothing Then
                                                                                                                        Contract.AttachSeriesConfigEx.Invoke(loadedcontract, series, series.Config.InitXML)
                                                                                                                    End If
                                                                                                                    If seriesinfo.HasProfileSettings Then
                                                                                                                        'Check expiration dates:
                                                                                                                        For Each node As XmlNode In seriesinfo.ProfileSettings
                                                                                                                            Dim profile As VolatilityProfileBase = Nothing
                                                                                                                            Dim expdate As Integer = 0
                                                                                                                            ' A missing or non-numeric ExpiryDate leaves expdate
                                                                                                                            ' at 0, so the lookup is done for expiry 0.
                                                                                                                            Integer.TryParse(XMLUtil.GetAttribute(node, "ExpiryDate", ""), expdate)
                                                                                                                            If Not series.TryGetProfile(expdate, profile) Then
                                                                                                                                ' If creation also fails, profile stays Nothing and
                                                                                                                                ' this node is skipped.
                                                                                                                                series.TryCreateProfile(node, profile)
                                                                                                                            End If
                                                                                                                            If profile IsNot Nothing Then
                                                                                                                                profile.Config.LoadSettings(node)
                                                                                                                                If Not Contract.AttachProfileConfigEx Is Nothing Then
                                                                                                                                    Contract.AttachProfileConfigEx.Invoke(loadedcontract, profile, profile.Config.InitXML)
                                                                                                                                End If
                                                                                                                            End If
                                                                                                                        Next
                                                                                                                    End If
                                                                                                                    ' The deleted flag from the message is applied
                                                                                                                    ' before UpdateSeries stores the series in the
                                                                                                                    ' contract's list.
                                                                                                                    series.SetDeleted(seriesinfo.GetSeriesDeleted())
                                                                                                                    loadedcontract.SeriesList.UpdateSeries(series)
                                                                                                                    ' Links to a parent only when a parent series ID is
                                                                                                                    ' set. If the parent contract cannot be found, the
                                                                                                                    ' series is left unlinked without any report.
                                                                                                                    If Not String.IsNullOrWhiteSpace(series.Config.LinkedParentSeriesID) Then
                                                                                                                        Dim parentcontract As Contract = loadedcontract.Host.MarketData.GetContract(series.Config.LinkedParentExchangeID, series.Config.LinkedParentContractID)
                                                                                                                        If Not parentcontract Is Nothing Then
                                                                                                                            series.LinkParent(parentcontract, series.Config.LinkedParentSeriesID, True)
                                                                                                                        End If
                                                                                                                    End If
                                                                                                                End If
                                                                                                            End If

                                                                                                            ' Success or failure depends only on whether a
                                                                                                            ' series was built.
                                                                                                            If Not series Is Nothing Then
                                                                                                                moLoadSuccess(ObjectID, series)
                                                                                                            Else
                                                                                                                moLoadFailed(ObjectID, moSeriesInfo)
                                                                                                            End If
                                                                                                            ' Releases the markets loader after the outcome has
                                                                                                            ' been reported.
                                                                                                            moContractMarketsLoader = Nothing

                                                                                                        End Sub))

                ' Starts the markets load; the outcome is reported only from the callback above.
                moContractMarketsLoader.Load()

            End If
        Catch ex As Exception
            ' The message is formatted into the trace through its own ToString.
            Trace.WriteLine(String.Format("SeriesLoader::LoadSeries [{0}] Error: [{1}]: ", moSeriesInfo, ex.ToString()), TraceLevel.Error.ToString())
        End Try

    End Sub

End Class
