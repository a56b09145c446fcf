''' <summary>
''' Form contract data for the specified contract belonging to the firm of the
''' logged in user.
'''	<para>***Used in design templates only.</para>
''' </summary>
Public Class FirmContractData
    ''' <summary>
    ''' Server message item kept by reference. UniqueID and both firm checks read straight from it
    ''' on each call.
    ''' </summary>
    Private ReadOnly moSeries As Messages.MsgFirmContractData.SeriesItem
    ''' <summary>
    ''' Filled once by the constructor with one wrapper per message expiry, in message order.
    ''' Expiries hands out a read-only view of this same list.
    ''' </summary>
    Private ReadOnly moExpiries As New List(Of ExpiryData)
    ''' <summary>
    ''' Public read-only field set by the constructor. IsMyFirm and IsMyParentFirm reach the
    ''' logged-in user through its Host.
    ''' </summary>
    Public ReadOnly Contract As Contract

    Public ReadOnly Property UniqueID As String
        Get
            Return moSeries.UniqueID
        End Get
    End Property

    ''' <summary> 
    ''' Returns True if and only if the firm code of this Contract matches the 
    ''' logged in user's firm code. 
    ''' </summary>
    Public ReadOnly Property IsMyFirm As Boolean
        Get
            ' Evaluated on every read against Contract.Host.UserData.MasterUser, so it follows
            ' whoever is logged in at that moment; that chain must be set when it is read.
            Return moSeries.FirmID = Contract.Host.UserData.MasterUser.FirmID
        End Get
    End Property

    ''' <summary>
    ''' Returns True if and only if the parent firm code of this Contract 
    ''' matches the logged in user's parent firm code.
    ''' </summary>
    Public ReadOnly Property IsMyParentFirm As Boolean
        Get
            ' Compares the series' own FirmID with the user's ParentFirmID. It is True when the
            ' series belongs to the firm recorded as the user's parent.
            Return moSeries.FirmID = Contract.Host.UserData.MasterUser.ParentFirmID
        End Get
    End Property

    ''' <summary>
    ''' With no access modifier the property is Public. AsReadOnly wraps the list, so callers cannot
    ''' add or remove entries but do see the list the constructor built.
    ''' </summary>
    ReadOnly Property Expiries As ObjectModel.ReadOnlyCollection(Of FirmContractData.ExpiryData)
        Get
            Return moExpiries.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Friend, so only this assembly builds these objects from messages. poSeries.Expiries must not
    ''' be Nothing, because the loop enumerates it.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, ByVal poSeries As DALLEDEX.Messages.MsgFirmContractData.SeriesItem)
        Me.Contract = poContract
        moSeries = poSeries
        For Each oItem In poSeries.Expiries
            moExpiries.Add(New ExpiryData(oItem))
        Next
    End Sub

    ''' <summary>
    ''' Read-only view over one expiry item. Each property returns the item's value at the time of
    ''' the call.
    ''' </summary>
    Public Class ExpiryData
        Private ReadOnly moSrc As DALLEDEX.Messages.MsgFirmContractData.ExpiryItem

        ''' <summary>
        ''' Passed through as the integer the message carries, with no conversion to a date.
        ''' </summary>
        ReadOnly Property ExpiryDate As Integer
            Get
                Return moSrc.ExpiryDate
            End Get
        End Property

        ReadOnly Property Data As String
            Get
                Return moSrc.Data
            End Get
        End Property

        ReadOnly Property Deleted As DALLEDEX.Messages.Deleted
            Get
                Return moSrc.Deleted
            End Get
        End Property

        ReadOnly Property Username As String
            Get
                Return moSrc.UserName
            End Get
        End Property

        ReadOnly Property UpdateTime As DateTime
            Get
                Return moSrc.UpdateTime
            End Get
        End Property


        ''' <summary>
        ''' Keeps the item reference rather than copying its fields.
        ''' </summary>
        Friend Sub New(ByVal poSrc As DALLEDEX.Messages.MsgFirmContractData.ExpiryItem)
            moSrc = poSrc
        End Sub
    End Class
End Class

''' <summary> Form contract data history for the specified series, both current entry and archived entries. </summary>
Public Class FirmContractDataHistory
    ''' <summary>
    ''' Not declared ReadOnly, but this class assigns these fields only in its constructor.
    ''' </summary>
    Private moSeries As DALLEDEX.Messages.MsgFirmContractDataHistory.SeriesItem
    Private moContract As Contract
    Private moExpiries As New List(Of Expiry)
    ''' <summary>
    ''' Wraps one history entry. Compared with ExpiryData it also exposes the entry's trade date,
    ''' update type and update user. With no modifier, this nested class is Public.
    ''' </summary>
    Class Expiry

        Private moItem As DALLEDEX.Messages.MsgFirmContractDataHistory.ExpiryItem

        Friend Sub New(ByVal poItem As DALLEDEX.Messages.MsgFirmContractDataHistory.ExpiryItem)
            moItem = poItem
        End Sub

        Public ReadOnly Property ExpiryDate As Integer
            Get
                Return moItem.ExpiryDate
            End Get
        End Property

        ''' <summary>
        ''' Trade date carried by this history entry, returned as the message delivered it.
        ''' </summary>
        Public ReadOnly Property TradeDate As Date
            Get
                Return moItem.TradeDate
            End Get
        End Property

        Public ReadOnly Property UpdateTime As DateTime
            Get
                Return moItem.UpdateTime
            End Get
        End Property

        Public ReadOnly Property UpdateType As String
            Get
                Return moItem.UpdateType
            End Get
        End Property

        Public ReadOnly Property UpdateUser As String
            Get
                Return moItem.UpdateUser
            End Get
        End Property

        Public ReadOnly Property Data As String
            Get
                Return moItem.Data
            End Get
        End Property

        Public ReadOnly Property Deleted As DALLEDEX.Messages.Deleted
            Get
                Return moItem.Deleted
            End Get
        End Property
    End Class

    Public ReadOnly Property UniqueID As String
        Get
            Return moSeries.UniqueID
        End Get
    End Property

    Public ReadOnly Property Contract As Contract
        Get
            Return moContract
        End Get
    End Property

    ''' <summary>
    ''' Read-only wrapper over the list the constructor built, in message order.
    ''' </summary>
    Public ReadOnly Property Expiries As System.Collections.ObjectModel.ReadOnlyCollection(Of Expiry)
        Get
            Return moExpiries.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Creates one Expiry per message expiry item; poSeries.Expiries must not be Nothing.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, ByVal poSeries As DALLEDEX.Messages.MsgFirmContractDataHistory.SeriesItem)
        moContract = poContract
        moSeries = poSeries
        For Each oItem In poSeries.Expiries
            moExpiries.Add(New Expiry(oItem))
        Next
    End Sub
