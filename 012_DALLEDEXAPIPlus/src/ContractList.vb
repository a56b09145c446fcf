' Holds an exchange's contracts in a Hashtable keyed by ContractID and offers exact and
' case-insensitive lookup, plain, sorted and permission-filtered views, and copy helpers. The list
' also forwards each member contract's series and user-data events as its own. Incoming messages
' are routed to a contract by the ContractID they carry. The subclasses build their own membership
' through the protected Add and Remove. ContractListReal creates or completes contracts from
' contract-detail messages and raises ContractUpdate for each one through RaiseUpdate.
Imports DALLEDEX.Messages
Public MustInherit Class ContractList

#Region "Events"
  Public Event ContractUpdate(poContractList As ContractList, poContract As Contract)
  Public Event ContractSeriesUpdate(contract As Contract, series As ModelSeriesBase)
  Public Event ContractSeriesChanged(contract As Contract, e As ContractSeriesChangedEventArgs)
  Public Event ContractUserDataUpdate(contract As Contract)
#End Region

#Region "Public Methods"

  ''' <summary>
  ''' A derived class cannot raise a base-class event directly in VB, so subclasses go through this
  ''' method to raise ContractUpdate.
  ''' </summary>
  Protected Sub RaiseUpdate(poContract As Contract)
    RaiseEvent ContractUpdate(Me,poContract)
  End Sub

  Protected Sub New(poHost As Host,poExchange As Exchange)
    moHost=poHost
    moExchange=poExchange
  End Sub

  Public ReadOnly Property Host As Host
    Get
      Return moHost
    End Get
  End Property

  Public ReadOnly Property Exchange As Exchange
    Get
      Return moExchange
    End Get
  End Property

  Default Public ReadOnly Property Item(ContractID As String) As Contract
    Get
      ' A Hashtable returns Nothing for a missing key, so an unknown ID gives Nothing rather than
      ' an exception.
      Return CType(moHash(ContractID), Contract)
    End Get
  End Property
  ''' <summary>
  ''' Tries an exact match first, then scans every entry comparing upper-cased keys. For example,
  ''' "abc" misses a stored "ABC" exactly, but then matches because both upper-case to "ABC". The
  ''' first match in hash order is returned.
  ''' </summary>
  Default Public ReadOnly Property Item(ContractID As String,pbCaseInsensitive As Boolean) As Contract
    Get
      Dim loItem As Contract= CType(moHash(ContractID),Contract)
      If loItem Is Nothing AndAlso pbCaseInsensitive Then
        Dim lsContractID As String = ContractID.ToUpper
        Dim hashit As IDictionaryEnumerator = Me.moHash.GetEnumerator
        While hashit.MoveNext

          Dim lpKvp As DictionaryEntry = CType(hashit.Current, DictionaryEntry)
          If CStr(lpKvp.Key).ToUpper = lsContractID Then
            Return CType(lpKvp.Value, Contract)
          End If
        End While
      End If
      Return loItem
    End Get
  End Property

  Public Function Contains(ContractID As String) As Boolean
    ' This check is exact and case-sensitive, unlike the case-insensitive Item overload.
    Return moHash.Contains(ContractID)
  End Function

  Public ReadOnly Property Count As Integer
    Get
      Return moHash.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    ' Enumerates the contracts themselves, not the key/value entries, in no fixed order.
    Return Me.moHash.Values.GetEnumerator()
  End Function

  Public Function Clone() As Hashtable
    ' Returns a shallow copy of the table, keyed by ContractID, with the same Contract objects as
    ' values.
    Return CType(moHash.Clone(),Hashtable)
  End Function

  Public Sub CopyTo(array As System.Array, index As Integer)
    ' A Hashtable copies DictionaryEntry items, so the array receives entries, not Contract
    ' objects.
    moHash.CopyTo(array,index)
  End Sub

  Public ReadOnly Property IsSynchronized As Boolean
    Get
      Return moHash.IsSynchronized
    End Get
  End Property

  Public Function GetSortedList() As ArrayList
    Dim loList As New ArrayList(Me.moHash.Values)
    ' ContractComparer decides the order.
    loList.Sort(New ContractComparer())
    Return loList
  End Function

  Public Function GetSortedList(pbPermissionedOnly As Boolean) As ArrayList

    ' Filtering happens only when both the flag is set and the exchange is Permissioned. Flag True
    ' on a non-permissioned exchange returns every contract, sorted.
    If pbPermissionedOnly AndAlso Me.Exchange.MarketDataType = MarketDataType.Permissioned Then
      Dim loList As New ArrayList
      For Each loContract As Contract In Me.moHash.Values
        If MarketUtil.IsEMiniContract(loContract.InternalDescription) Then
          loList.Add(loContract)
        End If
      Next

      loList.Sort(New ContractComparer())
      Return loList
    Else
      Return Me.GetSortedList
    End If
  End Function


  ''' <summary>
  ''' Unlike GetSortedList, the result here is in hash order. A Permissioned exchange keeps only
  ''' contracts that IsEMiniContract accepts by InternalDescription; otherwise every contract is
  ''' returned.
  ''' </summary>
  Public Function GetPermissionedList() As ArrayList
    If Me.Exchange.MarketDataType = MarketDataType.Permissioned Then
      Dim lList As New ArrayList
      Dim lloIter As System.Collections.IEnumerator = Me.moHash.Values.GetEnumerator
      While lloIter.MoveNext
        Dim loItem As Contract = CType(lloIter.Current, Contract)
        If MarketUtil.IsEMiniContract(loItem.InternalDescription) Then
          lList.Add(loItem)
        End If
      End While
      Return lList
    Else

      Dim lList As New ArrayList
      Dim lloIter As System.Collections.IEnumerator = Me.moHash.Values.GetEnumerator
      While lloIter.MoveNext
        Dim loItem As Contract = CType(lloIter.Current, Contract)
        lList.Add(loItem)
      End While
      Return lList
    End If
  End Function

  Protected Sub Add(poContract As Contract)
    ' A contract whose ContractID is already present is ignored, so its handlers are never
    ' attached twice.
    If Not moHash.Contains(poContract.ContractID) Then
      moHash.Add(poContract.ContractID,poContract)
      AddHandler poContract.ContractSeriesUpdate,AddressOf ContractSeriesUpdateHandler
      AddHandler poContract.ContractUserDataUpdate,AddressOf ContractUserDataUpdateHandler
      AddHandler poContract.ContractSeriesChanged,AddressOf ContractSeriesChangedHandler
    End If
  End Sub

  Protected Sub Remove(poContract As Contract)
    ' Handlers are detached only when the contract was in the list, which mirrors Add.
    If moHash.Contains(poContract.ContractID) Then
      moHash.Remove(poContract.ContractID)
      RemoveHandler poContract.ContractSeriesUpdate,AddressOf ContractSeriesUpdateHandler
      RemoveHandler poContract.ContractUserDataUpdate,AddressOf ContractUserDataUpdateHandler
      RemoveHandler poContract.ContractSeriesChanged,AddressOf ContractSeriesChangedHandler
    End If
  End Sub

  Private Sub ContractSeriesUpdateHandler(contract As Contract, series As ModelSeriesBase)
    RaiseEvent ContractSeriesUpdate(contract, series)
  End Sub

  Private Sub ContractUserDataUpdateHandler(contract As Contract)
    RaiseEvent ContractUserDataUpdate(contract)
  End Sub

  Private Sub ContractSeriesChangedHandler(contract As Contract, e As ContractSeriesChangedEventArgs)
    RaiseEvent ContractSeriesChanged(contract, e)
  End Sub

  Friend Sub Message(poMessage As Message)
    Try
      Dim lsContractID As String=""

      ' Only the listed message types supply a ContractID. MsgContractDetailsMulti and any other
      ' type leave the ID empty and still go through the lookup below.
      Select Case poMessage.MessageType
        Case MessageType.MsgContractSnapshotResponseD
          lsContractID = CType(poMessage, MsgContractSnapshotResponseD).ContractID
        Case MessageType.MsgContractTradeD2
          lsContractID = CType(poMessage, MsgContractTradeD2).ContractID
        Case MessageType.MsgContractQuoteD
          lsContractID = CType(poMessage, MsgContractQuoteD).ContractID
        Case MessageType.MsgContractSkew
          lsContractID = CType(poMessage, MsgContractSkew).ContractID
        Case MessageType.MsgContractSkew2
          lsContractID = CType(poMessage, MsgContractSkew2).ContractID
        Case MessageType.MsgContractDetailsMulti
          'Sent in TRANSACTION Thread 
      End Select

      ' Uses the exact, case-sensitive indexer. A missing contract is traced, and any exception is
      ' logged rather than passed to the caller.
      Dim loContract As Contract=Me(lsContractID)
      If loContract IsNot Nothing Then
        loContract.Message(poMessage)
      Else
        Trace.WriteLine("ContractList::Message Contract not found: " & lsContractID, "T4APIPlus")
      End If
    Catch ex As Exception
      Trace.WriteLine(String.Format("ContractList::Message Error : {0}", ex.ToString()),"Error")
    End Try
  End Sub

  Friend Sub InitialiseConnectionData()
    For Each loContract As Contract In Me.moHash.Values
      loContract.InitialiseConnectionData()
    Next
  End Sub

  Friend Sub DeInitialiseConnectionData()
    For Each loContract As Contract In Me.moHash.Values
      loContract.DeInitialiseConnectionData()
    Next
  End Sub

