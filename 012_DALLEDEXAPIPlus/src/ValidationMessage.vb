' Defines the messages produced by order validation and the list that collects them. Each
' ValidationMessage pairs a ValidationType code with text and a level that defaults to Exception,
' and none of them can be changed after construction. ValidationMessageList wraps an ArrayList
' behind ICollection. Add either creates and appends a new message or copies another list's
' messages, and the indexer and enumerator read them back in insertion order. FirstMessage and
' FirstMessageText give shortcuts to the first entry with defined results on an empty list.
Option Explicit On
Imports System
Imports System.Collections.Generic

Public Class ValidationMessage
    ''' <summary>
    ''' Every member carries an explicit number, so its value does not depend on its position; the
    ''' codes fall in bands 3-20, 50-55, 70-76, 90-93, 200-202, 300-302 and 400-401.
    ''' </summary>
    Public Enum ValidationType
        Volume = 3
        StopWrongSide = 4
        StopPriceNeeded = 5
        StopPriceNotNeeded = 6
        LimitPriceNeeded = 7
        LimitPriceNotNeeded = 8
        TimeType = 9
        MaxShow = 10
        PriceType = 13
        Activation = 16
        TrailPriceNotNeeded = 19
        LimitInstantFill = 20
        OCOVolumesNotEqual = 50
        OCORequiresTwoOrders = 51
        OCORequiresStopAndLimit = 52
        OCOOrdersBuySell = 53
        OCOOrdersTimeType = 54
        OCOActivationOrder = 55
        AOCORequiresTriggerAndOCO = 70
        AOCOTriggerRequired = 71
        AOCOVolumesMustBeZero = 73
        AOCOTriggerBuySell = 74
        AOCOActivationOrder = 75
        AOCOOrdersTimeType = 76
        SparkTriggerRequired = 90
        SparkActivationOrder = 91
        SparkUnderMinLegs = 92
        SparkOverMaxLegs = 93
        AccountDisabled = 200
        AccountDeleted = 201
        AccountMaxClipSizeExceeded = 202
        SpreaderMarketNotAvailable = 300
        SpreaderLegmarketUnavailable = 301
        SpreaderLegMarketDoesNotSupportICOrders = 302
        ReviseToMarketNotLimit = 400
        ReviseToMarketNoMarket = 401
    End Enum

    ''' <summary>
    ''' With no explicit values, Exception is 0 and Warning is 1, so Exception is also the enum's
    ''' default value.
    ''' </summary>
    Public Enum ValidationLevelType
        Exception
        Warning
    End Enum

    Private menType As ValidationType
    Public ReadOnly Property Type As ValidationType
        Get
            Return menType
        End Get
    End Property

    Private msMessage As String
    Public ReadOnly Property Message As String
        Get
            Return msMessage
        End Get
    End Property

    Private menLevel As ValidationLevelType = ValidationLevelType.Exception
    Public ReadOnly Property Level As ValidationLevelType
        Get
            Return menLevel
        End Get
    End Property

    ''' <summary>
    ''' Friend restricts creation to this assembly; omitting penLevel yields an Exception-level
    ''' message.
    ''' </summary>
    Friend Sub New(ByVal penType As ValidationType, ByVal psMessage As String, Optional ByVal penLevel As ValidationLevelType = ValidationLevelType.Exception)
        menType = penType
        msMessage = psMessage
        menLevel = penLevel
    End Sub
End Class

Public Class ValidationMessageList
    Implements ICollection

    ''' <summary>
    ''' Stores ValidationMessage objects as untyped Object entries, which the indexer converts back
    ''' on read.
    ''' </summary>
    Private moCol As New ArrayList

    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Starts empty and appends the given list's messages, or stays empty when poMessages is
    ''' Nothing.
    ''' </summary>
    Friend Sub New(ByVal poMessages As ValidationMessageList)
        If Not poMessages Is Nothing Then
            Add(poMessages)
        End If
    End Sub

    ''' <summary>
    ''' Copies references, so both lists share the same ValidationMessage objects. The For limit is
    ''' evaluated once, so adding a list to itself duplicates each entry once: a list of 2 becomes
    ''' 4.
    ''' </summary>
    Friend Sub Add(ByVal poMessages As ValidationMessageList)
        If Not poMessages Is Nothing Then
            Dim liIndex As Integer
            For liIndex = 0 To poMessages.Count - 1
                moCol.Add(poMessages(liIndex))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds the message, appends it, writes an info trace in the Validation category when
    ''' goSwitchTrace.TraceInfo is on, and returns the new message to the caller.
    ''' </summary>
    Public Function Add(ByVal penType As ValidationMessage.ValidationType, ByVal psMessage As String, Optional ByVal penLevel As ValidationMessage.ValidationLevelType = ValidationMessage.ValidationLevelType.Exception) As ValidationMessage
        Dim loItem As ValidationMessage
        loItem = New ValidationMessage(penType, psMessage, penLevel)
        moCol.Add(loItem)

        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ValidationMessageList::Add Type: {0}, Message: {1}", penType.ToString, psMessage), "Validation")
        Return loItem
    End Function
    Friend Sub Clear()
        moCol.Clear()
    End Sub

    ''' <summary>
    ''' The index goes straight to the ArrayList, so a value below 0 or at or above Count throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As ValidationMessage
        Get
            Item = moCol.Item(index)
        End Get
    End Property

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moCol.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moCol.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return moCol.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return moCol.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' Yields the stored entries as Object in insertion order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moCol.GetEnumerator
    End Function

    Public ReadOnly Property FirstMessage() As ValidationMessage
        Get
            ' Count is never negative, so Case Else covers exactly the empty list and returns
            ' Nothing.
            Select Case Me.Count
                Case Is > 0
                    Return Me.Item(0)
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    Public ReadOnly Property FirstMessageText As String
        Get
            ' Returns "" rather than Nothing on an empty list, so callers can display or compare
            ' the text without a null check.
            Select Case Me.Count
                Case Is > 0
                    Return Me.Item(0).Message
                Case Else
                    Return ""
            End Select
        End Get
    End Property

End Class
