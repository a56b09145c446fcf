' Defines the abstract base for exchanges, a comparer that orders exchanges by description, and a
' display wrapper that formats an exchange's description for the user. Subclasses supply the
' identity, the contracts and the capability flags. The base stores the host and the market type,
' and creates one ExchangeDisplay for each exchange in its constructor. Contract events reach
' listeners on the exchange through the protected handler methods. Connection setup and teardown
' are passed on to the exchange's contract list.
Imports System.Drawing

Public MustInherit Class Exchange
    Implements IComparable, IComparable(Of Exchange)

#Region " Exchange Data "

    ' the following are common to each form of exchange
    Public MustOverride ReadOnly Property ExchangeID() As String
    Public MustOverride ReadOnly Property Description() As String

    Public MustOverride ReadOnly Property Contracts() As ContractList
    Public MustOverride ReadOnly Property Enabled() As Boolean

    Public MustOverride ReadOnly Property MarketDataType() As MarketDataType
    Public MustOverride ReadOnly Property ContractType() As ContractType
    Public MustOverride ReadOnly Property UDS() As Boolean
    Public MustOverride ReadOnly Property ClearingExchange() As String

    Public Event ContractSeriesUpdate(contract As Contract, series As ModelSeriesBase)
    Public Event ContractUserDataUpdate(contract As Contract)

#End Region

#Region " Construction "

    Private moHost As Host
    Private menType As MarketType
    Private moDisplay As ExchangeDisplay

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Type() As MarketType
        Get
            Return menType
        End Get
    End Property

    Public ReadOnly Property Display() As ExchangeDisplay
        Get
            Return moDisplay
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Description
    End Function

    Protected Sub New(ByVal poHost As Host, ByVal penType As MarketType)
        moHost = poHost
        menType = penType
        ' This runs before the derived constructor body. That is harmless here because
        ' ExchangeDisplay only stores the reference and reads no overridden members.
        moDisplay = New ExchangeDisplay(moHost, Me)
    End Sub

#End Region

#Region " Events "
    ''' <summary>
    ''' This is the event that will be raised where the exchange has obtained a new
    ''' contract series
    ''' </summary>
    ''' <param name="contract"></param>
    Public Event ContractSeriesChanged(contract As Contract, e As ContractSeriesChangedEventArgs)

    ''' <summary>
    ''' A VB event can only be raised from the class that declares it, so subclasses call these
    ''' handlers to raise the base events.
    ''' </summary>
    Protected Sub ContractSeriesUpdateHandler(ByVal contract As Contract, ByVal series As ModelSeriesBase)
        RaiseEvent ContractSeriesUpdate(contract, series)
    End Sub

    Protected Sub ContractUserDataUpdateHandler(ByVal contract As Contract)
        RaiseEvent ContractUserDataUpdate(contract)
    End Sub

    Protected Sub ContractSeriesChangedHandler(contract As Contract, e As ContractSeriesChangedEventArgs)
        RaiseEvent ContractSeriesChanged(contract, e)
    End Sub

#Region " Connection Data "

    ' This function is called during the getmarketdefinitioncomplete
    Friend Sub InitialiseConnectionData()
        Contracts.InitialiseConnectionData()
    End Sub

    ' this function is called on disconnect
    Friend Sub DeInitialiseConnectionData()
        Contracts.DeInitialiseConnectionData()
    End Sub
#End Region

#End Region

#Region " IComparable Interface "
    Public Overloads Function CompareTo(ByVal other As Exchange) As Integer Implements IComparable(Of Exchange).CompareTo
        ' A non-null exchange sorts before Nothing.
        If other Is Nothing Then Return -1
        If Object.ReferenceEquals(other, Me) Then Return 0

        Try
            ' An exception while comparing descriptions, for example when Description is Nothing,
            ' is logged, and the comparison falls through to ExchangeID.
            Dim nComp As Integer = Description.CompareTo(other.Description)
            If nComp <> 0 Then Return nComp
        Catch ex As Exception
            Trace.WriteLine(String.Format("Exchange::CompareTo [{0}] Error comparing to exchange: [{1}]: {2}", ExchangeID, other.ExchangeID, ex.ToString), "Error")
        End Try

        ' Equal descriptions are ordered by ExchangeID, so two different exchanges with the same
        ' description compare as unequal whenever their IDs differ.
        Return ExchangeID.CompareTo(other.ExchangeID)
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' An object that is not an Exchange becomes Nothing, so this exchange sorts before it.
        Return CompareTo(TryCast(obj, Exchange))
    End Function

#End Region

End Class

' Class to compare two exchanges based on Description
' Once comparing the same loaded assembly as the compare function used in SortedList
' get compare function called directly rather than going down icomparable route
Public Class ExchangeComparer
    Implements IComparer


#Region " IComparer Interface "

    ''' <summary>
    ''' Orders by Description only, with no ExchangeID tie-break, so two exchanges with the same
    ''' description compare as 0.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        If x Is y Then Return 0

        If (TypeOf (x) Is Exchange) AndAlso (TypeOf (y) Is Exchange) Then
            Dim exchangex As Exchange = CType(x, Exchange)
            Dim exchangey As Exchange = CType(y, Exchange)

            Return String.Compare(exchangex.Description, exchangey.Description)
        End If

        ' When only one argument is an Exchange, the Exchange sorts first.
        If TypeOf (x) Is Exchange Then Return -1
        If TypeOf (y) Is Exchange Then Return 1
        ' Two different objects that are both not exchanges cannot be ordered, so the comparer
        ' throws.
        Throw New Exception("ExchangeComparer::Compare Error - Neither object an exchange.")
    End Function
#End Region

End Class

Public Class ExchangeDisplay

#Region " Properties "
    Private moHost As Host
    Private moExchange As Exchange

    Friend Sub New(ByVal poHost As Host, ByVal poExchange As Exchange)
        moHost = poHost
        moExchange = poExchange
    End Sub

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moExchange
        End Get
    End Property

    Public ReadOnly Property Type() As MarketType
        Get
            Return moExchange.Type
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moExchange.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ExchangeDescription() As String
        Get
            ' On a Hub server, the text up to the first colon is kept as it is, and only the
            ' remainder goes through the resource lookup.
            If moHost.Settings.ServerType = APIServerType.Hub Then

                ' The limit of 2 splits only at the first colon. For example, "A:B:C" gives "A"
                ' and "B:C", and the result is "A:" followed by the looked-up "B:C".
                Dim descriptionbits As String() = Split(moExchange.Description, ":", 2)
                If descriptionbits.Length = 2 Then
                    Return String.Format("{0}:{1}", descriptionbits(0), ResourceManager.GetResourceString(Me.GetType, descriptionbits(1), False, True))
                Else
                    Return ResourceManager.GetResourceString(Me.GetType, moExchange.Description, False, True)
                End If
            Else
                Return ResourceManager.GetResourceString(Me.GetType, moExchange.Description, False, True)
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ExchangeDescription
    End Function

#End Region

End Class
