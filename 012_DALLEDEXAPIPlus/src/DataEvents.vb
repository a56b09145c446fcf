' Groups the per-expiry items of one contract series message by expiry date and pulls the series,
' profile and key-value XML settings out of their data. Each of the four constructors takes a
' different message's expiry list but runs the same steps. It fills the dictionary first, then
' runs the three Try* scans, which enumerate the class itself, and finally reads Name,
' LinkedSeries and LastUpdate from the series node. That order matters, because the attribute
' reads depend on SeriesSettings already being set. ConfigEventArgs carries a property name and
' its new value for a configuration event.
Imports System.Xml
Imports T4Connection
Imports DALLEDEX.Messages

''' <summary>
''' Stores the message information for a Series (by Expiry), plus its Series, Profile and Key Value settings.
''' </summary>
Public Class SeriesMessageInfo
    Implements IEnumerable(Of ExpiryMessageInfo)

    ''' <summary>
    ''' Keyed by each item's ExpiryDate. A repeated date overwrites the earlier entry, so the last
    ''' item for that date is kept. Key 0 is treated by GetSeriesDeleted as the entry that holds the
    ''' series-level state.
    ''' </summary>
    Private moExpiryList As New Dictionary(Of Integer, ExpiryMessageInfo)

    Public Property SeriesID() As String
    Public Property Name As String
    Public Property LastUpdate As DateTime
    Public Property LinkedSeries As String
    Public Property Firm() As String
    Public Property Storage As MarketDataStorageType
    Public Property ContractID As String
    Public Property ExchangeID As String
    ''' <summary>
    ''' These flags record whether the matching Try* scan found anything. When a flag is False, the
    ''' settings property beside it is left at its default (Nothing) and was not assigned.
    ''' </summary>
    Public Property HasSeriesSettings() As Boolean
    Public Property HasProfileSettings() As Boolean
    Public Property HasKeyValues() As Boolean
    Public Property SeriesSettings As XmlNode
    Public Property ProfileSettings As List(Of XmlNode)
    Public Property KeyValueSettings As XmlNode
    Public Property KeyValueUpdateTime As DateTime

    ''' <summary>
    ''' Builds from a user contract history message. Passing the properties ByRef to the Try*
    ''' methods copies the found value back into each property when the call returns.
    ''' </summary>
    Public Sub New(ByVal uniqueid As String, ByVal firm As String, ByVal storage As MarketDataStorageType, ByVal exchangeid As String, ByVal contractid As String, msgexpiries As List(Of MsgUserContractDataHistory.ExpiryItem))
        Me.SeriesID = uniqueid
        Me.Firm = firm
        Me.Storage = storage
        Me.ExchangeID = exchangeid
        Me.ContractID = contractid

        For Each sMsgExpiry As MsgUserContractDataHistory.ExpiryItem In msgexpiries
            Me.moExpiryList(sMsgExpiry.ExpiryDate) = New ExpiryMessageInfo(sMsgExpiry)
        Next

        Me.HasSeriesSettings = Me.TryGetSeriesXML(SeriesSettings)
        Me.HasProfileSettings = Me.TryGetProfileXML(ProfileSettings)
        Me.HasKeyValues = Me.TryGetKeyValuesXML(Me.KeyValueSettings, Me.KeyValueUpdateTime)

        Me.Name = XMLUtil.GetAttribute(Me.SeriesSettings, "Name", "")
        Me.LinkedSeries = XMLUtil.GetAttribute(Me.SeriesSettings, "LinkedSeries", "")
        ' LastUpdate is stored as a tick count, not as a formatted date. A value of "0" gives New
        ' DateTime(0), which equals DateTime.MinValue. A missing or non-numeric value gives
        ' MinValue as well.
        Dim sTimeTicks As String = XMLUtil.GetAttribute(Me.SeriesSettings, "LastUpdate", "")
        Dim dTimeTicks As Long = 0
        If Long.TryParse(sTimeTicks, dTimeTicks) Then
            Me.LastUpdate = New DateTime(dTimeTicks)
        Else
            Me.LastUpdate = DateTime.MinValue
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the constructor above, applied to the firm contract history message's expiry
    ''' items.
    ''' </summary>
    Public Sub New(ByVal uniqueid As String, ByVal firm As String, ByVal storage As MarketDataStorageType, ByVal exchangeid As String, ByVal contractid As String, msgexpiries As List(Of MsgFirmContractDataHistory.ExpiryItem))
        Me.SeriesID = uniqueid
        Me.Firm = firm
        Me.Storage = storage
        Me.ExchangeID = exchangeid
        Me.ContractID = contractid

        For Each sMsgExpiry As MsgFirmContractDataHistory.ExpiryItem In msgexpiries
            Me.moExpiryList(sMsgExpiry.ExpiryDate) = New ExpiryMessageInfo(sMsgExpiry)
        Next

        Me.HasSeriesSettings = Me.TryGetSeriesXML(SeriesSettings)
        Me.HasProfileSettings = Me.TryGetProfileXML(ProfileSettings)
        Me.HasKeyValues = Me.TryGetKeyValuesXML(Me.KeyValueSettings, Me.KeyValueUpdateTime)

        Me.Name = XMLUtil.GetAttribute(Me.SeriesSettings, "Name", "")
        Me.LinkedSeries = XMLUtil.GetAttribute(Me.SeriesSettings, "LinkedSeries", "")
        Dim sTimeTicks As String = XMLUtil.GetAttribute(Me.SeriesSettings, "LastUpdate", "")
        Dim dTimeTicks As Long = 0
        If Long.TryParse(sTimeTicks, dTimeTicks) Then
            Me.LastUpdate = New DateTime(dTimeTicks)
        Else
            Me.LastUpdate = DateTime.MinValue
        End If
    End Sub

    ''' <summary>
    ''' Same steps, applied to the firm contract data message's expiry items.
    ''' </summary>
    Public Sub New(ByVal uniqueid As String, ByVal firm As String, ByVal storage As MarketDataStorageType, ByVal exchangeid As String, ByVal contractid As String, msgexpiries As List(Of MsgFirmContractData.ExpiryItem))
        Me.SeriesID = uniqueid
        Me.Firm = firm
        Me.Storage = storage
        Me.ExchangeID = exchangeid
        Me.ContractID = contractid

        For Each sMsgExpiry As MsgFirmContractData.ExpiryItem In msgexpiries
            Me.moExpiryList(sMsgExpiry.ExpiryDate) = New ExpiryMessageInfo(sMsgExpiry)
        Next

        Me.HasSeriesSettings = Me.TryGetSeriesXML(SeriesSettings)
        Me.HasProfileSettings = Me.TryGetProfileXML(ProfileSettings)
        Me.HasKeyValues = Me.TryGetKeyValuesXML(Me.KeyValueSettings, Me.KeyValueUpdateTime)

        Me.Name = XMLUtil.GetAttribute(Me.SeriesSettings, "Name", "")
        Me.LinkedSeries = XMLUtil.GetAttribute(Me.SeriesSettings, "LinkedSeries", "")
        Dim sTimeTicks As String = XMLUtil.GetAttribute(Me.SeriesSettings, "LastUpdate", "")
        Dim dTimeTicks As Long = 0
        If Long.TryParse(sTimeTicks, dTimeTicks) Then
            Me.LastUpdate = New DateTime(dTimeTicks)
        Else
            Me.LastUpdate = DateTime.MinValue
        End If
    End Sub

    ''' <summary>
    ''' Same steps, applied to the user contract data message's expiry items.
    ''' </summary>
    Public Sub New(ByVal uniqueid As String, ByVal firm As String, ByVal storage As MarketDataStorageType, ByVal exchangeid As String, ByVal contractid As String, msgexpiries As List(Of MsgUserContractData.ExpiryItem))
        Me.SeriesID = uniqueid
        Me.Firm = firm
        Me.Storage = storage
        Me.ExchangeID = exchangeid
        Me.ContractID = contractid

        For Each sMsgExpiry As MsgUserContractData.ExpiryItem In msgexpiries
            Me.moExpiryList(sMsgExpiry.ExpiryDate) = New ExpiryMessageInfo(sMsgExpiry)
        Next

        Me.HasSeriesSettings = Me.TryGetSeriesXML(SeriesSettings)
        Me.HasProfileSettings = Me.TryGetProfileXML(ProfileSettings)
        Me.HasKeyValues = Me.TryGetKeyValuesXML(Me.KeyValueSettings, Me.KeyValueUpdateTime)

        Me.Name = XMLUtil.GetAttribute(Me.SeriesSettings, "Name", "")
        Me.LinkedSeries = XMLUtil.GetAttribute(Me.SeriesSettings, "LinkedSeries", "")
        Dim sTimeTicks As String = XMLUtil.GetAttribute(Me.SeriesSettings, "LastUpdate", "")
        Dim dTimeTicks As Long = 0
        If Long.TryParse(sTimeTicks, dTimeTicks) Then
            Me.LastUpdate = New DateTime(dTimeTicks)
        Else
            Me.LastUpdate = DateTime.MinValue
        End If
    End Sub

