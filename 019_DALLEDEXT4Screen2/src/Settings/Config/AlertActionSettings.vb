' Configures one alert action, either an email or an SMS, for the configuration UI. The Action
' value controls what the user sees. FilterProperty hides the email field unless the action is an
' email alert and hides the country and phone fields unless it is an SMS alert. ToString uses the
' same choice to build its summary line. The copy constructor duplicates the four data fields
' under a new id and can also hide the test button. The Delete button raises DeleteItem with this
' instance, so the owner can remove the action from its collection.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings.Config
<Configurable("Alert Settings")> _
Public Class AlertActionSettings
    Implements IConfigurable

    ''' <summary>
    ''' Set only by the copy constructor; while False, FilterProperty leaves the "TestAction" button
    ''' visible.
    ''' </summary>
    Private mbNoTest As Boolean = False
    Private moTestActionButtonValue As New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Test"), AddressOf OnTestAction)

    ''' <summary>
    ''' Raised by the DeleteAction button with this instance as the argument, letting a handler
    ''' identify which action to remove.
    ''' </summary>
    Public Event DeleteItem(poAlertAction As AlertActionSettings)

    Private mConfigID As String

    Public Sub New()
        mConfigID = Guid.NewGuid.ToString()
    End Sub
    ''' <summary>
    ''' poCopyFrom is dereferenced right away, so it must not be Nothing; the id is regenerated and
    ''' not copied, so the copy is configured as a separate object.
    ''' </summary>
    Public Sub New(poCopyFrom As AlertActionSettings, pbNoTest As Boolean)
        mConfigID = Guid.NewGuid.ToString()

        Action = poCopyFrom.Action
        EmailAddress = poCopyFrom.EmailAddress
        CountryCode = poCopyFrom.CountryCode
        PhoneNumber = poCopyFrom.PhoneNumber

        mbNoTest = pbNoTest

    End Sub

    ''' <summary>
    ''' For example, Action = EmailAlert with an empty address gives "Email: not configured", and
    ''' SMSAlert with a phone number gives "SMS: " followed by the number.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Action
            Case Global.DALLEDEX.Automation.TaskDef.Actions.ActionType.EmailAlert
                If Not String.IsNullOrEmpty(EmailAddress) Then
                    Return String.Format("Email: {0}", EmailAddress)
                Else
                    Return "Email: not configured"
                End If
            Case Global.DALLEDEX.Automation.TaskDef.Actions.ActionType.SMSAlert
                If Not String.IsNullOrEmpty(PhoneNumber) Then
                    Return String.Format("SMS: {0}", PhoneNumber)
                Else
                    Return "SMS: not configured"
                End If
        End Select
        ' Any action type other than email or SMS has no summary and yields an empty string.
        Return ""
    End Function


    ''' <summary>
    ''' Nothing gives the enum its zero value, and that member decides which contact fields
    ''' FilterProperty shows before the user picks an action.
    ''' </summary>
    <PropertyConfig("Action", _
                    "<h4>Action</h4><hr>" & _
                    "Action to take when the alert triggers.</p>", _
                    CustomGroup:="Trigger Action" _
                    )> _
    Public Property Action As Global.DALLEDEX.Automation.TaskDef.Actions.ActionType = Nothing

    <PropertyConfig("Email Address", _
                "<h4>Email Address</h4><hr>" & _
                "Email address to send alert to.</p>", _
                CustomGroup:="Trigger Action"
                )> _
    <DefaultValue("")> _
    Public Property EmailAddress As String = ""

    <PropertyConfig("Country Code", _
            "<h4>Country Code</h4><hr>" & _
            "Country of origin for the SMS phone number.</p>", _
            CustomGroup:="Trigger Action" _
            )> _
    Public Property CountryCode As ISOCountryCode = Nothing


    <PropertyConfig("Phone Number", _
                "<h4>Phone Number</h4><hr>" & _
                "Phone number to send the text message to.</p>", _
                CustomGroup:="Trigger Action")> _
    <DefaultValue("")> _
Public Property PhoneNumber As String = ""

    ''' <summary>
    ''' Each instance builds its own button bound to its own OnTestAction; FilterProperty hides it
    ''' when the instance was copied with pbNoTest True.
    ''' </summary>
    <PropertyConfig("Test Action", _
            "<h4>Test Action</h4><hr>" & _
            "Execute the action to ensure it works.</p>", _
            Restorable:=False, _
            CustomGroup:="Trigger Action")> _
Public ReadOnly Property TestAction As New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Test"), AddressOf OnTestAction)

    ''' <summary>
    ''' The lambda captures Me, so the DeleteItem argument is always the instance that owns the
    ''' clicked button.
    ''' </summary>
    <PropertyConfig("Delete Action", _
        "<h4>Delete Action</h4><hr>" & _
        "Delete this action.</p>", _
        Restorable:=False, _
        CustomGroup:="Delete")> _
    Public ReadOnly Property DeleteAction As New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Delete"),
        Sub()
            RaiseEvent DeleteItem(Me)
        End Sub)

    Private Sub OnTestAction()
        Try
            Tracing.ErrorTrace("AlertActionConfig.OnTestAction(), NOT IMPLEMENTED")
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Alert Action"
        End Get
    End Property

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Alerts"
        End Get
    End Property

    ''' <summary>
    ''' True hides the named property. For example, with Action = SMSAlert, "EmailAddress" returns
    ''' True and is hidden, while "CountryCode" and "PhoneNumber" return False and stay shown.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        If propertyname = "EmailAddress" AndAlso Not Action = Global.DALLEDEX.Automation.TaskDef.Actions.ActionType.EmailAlert Then Return True
        If propertyname = "CountryCode" AndAlso Not Action = Global.DALLEDEX.Automation.TaskDef.Actions.ActionType.SMSAlert Then Return True
        If propertyname = "PhoneNumber" AndAlso Not Action = Global.DALLEDEX.Automation.TaskDef.Actions.ActionType.SMSAlert Then Return True
        If propertyname = "TestAction" AndAlso mbNoTest Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Every property visible after filtering stays editable; visibility alone is driven by
    ''' FilterProperty.
    ''' </summary>
    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

End Class
End Namespace
