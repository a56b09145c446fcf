''' <summary>
''' OrderSRAction wraps exactly one order action, either a new-order submit or a revise of an
''' existing order, behind one property set, so callers can read and edit either kind the same way;
''' each property checks for the submit first and otherwise uses the revise. Fields fixed for an
''' existing order, such as side, price type and account, are read from the revised Order and their
''' setters do nothing for a revise. SortedHashArray keeps the same objects in an ArrayList for
''' ordered, indexed access and in a Hashtable for lookup by string key; Add and Remove update both.
''' </summary>
Public Class OrderSRAction
    REM -- Class that holds a reference to either the submit or revise action

    Private moSubmit As DALLEDEX.APIPlus.OrderSubmitAction
    ''' <summary>
    ''' Each Friend constructor fills only one of these two fields, so exactly one is non-Nothing
    ''' when the object is built through them.
    ''' </summary>
    Private moRevise As DALLEDEX.APIPlus.OrderReviseAction

    Public ReadOnly Property OrderSubmitAction() As DALLEDEX.APIPlus.OrderSubmitAction
        Get
            Return moSubmit
        End Get
    End Property

    Public ReadOnly Property OrderReviseAction() As DALLEDEX.APIPlus.OrderReviseAction
        Get
            Return moRevise
        End Get
    End Property


    Public ReadOnly Property Order() As DALLEDEX.APIPlus.Order
        Get
            ' A submit action has no existing order yet, so this is Nothing for it.
            If moRevise IsNot Nothing Then Return moRevise.Order Else Return Nothing
        End Get
    End Property

    Public ReadOnly Property Account() As DALLEDEX.APIPlus.Account
        Get
            ' For a revise, the account comes from the order being revised, not from the action.
            If moSubmit IsNot Nothing Then Return moSubmit.Account Else Return moRevise.Order.Account
        End Get
    End Property
    Public ReadOnly Property Market() As DALLEDEX.APIPlus.Market
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.Market Else Return moRevise.Order.Market
        End Get
    End Property

    Public Property BuySell() As BuySell
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.BuySell Else Return moRevise.Order.BuySell
        End Get
        Set(ByVal peNewValue As BuySell)
            ' The assignment is dropped for a revise, so the getter keeps returning the existing
            ' order's side.
            If moSubmit IsNot Nothing Then moSubmit.BuySell = peNewValue
        End Set
    End Property
    Public Property PriceType() As PriceType
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.PriceType Else Return moRevise.Order.PriceType
        End Get
        Set(ByVal peNewValue As PriceType)
            If moSubmit IsNot Nothing Then moSubmit.PriceType = peNewValue
        End Set
    End Property
    Public Property TimeType() As TimeType
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.TimeType Else Return moRevise.Order.TimeType
        End Get
        Set(ByVal peNewValue As TimeType)
            If moSubmit IsNot Nothing Then moSubmit.TimeType = peNewValue
        End Set
    End Property

    Public Property Volume() As Integer
        Get
            ' Volume is editable on both kinds: a revise keeps its own pending volume apart from
            ' its Order.
            If moSubmit IsNot Nothing Then Return moSubmit.Volume Else Return moRevise.Volume
        End Get
        Set(ByVal pnNewValue As Integer)
            If moSubmit IsNot Nothing Then moSubmit.Volume = pnNewValue Else moRevise.Volume = pnNewValue
        End Set
    End Property

    Public Property LimitPrice() As Price?
        Get
            ' Prices are nullable and come from the action itself in both cases, so a revise shows
            ' its pending values rather than the order's current ones.
            If moSubmit IsNot Nothing Then Return moSubmit.LimitPrice Else Return moRevise.LimitPrice
        End Get
        Set(ByVal pdNewValue As Price?)
            If moSubmit IsNot Nothing Then moSubmit.LimitPrice = pdNewValue Else moRevise.LimitPrice = pdNewValue
        End Set
    End Property

    Public Property StopPrice() As Price?
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.StopPrice Else Return moRevise.StopPrice
        End Get
        Set(ByVal pdNewValue As Price?)
            If moSubmit IsNot Nothing Then moSubmit.StopPrice = pdNewValue Else moRevise.StopPrice = pdNewValue
        End Set
    End Property
    Public Property OpenClose() As OpenClose
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.OpenClose Else Return moRevise.Order.OpenClose
        End Get
        Set(ByVal peNewValue As OpenClose)
            If moSubmit IsNot Nothing Then moSubmit.OpenClose = peNewValue
        End Set
    End Property
    Public Property Tag() As String
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.Tag Else Return moRevise.Order.Tag
        End Get
        Set(ByVal pstrNewValue As String)
            If moSubmit IsNot Nothing Then moSubmit.Tag = pstrNewValue
        End Set
    End Property

    Public Property TrailPrice() As Price?
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.TrailPrice Else Return moRevise.TrailPrice
        End Get
        Set(ByVal pdNewValue As Price?)
            If moSubmit IsNot Nothing Then moSubmit.TrailPrice = pdNewValue Else moRevise.TrailPrice = pdNewValue
        End Set
    End Property

    Public Property Activation() As DALLEDEX.APIPlus.Activation
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.Activation Else Return moRevise.Activation
        End Get
        Set(ByVal pdNewValue As DALLEDEX.APIPlus.Activation)
            If moSubmit IsNot Nothing Then moSubmit.Activation = pdNewValue Else moRevise.Activation = pdNewValue
        End Set
    End Property

    Public ReadOnly Property IsStop() As Boolean
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.IsStop Else Return moRevise.IsStop
        End Get
    End Property

    Public ReadOnly Property IsLimit() As Boolean
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.IsLimit Else Return moRevise.IsLimit
        End Get
    End Property
    Public Function GetFullOrderTypeSummary() As String
        If moSubmit IsNot Nothing Then Return moSubmit.GetFullOrderTypeSummary() Else Return moRevise.GetFullOrderTypeSummary()
    End Function

    Public ReadOnly Property IsWorking() As Boolean
        Get
            ' A not-yet-submitted order is never reported as working.
            If moSubmit IsNot Nothing Then Return False Else Return moRevise.Order.IsWorking
        End Get
    End Property

    Public ReadOnly Property UniqueID() As String
        Get
            ' A submit action has no identifier yet, so both IDs come back as an empty string.
            If moRevise IsNot Nothing Then Return moRevise.Order.UniqueID Else Return ""
        End Get
    End Property

    Public ReadOnly Property ExchangeOrderID() As String
        Get
            If moRevise IsNot Nothing Then Return moRevise.Order.ExchangeOrderID Else Return ""
        End Get
    End Property

    Public ReadOnly Property OrderLink() As OrderLink
        Get
            ' A new order reports None as its link.
            If moSubmit IsNot Nothing Then Return OrderLink.None Else Return moRevise.Order.OrderLink
        End Get
    End Property

    Public ReadOnly Property ValidationMessages() As DALLEDEX.APIPlus.ValidationMessageList
        Get
            If moSubmit IsNot Nothing Then Return moSubmit.ValidationMessages Else Return moRevise.ValidationMessages
        End Get
    End Property

    Friend Sub New(ByVal poSubmit As DALLEDEX.APIPlus.OrderSubmitAction)
        moSubmit = poSubmit
    End Sub
    Friend Sub New(ByVal poRevise As DALLEDEX.APIPlus.OrderReviseAction)
        moRevise = poRevise
    End Sub