#End Region

#Region "Private Members"
  Private moHost As Host
  Private moExchange As Exchange
  Private moHash As New Hashtable
#End Region


End Class
  
  ''' <summary>
  ''' Builds its membership from contract-detail messages coming in from the host.
  ''' </summary>
  Public Class ContractListReal
  Inherits ContractList
  Friend Sub New(poHost As Host,poExchange As Exchange)
    MyBase.New(poHost,poExchange)
  End Sub

  #Region "Friend Methods"
  Friend Sub ProcessContractDetails(poMessage As Message)
    Dim loMessage As MsgContractDetails2 = CType(poMessage, MsgContractDetails2)
    Dim loContract As Contract= Me(loMessage.ContractID)

    ' An unknown ID creates and adds a ContractReal. A known contract is updated only while its
    ' Type is still None, so later details for a complete contract are ignored. An update is
    ' raised in every case.
    If loContract Is Nothing Then
      loContract=New ContractReal(Host,Exchange,loMessage)
      Add(loContract)
    Else
      If loContract.Type=MarketType.None Then
        DirectCast(loContract, ContractReal).ProcessContractDetails(loMessage)
      End If
    End If
    RaiseUpdate(loContract)
  End Sub

  Friend Sub ProcessContractDetailsMulti(poMessage As Message)
    Dim loMessage As MsgContractDetailsMulti=CType(poMessage, MsgContractDetailsMulti)
    ' Each inner message goes through ProcessContractDetails in turn, so each one raises its own
    ' ContractUpdate.
    For Each lpContractDetails As Message In loMessage
      ProcessContractDetails(lpContractDetails)
    Next
  End Sub

  #End Region

End Class
Public Class ContractListSynthetic
  Inherits ContractList

  Private moSyncCtl As New SyncController("T4APIPlus.ContractListSynthetic")

  Friend Sub New(poHost As Host,poExchange As Exchange)
    MyBase.New(poHost,poExchange)
  End Sub
End Class
