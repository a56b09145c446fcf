' Holds per-contract user settings as writable properties marked with PropertyConfig and
' DefaultValue, and exposes them through IConfigurable so the configuration utilities can save and
' restore them. Clone copies the settings by saving them into a temporary XML element and
' restoring that element into a new instance, which gives an independent copy that can be edited
' and then thrown away. Update uses reflection to pull every writable property from another
' instance and reports whether anything changed. UpdateTime is a field and not a property, so
' Update's property scan never copies it.
Imports DALLEDEX.T4Grid.Configuration
Imports System.ComponentModel

<ConfigurableAttribute("Contract User Data", "User configurable settings.")> _
Public Class ContractUserData
    Implements IConfigurable

#Region " Constructors "
    ''' <summary>
    ''' Records the time passed in. The parameterless constructor leaves UpdateTime at the default
    ''' DateTime value.
    ''' </summary>
    Sub New(ByVal updatetime As DateTime)
        Me.UpdateTime = updatetime
    End Sub

    Sub New()
    End Sub
#End Region

#Region " Member Variables "

    ''' <summary>
    ''' UpdateTime is a public field, so the GetProperties scan in Update does not see it and it
    ''' keeps its own value across an Update.
    ''' </summary>
    Public UpdateTime As DateTime

#End Region

#Region " Configurable Properties "

    <PropertyConfig("UniqueID", "")> _
     <System.ComponentModel.DefaultValue("")> Public Property uniqueid() As String = ""

    ' This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability
    ' to earlier verisons.  Search this message to locate all that can go.
    <PropertyConfig("ExchangeID", ""), DefaultValue(""), Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)> Public Property exchangeid As String = ""

    ' This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability
    ' to earlier verisons.  Search this message to locate all that can go.
    <PropertyConfig("ContractID", ""), DefaultValue(""), Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)> Public Property contractid As String = ""

    <PropertyConfig("SlideIntervalType", "")> _
        <System.ComponentModel.DefaultValue(SlideIntervalType.Dollar)> Public Property SlideIntervalType() As SlideIntervalType = SlideIntervalType.Percentage

    <PropertyConfig("SlideInterval", "")> _
        <System.ComponentModel.DefaultValue(1)> _
    Public Property SlideInterval() As Integer = 1

    <PropertyConfig("SlideIntervalDollars", "")> _
        <System.ComponentModel.DefaultValue(100.0)> _
    Public Property SlideIntervalDollars() As Double = 100.0

    <PropertyConfig("SlideIntervalPercentage", "")> _
        <System.ComponentModel.DefaultValue(0.005)> _
    Public Property SlideIntervalPercentage() As Double = 0.005

    <PropertyConfig("DeltaWeighting", "")> _
    <DefaultValue(1.0)> _
    Public Property DeltaWeighting() As Double = 1.0

    <PropertyConfig("VegaWeighting", "")> _
    <DefaultValue(1.0)> _
    Public Property VegaWeighting() As Double = 1.0

    <PropertyConfig("PEShockMatrixVolatility", "")> _
    <DefaultValue(0.2)> _
    Public Property PEShockMatrixVolatility() As Double = 0.2

    <PropertyConfig("PEShockMatrixVolatilityIsPercentage", "")> _
    <DefaultValue(True)> _
    Public Property PEShockMatrixVolatilityIsPercentage() As Boolean = True

    <PropertyConfig("PEShockImpactUnderlyingChangePercentage", "")> _
    <DefaultValue(0.1)> _
    Public Property PEShockImpactUnderlyingChangePercentage() As Double = 0.1

    <PropertyConfig("PEShockImpactVolatility", "")> _
    <DefaultValue(0.2)> _
    Public Property PEShockImpactVolatility() As Double = 0.2

    <PropertyConfig("ATMPriceMethod", "")> _
    <DefaultValue(FuturesPriceCalculationType.Strategy)> _
    Public Property ATMPriceMethod() As FuturesPriceCalculationType = FuturesPriceCalculationType.Strategy

    <PropertyConfig("AnalyzerSeries", "")> _
    <DefaultValue("")> _
    Public Property AnalyzerSeries() As String = ""

    <PropertyConfig("TradeSeries", "")> _
    <DefaultValue("")> _
    Public Property TradeSeries() As String = ""
