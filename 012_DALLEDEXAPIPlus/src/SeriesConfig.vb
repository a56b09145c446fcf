' Holds a model series' settings for the same configuration framework and tells its owner about
' changes through the callback passed to the constructor. LoadSettings takes a "ModelSeries" node
' and resets defaults, restores values and then loads the optional IModelSettings extension, all
' with mblnLoading set so that setter changes do not reach the callback during the load. A single
' callback follows once a load succeeds. SaveSettings writes the attributed properties and then
' lets the extension add its own values, and both methods trace errors instead of rethrowing them.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports System.Xml

<Configurable("Model Settings", "User configurable settings.")> _
Public Class SeriesConfig
    Implements IConfigurable

    ''' <summary>
    ''' True only while LoadSettings runs; the Finally clears it even when the load throws.
    ''' </summary>
    Dim mblnLoading As Boolean
    ''' <summary>
    ''' Called with this instance after RiskFreeRate, CostOfCarry or BasisCash changes and after a
    ''' successful load; it may be Nothing.
    ''' </summary>
    Private moUpdateModel As Action(Of SeriesConfig)
    Dim moExConfig As Object
    Dim mnodeLast As XmlNode
    Dim msSeriesID As String = ""
    Dim msLinkedParentSeriesID As String = ""
    Private mdblRiskFreeRate As Double = 0.01
    Private mdblCostOfCarry As Double = 0
    Private mdblBasisCash As Double = 25

    Public ReadOnly Property HasConfigEx As Boolean
        Get
            Return moExConfig IsNot Nothing
        End Get
    End Property

    Public Sub SetConfigEx(obj As Object)
        If TypeOf obj Is IModelSettings Then
            moExConfig = obj
        End If
    End Sub

    Public Function TryGetConfigEx(Of T)(ByRef value As T) As Boolean
        Dim blnReturn As Boolean = False
        If moExConfig IsNot Nothing Then
            If GetType(T).Equals(moExConfig.GetType) Then
                value = DirectCast(moExConfig, T)
                blnReturn = True
            End If
        End If
        Return blnReturn
    End Function

    Protected Friend Function TryGetConfigEx(ByRef value As IModelSettings) As Boolean
        Dim blnReturn As Boolean = False
        If moExConfig IsNot Nothing Then
            If TypeOf moExConfig Is IModelSettings Then
                value = TryCast(moExConfig, IModelSettings)
                blnReturn = True
            End If
        End If
        Return blnReturn
    End Function

    Public ReadOnly Property InitXML As XmlNode
        Get
            Return mnodeLast
        End Get
    End Property

    <PropertyConfig("SeriesID")> <DefaultValue("")> _
    Public Property SeriesID As String
        Get
            Return msSeriesID
        End Get
        Set(ByVal value As String)
            ' Stored upper-cased, so "abc" reads back as "ABC"; a Nothing value cannot be stored,
            ' because ToUpper is called on it.
            msSeriesID = value.ToUpper
        End Set
    End Property
    <PropertyConfig("Name")> <DefaultValue("")> _
    Public Property Name As String
    <PropertyConfig("Linked Series")> <DefaultValue("")> _
    Public Property LinkedParentSeriesID As String
        Get
            Return msLinkedParentSeriesID
        End Get
        Set(ByVal value As String)
            msLinkedParentSeriesID = value.ToUpper
        End Set
    End Property
    <PropertyConfig("Linked Series ExchangeID")> <DefaultValue("")> _
    Public Property LinkedParentExchangeID As String = ""
    <PropertyConfig("Linked Series ContractID")> <DefaultValue("")> _
    Public Property LinkedParentContractID As String = ""

    <PropertyConfig("Adjust DTE")> <DefaultValue(0.0)> Public Property AdjustDTE As Double = 0

    <PropertyConfig("Last Update")>
    Public Property LastUpdate As DateTime = DateTime.MinValue

    <PropertyConfig("DTE Calculation Type")>
    <DefaultValue(GetType(DaysToExpiryCalculationType), "0")> Public Property DTECalcType As DaysToExpiryCalculationType = DaysToExpiryCalculationType.Default
    <PropertyConfig("Expiry Date Type")>
    <DefaultValue(GetType(ExpirationDateType), "1")> Public Property ExpiryDateType As ExpirationDateType = ExpirationDateType.Overnight
    <PropertyConfig("Model Type")>
    <DefaultValue(GetType(ModelType), "5")> Public Property ModelType As ModelType = ModelType.Black_Scholes
    <PropertyConfig("Interest Rate")>
    <DefaultValue(0.01)> Public Property RiskFreeRate As Double
        Get
            Return mdblRiskFreeRate
        End Get
        Set(ByVal value As Double)
            ' Unlike CostOfCarry and BasisCash, this setter fires the update even when the value
            ' is unchanged.
            mdblRiskFreeRate = value
            RaiseUpdate()
        End Set
    End Property
    <PropertyConfig("Interest Rate Type")>
    <DefaultValue(GetType(ModelRateType), "1")> Public Property RiskFreeRateType As ModelRateType = ModelRateType.Percent
    <PropertyConfig("Cost of Carry")>
    <DefaultValue(0.0)> Public Property CostOfCarry As Double
        Get
            Return mdblCostOfCarry
        End Get
        Set(ByVal value As Double)
            ' An equal value is ignored, so setting the same cost again sends no update.
            If Not mdblCostOfCarry.Equals(value) Then
                mdblCostOfCarry = value
                RaiseUpdate()
            End If
        End Set
    End Property
    <PropertyConfig("Cost of Carry Rate Type")>
    <DefaultValue(GetType(ModelRateType), "1")> Public Property CostOfCarryType As ModelRateType = ModelRateType.Percent
    <PropertyConfig("Hedge Method (Delta)")>
    <DefaultValue(GetType(HedgeDeltaType), "1")> Public Property HedgeType As HedgeDeltaType = HedgeDeltaType.BlackScholes_Delta
    <PropertyConfig("Rate")>
    <DefaultValue(25)> Public Property IterativeDeltaRun As Integer = 25
    <PropertyConfig("Basis Cash")>
    <DefaultValue(25.0)> Public Property BasisCash As Double
        Get
            Return mdblBasisCash
        End Get
        Set(ByVal value As Double)
            If Not mdblBasisCash.Equals(value) Then
                mdblBasisCash = value
                RaiseUpdate()
            End If
        End Set
    End Property

    Private mConfigId As Guid = Guid.NewGuid

    ''' <summary>
    ''' updatemodel may be Nothing, in which case RaiseUpdate does nothing.
    ''' </summary>
    Sub New(ByVal updatemodel As Action(Of SeriesConfig))
        Me.moUpdateModel = updatemodel
    End Sub

    Public Sub LoadSettings(ByVal node As XmlNode)
        Try
            ' The flag is set before the name check, so the Finally has to clear it again on the
            ' failure path.
            mblnLoading = True
            If (node Is Nothing OrElse node.Name <> "ModelSeries") Then
                Throw New Exception("SeriesConfig::LoadSettings series settings cannot be empty.")
            Else
                mnodeLast = node.Clone()
                'note to sub: LOAD MEMBER VARIABLES ONLY
                Dim oModelSettings As IModelSettings = TryCast(moExConfig, IModelSettings)

                'Load Defaults first!
                ConfigUtil.ResetConfigDefaults(Me)
                ' Defaults come before the restore, so values absent from the node end at their
                ' defaults rather than keeping earlier ones.
                If oModelSettings IsNot Nothing Then
                    oModelSettings.SetToDefaultSettings()
                End If
                'restore all config values from saved node.
                ConfigUtil.RestoreConfigSettings(Me, node, False, ConfigContext.Default)

                'restore all values for the subclass.
                If oModelSettings IsNot Nothing Then
                    oModelSettings.LoadSettings(node)
                End If
            End If
            ' The flag is cleared before RaiseUpdate so the final callback actually runs; a failed
            ' load skips this line and sends no update.
            mblnLoading = False
            RaiseUpdate()
        Catch ex As Exception
            Trace.WriteLine(String.Format("SeriesConfig::LoadSettings Error: [{0}]: ", ex.ToString), "Error")
        Finally
            mblnLoading = False
        End Try
    End Sub

    Public Sub SaveSettings(ByVal node As XmlNode)
        Try
            If node IsNot Nothing Then
                Dim context As New ConfigContext()
                ConfigUtil.SaveConfigSettings(Me, node, False, False, context, True)

                Dim objex As IModelSettings = TryCast(moExConfig, IModelSettings)
                If objex IsNot Nothing Then
                    objex.SaveSettings(node)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("SeriesConfig::SaveSettings Error: [{0}]: ", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Skipped while loading, so setter calls made during a load do not each reach the callback;
    ''' LoadSettings makes one call at the end instead.
    ''' </summary>
    Private Sub RaiseUpdate()
        If Not mblnLoading Then
            If moUpdateModel IsNot Nothing Then
                moUpdateModel(Me)
            End If
        End If
    End Sub
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return Nothing
        End Get
    End Property
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return True
    End Function
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return False
    End Function

    ''' <summary>
    ''' The Guid is made per instance and is not saved, so each SeriesConfig reports its own
    ''' ObjectId.
    ''' </summary>
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Series Config"
        End Get
    End Property
End Class