#Region " Enumerator "

    ''' <summary>
    ''' Yields the dictionary values, so "For Each ... In Me" in the Try* methods walks every expiry
    ''' item in dictionary order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ExpiryMessageInfo) Implements System.Collections.Generic.IEnumerable(Of ExpiryMessageInfo).GetEnumerator

        Return Me.moExpiryList.Values.GetEnumerator

    End Function

    ''' <summary>
    ''' Non-generic form required by IEnumerable. It returns the same value enumerator as the
    ''' generic form.
    ''' </summary>
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        Return Me.moExpiryList.Values.GetEnumerator

    End Function

#End Region
    ''' <summary>
    ''' Takes the Deleted state from the expiry keyed 0 if there is one. Otherwise it takes the
    ''' first item enumerated. With no items at all, the result stays Deleted.Active.
    ''' </summary>
    Public Function GetSeriesDeleted() As Deleted

        Dim bResult As Boolean = False

        Dim sResult As Deleted = Deleted.Active
        Dim sTemp As ExpiryMessageInfo = Nothing
        If Me.moExpiryList.TryGetValue(0, sTemp) Then
            sResult = sTemp.Deleted
        Else
            For Each sTemp In Me.moExpiryList.Values
                sResult = sTemp.Deleted
                Exit For
            Next
        End If

        Return sResult

    End Function

    ''' <summary>
    ''' Scans every item and keeps the last ModelSeries node that has a Name attribute, so a later
    ''' match replaces an earlier one. Items with blank Data are skipped.
    ''' </summary>
    Private Function TryGetSeriesXML(ByRef seriessettings As XmlNode) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sTempDoc As New XmlDocument
            For Each sTemp As ExpiryMessageInfo In Me
                If String.IsNullOrWhiteSpace(sTemp.Data) Then Continue For
                ' Malformed XML throws here and ends the whole scan. A node already found is still
                ' returned with True, because the catch only logs the error.
                sTempDoc.LoadXml(sTemp.Data)
                Dim sSettings As XmlNode = sTempDoc.SelectSingleNode("descendant-or-self::ModelSeries")
                If (sSettings IsNot Nothing) AndAlso (sSettings.Attributes("Name") IsNot Nothing) Then
                    seriessettings = sSettings
                    bResult = True
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("SeriesMessageInfo::TryGetSeriesXML Error: [{0}]: ", ex.ToString), "Error")
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Collects the first Profile node from each item's data. There is at most one per item, so two
    ''' items each holding a Profile give a list of two. The result is True only when the list is
    ''' non-empty.
    ''' </summary>
    Private Function TryGetProfileXML(ByRef profilesettings As List(Of XmlNode)) As Boolean

        Dim bResult As Boolean = False

        Dim sUniqueID As String = XMLUtil.GetAttribute(Me.SeriesSettings, "Name", "")
        Try
            Dim sList As New List(Of XmlNode)
            Dim sTempDoc As New XmlDocument
            For Each sTemp As ExpiryMessageInfo In Me
                If String.IsNullOrWhiteSpace(sTemp.Data) Then Continue For
                ' If this load throws, the catch skips the assignment below. The ByRef list is
                ' then left untouched, even if earlier items had matched.
                sTempDoc.LoadXml(sTemp.Data)
                Dim sSettings As XmlNode = sTempDoc.SelectSingleNode("descendant-or-self::Profile")
                If (sSettings IsNot Nothing) Then
                    sList.Add(sSettings)
                End If
            Next
            If sList.Count > 0 Then
                profilesettings = sList
                bResult = True
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("SeriesMessageInfo::TryGetProfileXML Error: [{0}]: ", ex.ToString), "Error")
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Picks the KeyValues node with at least one attribute from the item with the latest
    ''' UpdateTime. For example, with matches at 10:00 and 11:00, the 11:00 node and time are
    ''' returned, whatever the enumeration order.
    ''' </summary>
    Private Function TryGetKeyValuesXML(ByRef keyvalues As XmlNode, ByRef updatetime As DateTime) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sTempDoc As New XmlDocument
            ' Empty until the first match. That lets the first qualifying node be accepted without
            ' a comparison.
            Dim sLastUpdate As New Nullable(Of DateTime)
            For Each sTemp As ExpiryMessageInfo In Me
                If Not String.IsNullOrWhiteSpace(sTemp.Data) Then
                    sTempDoc.LoadXml(sTemp.Data)

                    Dim sSettings As XmlNode = sTempDoc.SelectSingleNode("descendant-or-self::KeyValues")
                    If (sSettings IsNot Nothing) AndAlso (sSettings.Attributes.Count > 0) Then
                        ' A strictly greater test, so when two items share the same UpdateTime the
                        ' one enumerated first is kept.
                        If Not sLastUpdate.HasValue OrElse sTemp.UpdateTime > sLastUpdate.Value Then
                            keyvalues = sSettings
                            sLastUpdate = sTemp.UpdateTime
                            updatetime = sTemp.UpdateTime
                            bResult = True
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("SeriesMessageInfo::TryGetKeyValuesXML Error: [{0}]: ", ex.ToString), "Error")
        End Try

        Return bResult

    End Function
End Class

''' <summary>
''' Event data naming a configuration property and its new value. Value is typed Object, so
''' receivers must cast it to the type they expect for that property name.
''' </summary>
Public Class ConfigEventArgs
    Inherits System.EventArgs

    Public PropertyName As String = ""
    Public Value As Object = Nothing

    Public Sub New(propertyname As String, value As Object)

        Me.PropertyName = propertyname
        Me.Value = value

    End Sub
End Class
