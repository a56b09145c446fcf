''' <summary>
''' Models the volatility profile for one series and expiry: the base class resolves the contract
''' expiry, builds a per-subtype model and volatility calculator through abstract factory methods,
''' and holds a ProfileConfig, an ATM snapshot and a pending-save time. The constructor must finish
''' the expiry lookup before calling CreateModel and CreateVolatilityCalculator, since subclasses
''' consult that expiry. SetATMSnapshot and ClearSnapshot replace the snapshot whole rather than
''' editing it, and Save in the manual subtype only schedules a save by moving SaveRequiredAsOfTime
''' forward. VolatilityProfileEmpty stands in for an unconfigured profile with no-op saving and a
''' fixed Deleted value, while VolatilityProfileManual requires a complete config.
''' </summary>
Public MustInherit Class VolatilityProfileBase

    Private moVolCalculator As VolCalculatorBase

#Region "Passing through to Model"

    Private moModel As IVolatilityProfileModel

#End Region ' Model Passthroughs

#Region "Snapshot Data"

    Protected moSeries As ModelSeriesBase
    Public ReadOnly Property Series() As ModelSeriesBase
        Get
            Return moSeries
        End Get
    End Property

#End Region ' Snapshot Data

#Region "Config and Expirys"

    Private moContractExpiry As ContractExpiry

    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return Config.ExpiryDate
        End Get
    End Property

    Public ReadOnly Property ExpiryDateDisplay() As String
        Get
            Return Config.ExpiryDateDisplay
        End Get
    End Property

    Public Overridable Property Deleted As Deleted = Messages.Deleted.None

    ''' <summary>
    ''' Returns False with expiry set to Nothing when the constructor found no matching expiry for
    ''' the series' contract.
    ''' </summary>
    Public Function TryGetContractExpiry(ByRef expiry As ContractExpiry) As Boolean
        expiry = moContractExpiry
        Return expiry IsNot Nothing
    End Function

    ''' <summary>
    ''' False either when no expiry was resolved or when that expiry has no underlying market;
    ''' market is assigned on both paths.
    ''' </summary>
    Public Function TryGetUnderlyingMarket(ByRef market As Market) As Boolean
        If moContractExpiry IsNot Nothing Then
            market = moContractExpiry.UnderlyingMarket
        Else
            market = Nothing
        End If
        Return market IsNot Nothing
    End Function

    Public ReadOnly Property Config() As ProfileConfig
        Get
            Return moConfig
        End Get
    End Property
    Private WithEvents moConfig As New ProfileConfig

    Public Overridable ReadOnly Property IsEmpty() As Boolean
        Get
            mblnIsDefault = False
            Return False
        End Get
    End Property

    Public ReadOnly Property ProfileID As String
        Get
            Return mstrProfileID
        End Get
    End Property
    Private mstrProfileID As String

    Private mblnIsDefault As Boolean = False
    Public MustOverride ReadOnly Property IsConfigured() As Boolean

    ''' <summary>
    ''' With contract C, expiry display D and series text S this yields "C - D   [ Series = S ]".
    ''' </summary>
    Public Overrides Function ToString() As String

        If Series Is Nothing Then
            Return "VolatilityProfile Error:  No Series"
        Else
            Return String.Format("{0} - {1}   [ Series = {2} ]", Series.Contract, ExpiryDateDisplay, Series.ToString)
        End If

    End Function

    Public MustOverride Sub Save()

    Protected MustOverride Function CreateVolatilityCalculator() As VolCalculatorBase

    Protected MustOverride Function CreateModel() As IVolatilityProfileModel

#End Region ' Config and Expirys

    ''' <summary>
    ''' A Nothing series throws inside the Try and is only traced, so the object still exists with
    ''' no series, no ProfileID, no model and no calculator, and the caller gets no exception.
    ''' </summary>
    Protected Friend Sub New(ByVal series As ModelSeriesBase, ByVal expirydate As Integer)
        Try
            If series Is Nothing Then
                Throw New Exception("VolatilityProfileBase::Init series cannot be nothing.")
            End If

            ' Profile ID joins series ID and expiry, so series S1 with expiry 7 gives "S1_7".
            mstrProfileID = String.Format("{0}_{1}", series.SeriesID, expirydate.ToString)
            moSeries = series
            ' Expiry must be stored on Config before the lookup below, which reads it back from
            ' Config.
            Config.ExpiryDate = expirydate

            If series.Contract IsNot Nothing Then
                Dim oExpiry As ContractExpiry = series.Contract.Expiries(Config.ExpiryDate)
                If oExpiry IsNot Nothing Then
                    moContractExpiry = oExpiry
                End If
            End If

            ' Overridable factory calls run during base construction, after moContractExpiry is
            ' set, so VolatilityProfileEmpty.CreateModel can pick a real or empty model from it.
            moModel = CreateModel()
            moVolCalculator = CreateVolatilityCalculator()

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityProfileBase::New Error:{0}", ex.ToString), gcsErrorCatagory)
        End Try
    End Sub

#Region "Deal with calculator"

    ' Provides access to the VolatilityCalculator for this series.
    Public ReadOnly Property VolCalc() As VolCalculatorBase
        Get
            Return moVolCalculator
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh calculator from the subtype factory and loads it with the config knots in
    ''' ascending strike order, since SortedList values follow key order; does nothing when no
    ''' config exists.
    ''' </summary>
    Public Sub RefreshVolatilityCalculator()
        If moConfig IsNot Nothing Then
            Dim volCalc As VolCalculatorBase = Vol.CreateVolCalculator(Me)
            moVolCalculator = CreateVolatilityCalculator()

            Dim knotsToCopy As SortedList(Of Double, VolatilityItem) = moConfig.Knots
            If moVolCalculator IsNot Nothing Then
                moVolCalculator.SetKnots(knotsToCopy.Values)
            End If
        End If
    End Sub