#End Region

#Region " Clone "

    ''' <summary>
    ''' A new Guid is made for each instance, so every instance reports a different ObjectId, and
    ''' that includes each clone. Update skips this value because it is a field.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid

    ''' <summary>
    ''' Clone to allow for reversion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As ContractUserData

        ' The new instance starts with the property initialiser values and its own mConfigId. Only
        ' the settings that the restore step writes replace those values.
        Dim retVal As New ContractUserData

        Dim xmldoc As Xml.XmlDocument = New Xml.XmlDocument
        ' The element is never added to the document. It only holds the saved settings between the
        ' save call and the restore call.
        Dim clonenode As Xml.XmlNode = xmldoc.CreateElement("Clone")


        ' Save must run before restore, because the restore call reads back exactly what this call
        ' wrote into clonenode.
        ConfigUtil.SaveConfigSettings(Me, clonenode, False, False, ConfigContext.Default, True)
        ConfigUtil.RestoreConfigSettings(retVal, clonenode, False, ConfigContext.Default)

        Return retVal

    End Function

#Region " Update "
    ''' <summary> User Data is not shared via the protocol, instead it is mamanged by the contract optimised classes
    ''' this function checks if user data has changed and if so updates it </summary>
    ''' <param name="userdata"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks>Protected Internal available to Host.contracts.contract class  </remarks>

    Protected Friend Function Update(ByVal userdata As ContractUserData) As Boolean
        Dim retVal As Boolean = False

        Try
            If userdata Is Nothing Then Return retVal

            ' GetProperties returns the public properties. The read-only ones (Category, ObjectId,
            ' ObjectName) are dropped by the CanWrite test below, while the obsolete exchangeid
            ' and contractid are still copied.
            Dim oProperties() As System.Reflection.PropertyInfo = Me.GetType.GetProperties()

            If oProperties Is Nothing Then Return retVal

            For Each prop As System.Reflection.PropertyInfo In oProperties
                If prop.MemberType = Reflection.MemberTypes.Property AndAlso prop.CanWrite Then
                    ' The lookup is by name on the other instance's type, so each property is
                    ' paired with the property of the same name on userdata.
                    Dim target_prop As System.Reflection.PropertyInfo = userdata.GetType.GetProperty(prop.Name)
                    Dim value As Object = Nothing
                    Dim target_value As Object = Nothing
                    value = prop.GetValue(Me, Nothing)
                    target_value = target_prop.GetValue(userdata, Nothing)
                    ' Equals on the boxed values compares them by value. For example,
                    ' SlideInterval 1 here and 2 on userdata copies 2 and makes the result True. A
                    ' Nothing value on this side always counts as a change, even when the incoming
                    ' value is also Nothing.
                    If value Is Nothing OrElse Not value.Equals(target_value) Then
                        prop.SetValue(Me, target_value, Nothing)
                        retVal = True
                    End If
                End If
            Next

        Catch ex As Exception
            ' If an exception is thrown partway through, the properties already copied stay
            ' copied, and the result returned can already be True.
            Trace.WriteLine(String.Format("ContractUserData::Update Error: [{0}]: ", ex.ToString), "Error")
        End Try

        Return retVal

    End Function
#End Region

#End Region

#Region " Other Stuff "

    Public ReadOnly Property Category() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns True for every property name.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
        Return True
    End Function


    ''' <summary>
    ''' Returns False for every property name.
    ''' </summary>
    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
        Return False
    End Function

    Public ReadOnly Property ObjectId() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "Contract User Data Config"
        End Get
    End Property

#End Region

End Class