End Class

''' <summary> User contract data for the specified contract. </summary>
Public Class UserContractData
    ''' <summary>
    ''' Built the same way as FirmContractData, from a user contract data message, but without the
    ''' firm checks.
    ''' </summary>
    Private ReadOnly moSeries As Messages.MsgUserContractData.SeriesItem
    Private ReadOnly moExpiries As New List(Of ExpiryData)
    Public ReadOnly Contract As Contract

    Public ReadOnly Property UniqueID As String
        Get
            Return moSeries.UniqueID
        End Get
    End Property

    ReadOnly Property Expiries As ObjectModel.ReadOnlyCollection(Of UserContractData.ExpiryData)
        Get
            Return moExpiries.AsReadOnly
        End Get
    End Property

    Friend Sub New(ByVal poContract As Contract, ByVal poSeries As DALLEDEX.Messages.MsgUserContractData.SeriesItem)
        Me.Contract = poContract
        moSeries = poSeries
        For Each oItem In poSeries.Expiries
            moExpiries.Add(New ExpiryData(oItem))
        Next
    End Sub

    ''' <summary>
    ''' Exposes only ExpiryDate, Data and Deleted, each read from the message item on every call.
    ''' </summary>
    Public Class ExpiryData
        Private ReadOnly moSrc As DALLEDEX.Messages.MsgUserContractData.ExpiryItem

        ReadOnly Property ExpiryDate As Integer
            Get
                Return moSrc.ExpiryDate
            End Get
        End Property

        ReadOnly Property Data As String
            Get
                Return moSrc.Data
            End Get
        End Property

        ReadOnly Property Deleted As DALLEDEX.Messages.Deleted
            Get
                Return moSrc.Deleted
            End Get
        End Property


        Friend Sub New(ByVal poSrc As DALLEDEX.Messages.MsgUserContractData.ExpiryItem)
            moSrc = poSrc
        End Sub
    End Class
End Class

''' <summary> Get user contract data history for the specified contract, both current entry and archived entries. </summary>
Public Class UserContractDataHistory
    ''' <summary>
    ''' Follows the same pattern as FirmContractDataHistory, over user contract history message
    ''' items, with fields set only in the constructor.
    ''' </summary>
    Private moSeries As DALLEDEX.Messages.MsgUserContractDataHistory.SeriesItem
    Private moContract As Contract
    Private moExpiries As New List(Of Expiry)
    ''' <summary>
    ''' Public nested wrapper whose properties read the history item directly, including its trade
    ''' date, update type and update user.
    ''' </summary>
    Class Expiry

        Private moItem As DALLEDEX.Messages.MsgUserContractDataHistory.ExpiryItem

        Friend Sub New(ByVal poItem As DALLEDEX.Messages.MsgUserContractDataHistory.ExpiryItem)
            moItem = poItem
        End Sub

        Public ReadOnly Property ExpiryDate As Integer
            Get
                Return moItem.ExpiryDate
            End Get
        End Property

        Public ReadOnly Property TradeDate As Date
            Get
                Return moItem.TradeDate
            End Get
        End Property

        Public ReadOnly Property UpdateTime As DateTime
            Get
                Return moItem.UpdateTime
            End Get
        End Property

        Public ReadOnly Property UpdateType As String
            Get
                Return moItem.UpdateType
            End Get
        End Property

        Public ReadOnly Property UpdateUser As String
            Get
                Return moItem.UpdateUser
            End Get
        End Property

        Public ReadOnly Property Data As String
            Get
                Return moItem.Data
            End Get
        End Property

        Public ReadOnly Property Deleted As DALLEDEX.Messages.Deleted
            Get
                Return moItem.Deleted
            End Get
        End Property
    End Class

    Public ReadOnly Property UniqueID As String
        Get
            Return moSeries.UniqueID
        End Get
    End Property

    Public ReadOnly Property Contract As Contract
        Get
            Return moContract
        End Get
    End Property

    Public ReadOnly Property Expiries As System.Collections.ObjectModel.ReadOnlyCollection(Of Expiry)
        Get
            Return moExpiries.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Builds one Expiry per message item, keeping message order; poSeries.Expiries must be
    ''' enumerable.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, ByVal poSeries As DALLEDEX.Messages.MsgUserContractDataHistory.SeriesItem)
        moContract = poContract
        moSeries = poSeries
        For Each oItem In poSeries.Expiries
            moExpiries.Add(New Expiry(oItem))
        Next
    End Sub
End Class