#End Region ' Deal with calculator

#Region "Deal with IVModel"

    Public Overridable Sub ProcessContractSkewExpiry(ByVal poMessage As Messages.MsgContractSkew2.Expiry)
    End Sub

    ' Provides access to the model for this series.
    Public ReadOnly Property Model() As IVolatilityProfileModel
        Get
            Return moModel
        End Get
    End Property

#End Region ' Deal with IVModel

#Region "Create snapshot from Market Depth"

    Public Sub SetATMSnapshot(underlyingelectroniccash As Double?, underlyingsettlementcash As Double?, timeinyears As Double?, Optional electronic As IEnumerable(Of VolatilityItem) = Nothing, Optional settlement As IEnumerable(Of VolatilityItem) = Nothing, Optional electronicwithmintick As IEnumerable(Of VolatilityItem) = Nothing, Optional settlementwithmintick As IEnumerable(Of VolatilityItem) = Nothing)
        Dim exp As ContractExpiry = Nothing
        Dim underlyingstrikecash As Double? = Nothing
        Dim closeststrikecash As Double? = Nothing
        If TryGetContractExpiry(exp) Then
            ' Electronic cash wins when present; with electronic Nothing and settlement 101.5 the
            ' strike cash is 101.5. Without a resolved expiry both strike values stay Nothing.
            underlyingstrikecash = If(underlyingelectroniccash.HasValue, underlyingelectroniccash, underlyingsettlementcash)

            closeststrikecash = Model.GetClosestStrikeCash(underlyingstrikecash)
        End If

        ' Set the new snapshot.
        moSnapshot = New Snapshot(underlyingelectroniccash, underlyingsettlementcash, underlyingstrikecash, closeststrikecash, timeinyears, CopyKnots(electronic), CopyKnots(settlement), CopyKnots(electronicwithmintick), CopyKnots(settlementwithmintick))
    End Sub

    Public ReadOnly Property Snapshot As Snapshot
        Get
            Return moSnapshot
        End Get
    End Property
    Private moSnapshot As New Snapshot

    Public Sub ClearSnapshot()
        moSnapshot = New Snapshot
    End Sub

    ''' <summary>
    ''' Returns an empty list for Nothing input; knots sharing a strike collapse to the last one,
    ''' and each knot becomes a new VolatilityItem holding only strike and volatility.
    ''' </summary>
    Private Function CopyKnots(knots As IEnumerable(Of VolatilityItem)) As SortedList(Of Double, VolatilityItem)
        Dim result As New SortedList(Of Double, VolatilityItem)
        If knots IsNot Nothing Then
            For Each knot In knots
                Dim old As New VolatilityItem(knot.StrikeCash, knot.Volatility)
                result(old.StrikeCash) = old
            Next
        End If
        Return result
    End Function