End Class
''' <summary>
''' Keeps insertion or sort order in mArray and key lookup in mHash; both hold the same object
''' references.
''' </summary>
Public Class SortedHashArray

    Private mArray As ArrayList
    Private mHash As Hashtable

    Public Sub New()
        mArray = New ArrayList
        mHash = New Hashtable
    End Sub

    Public Sub Clear()
        ' Both collections are cleared under the same lock that Add and Remove use.
        SyncLock Me
            mArray.Clear()
            mHash.Clear()
        End SyncLock
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            ' Index access takes no lock, and an out-of-range index throws from the ArrayList.
            If mArray IsNot Nothing Then Return mArray(index) Else Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal key As String) As Object
        Get
            ' A Hashtable indexer returns Nothing for a key it does not hold, so a missing key
            ' gives Nothing rather than an error.
            If mHash IsNot Nothing Then Return mHash(key) Else Return Nothing
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' The lock covers only getting the enumerator; changing the list while the enumeration is
        ' running makes the ArrayList enumerator throw.
        SyncLock Me
            If mArray IsNot Nothing Then
                Return mArray.GetEnumerator()
            End If
            Return Nothing
        End SyncLock
    End Function

    Public Sub Add(ByVal key As String, ByVal obj As Object)
        SyncLock (Me)
            ' The list is appended first; a duplicate key makes Hashtable.Add throw
            ' ArgumentException after obj is already in the list.
            mArray.Add(obj)
            mHash.Add(key, obj)
        End SyncLock
    End Sub

    Public Function Contains(ByVal obj As Object) As Boolean
        ' Linear scan of the list using Equals; the string overload below is picked for String
        ' arguments and checks keys instead.
        Return mArray.Contains(obj)
    End Function

    Public Function Contains(ByVal key As String) As Boolean
        Return mHash.Contains(key)
    End Function

    Public Function Count() As Integer
        ' Locks the list's SyncRoot rather than Me, which the other members lock.
        SyncLock mArray.SyncRoot
            Return mArray.Count
        End SyncLock
    End Function

    Public Sub Remove(ByVal key As String)
        SyncLock (Me)
            ' An unknown key is a no-op; otherwise ArrayList.Remove drops the first list entry
            ' equal to the keyed object.
            If mHash.Contains(key) Then
                Dim obj As Object = mHash(key)
                mHash.Remove(key)
                mArray.Remove(obj)
            End If
        End SyncLock
    End Sub

    Public Sub Sort(ByVal IComparer As System.Collections.IComparer)
        ' Reorders only the list; key lookups are unaffected because the hash holds the same
        ' references.
        mArray.Sort(IComparer)
    End Sub

    Public Sub Reverse()
        mArray.Reverse()
    End Sub
    Public Function CloneArray() As ArrayList
        ' Both clones are shallow: new containers holding the same object references.
        Return mArray.Clone
    End Function
    Public Function CloneHash() As Hashtable
        Return mHash.Clone
    End Function

End Class