#End Region ' Properties for getting ATM vol etc.

#Region "Save Queue"

    ''' <summary>
    ''' Date.MaxValue means no save is pending; any earlier value is the time a save becomes due.
    ''' </summary>
    Private mdtSaveRequiredAsOfTime As Date = Date.MaxValue

    Protected Friend Sub SetSaveRequired()
        ' Due three seconds from now, so a call at 12:00:00.000 sets 12:00:03.000; repeated calls
        ' keep pushing the time back.
        mdtSaveRequiredAsOfTime = HighResolutionDateTime.Now.Add(New System.TimeSpan(0, 0, 3))
    End Sub

    Public Property SaveRequiredAsOfTime As Date
        Get
            Return mdtSaveRequiredAsOfTime
        End Get
        Set(value As Date)
            mdtSaveRequiredAsOfTime = value
        End Set
    End Property

    Protected Friend Sub ClearSaveRequired()
        mdtSaveRequiredAsOfTime = Date.MaxValue
    End Sub

#End Region ' Save Queue

End Class

Public Class VolatilityProfileEmpty
    Inherits VolatilityProfileBase

    Protected Friend Sub New(ByVal series As ModelSeriesBase, ByVal expirydate As Integer)
        MyBase.New(series, expirydate)
    End Sub

    Public Overrides ReadOnly Property IsConfigured As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reports None on every read and discards assignments.
    ''' </summary>
    Public Overrides Property Deleted As Deleted
        Get
            Return Messages.Deleted.None
        End Get
        Set(value As Deleted)
        End Set
    End Property

    Public Overrides Sub Save()
    End Sub

    Protected Overrides Function CreateVolatilityCalculator() As VolCalculatorBase
        Return New VolCalculatorEmpty(Me)
    End Function

    ''' <summary>
    ''' Uses the real model only when the constructor resolved a contract expiry.
    ''' </summary>
    Protected Overrides Function CreateModel() As IVolatilityProfileModel
        Dim expiry As ContractExpiry = Nothing
        If TryGetContractExpiry(expiry) Then
            Return New VolatilityProfileModel(Me)
        End If
        Return New VolatilityProfileModelEmpty()
    End Function

End Class

Public Class VolatilityProfileManual
    Inherits VolatilityProfileBase

    Protected Friend Sub New(ByVal series As ModelSeriesBase, ByVal expirydate As Integer)
        MyBase.New(series, expirydate)
    End Sub

    ''' <summary>
    ''' True only when knots exist, an interpolation method is defined, float rate and reference
    ''' cash are set and the extended config is present; any exception is traced and yields False.
    ''' </summary>
    Public Overrides ReadOnly Property IsConfigured() As Boolean
        Get
            Dim blnIsDefault As Boolean = False
            Try
                If Config.Knots.Count > 0 AndAlso
                    Config.KnotInterpolationMethod <> KnotInterpolationMethodType.UndefinedKnotInterpolationMethod AndAlso
                    Config.FloatRate.HasValue AndAlso
                    Config.ReferenceCash.HasValue AndAlso
                    Config.HasConfigEx Then

                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("VolatilityProfileManual::IsConfigured Error:{0}", ex.ToString), gcsErrorCatagory)
            End Try
            Return blnIsDefault
        End Get
    End Property

    Public Overrides Sub Save()
        Try
            ' Only users whose UserData reports InRoleANTS1 schedule saves; nothing is written
            ' here, only SaveRequiredAsOfTime is moved.
            If Series.Contract.Host.UserData.InRoleANTS1 Then
                ' Vol data means something to the API.  So save it.
                If Not IsEmpty Then
                    SetSaveRequired()
                End If
            End If
        Catch ex As Exception
            ' Series may be Nothing here, so its ID is logged only when present.
            Trace.WriteLine(String.Format("VolatilityProfileManual::Save [{0}] Error: [{1}]: ", If(Series IsNot Nothing, CObj(Series.SeriesID), Nothing), ex.ToString), gcsErrorCatagory)
        End Try
    End Sub

    Protected Overrides Function CreateVolatilityCalculator() As VolCalculatorBase
        Return Vol.CreateVolCalculator(Me)
    End Function

    Protected Overrides Function CreateModel() As IVolatilityProfileModel
        Return New VolatilityProfileModel(Me)
    End Function

End Class
