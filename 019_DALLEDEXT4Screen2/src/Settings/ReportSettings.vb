' Holds the user-editable settings for emailed reports and Excel exports, and exposes them to a
' configuration framework through IConfigurable. Attributes on each property supply a caption,
' help text and group for that framework. Two read-only properties derive display values:
' FromPhone builds an HTML fragment from the three phone fields, and ReportViewerDisplay picks a
' localized label for the viewer mode. FilterProperty answers per property name and depends on the
' current ReportTemplate, so its answer changes as soon as the template changes.
' ReportViewerDisplay reads the application-wide settings instance rather than the instance it is
' called on.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Serialization
Imports DALLEDEX.T4Grid.Configuration
Imports System.ComponentModel

Namespace Settings

    <ConfigurableAttribute("Email Report Settings")> _
    Public Class ReportSettings
        Implements IConfigurable

#Region "Public Properties"

        ''' <summary>
        ''' Identity returned by ObjectId, created once per instance from a new GUID, so two
        ''' instances never share an id, and this value is never set anywhere else.
        ''' </summary>
        Private mConfigID As String = System.Guid.NewGuid.ToString


        ''' <summary>
        ''' The DefaultValue is given as the string "0" plus the enum type, which
        ''' System.ComponentModel converts to a ReportTemplateType. DefaultValueAttribute only
        ''' describes a default for designers and serializers; the initializer is what actually sets
        ''' the starting value.
        ''' </summary>
        <PropertyConfig("Template", "The template used to form the report.", CustomGroup:="Report"),
        UserLevel(1),
        DefaultValue(GetType(ReportTemplateType), "0")>
        Public Property ReportTemplate As ReportTemplateType = ReportTemplateType.PDF

        ''' <summary>
        ''' The help text is shown as plain text, unlike the Email Content entries, which use HTML.
        ''' EmailClient is the initial viewer; ReportViewerDisplay turns this choice into a label.
        ''' </summary>
        <PropertyConfig("Viewer", "How the report is to be viewed.  Systems with no default email client or unsupported email client will need to use the browser.", CustomGroup:="Report"),
        UserLevel(1),
        DefaultValue(GetType(ReportViewerType), "0")>
        Public Property ReportViewer As ReportViewerType = ReportViewerType.EmailClient


        ''' <summary>
        ''' Only the two Excel properties carry Restorable:=True and ThemeDefaultValue entries, and
        ''' they have no UserLevel attribute. Both theme entries give False, the same as
        ''' DefaultValue(False).
        ''' </summary>
        <PropertyConfig("Apply Styles to Excel Exports", "<h4>Apply Styles to Excel Exports</h4><hr><p>If True Excel exports will have the same look and feel as the current display.  If False no styles will be applied.</p>", CustomGroup:="Excel", Restorable:=True),
        DefaultValue(False)>
        <ThemeDefaultValue("", False)>
        <ThemeDefaultValue("Dark", False)>
        Public Property ApplyStylesToExcelReports() As Boolean

        ''' <summary>
        ''' An auto-implemented Boolean with no initializer starts as False, which agrees with its
        ''' DefaultValue and both theme defaults.
        ''' </summary>
        <PropertyConfig("Auto Open", "<h4>Auto Open</h4><hr><p>Automatically open Excel when report is created.</p>", CustomGroup:="Excel", Restorable:=True),
        DefaultValue(False)>
        <ThemeDefaultValue("", False)>
        <ThemeDefaultValue("Dark", False)>
        Public Property AutoOpenExcelReport() As Boolean

        ''' <summary>
        ''' For each Email Content field, the help text is an HTML outline of the whole email
        ''' layout, from logo to footer, with the field being described shown in bold and
        ''' underlined. When adding a new field to the layout, every one of these outlines has to be
        ''' edited by hand to stay consistent.
        ''' </summary>
        <PropertyConfig("Closing", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p><b><u>Closing - Such as Regards, Sincerely, Respectfully, etc.</b></u></p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("Closing")>
        Public Property Closing() As String = "Closing"

        ''' <summary>
        ''' The initializer and the DefaultValue repeat the same literal. If only one of them is
        ''' changed, the starting value and the reported default will no longer match.
        ''' </summary>
        <PropertyConfig("Copyright", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section><b><u>Copyright - Your official company name and year if desired.</b></u><br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("2020 Northwind Brokerage Inc.")>
        Public Property Copyright() As String = "2020 Northwind Brokerage Inc."

        <PropertyConfig("Description", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p><b><u>Description - Any sort of description you would like to add.</b></u></p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("Description")>
        Public Property Description() As String = "Description"

        <PropertyConfig("Disclaimer", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section><b><u>Disclaimer - A legal disclaimer.</b></u></section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("This email and any files transmitted with it are confidential and intended solely for the use of the individual or entity to whom they are addressed.  If you are not the intended recipient of this message, do not disclose, print, copy, disseminate or take any action in reliance on the contentsof this information.  Doing so is strictly prohibited.  If you have received this in error, please reply to the sender and delete the message. Unauthorized interception of this e-mail is a violation of federal criminal law. Unless otherwise indicated, this is not intended to be an offer to sell or a solicitation to buy any futures or options on futures contract.  Trading in futures and options on futures entails significant risks which may not be appropriate for all investors. Past performance is not necessarily indicative of future results.")>
        Public Property Disclaimer() As String = "This email and any files transmitted with it are confidential and intended solely for the use of the individual or entity to whom they are addressed.  If you are not the intended recipient of this message, do not disclose, print, copy, disseminate or take any action in reliance on the contentsof this information.  Doing so is strictly prohibited.  If you have received this in error, please reply to the sender and delete the message. Unauthorized interception of this e-mail is a violation of federal criminal law. Unless otherwise indicated, this is not intended to be an offer to sell or a solicitation to buy any futures or options on futures contract.  Trading in futures and options on futures entails significant risks which may not be appropriate for all investors. Past performance is not necessarily indicative of future results."

        ''' <summary>
        ''' One of the three inputs to FromPhone, which appends " (c)" to it when the value is not
        ''' blank.
        ''' </summary>
        <PropertyConfig("From Mobile Phone", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br /><b><u>From Cell Phone Number - Your cell phone number if desired.</b></u><br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("From Mobile Phone")>
        Public Property FromCellPhone() As String = "From Mobile Phone"

        <PropertyConfig("From Company", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br /><b><u>From Company - Your company name if desired.</b></u><br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("From Company")>
        Public Property FromCompany() As String = "From Company"

        ''' <summary>
        ''' Unlike the signature fields, this one has a plain-text help line and no layout outline,
        ''' because it is not part of the visible email body.
        ''' </summary>
        <PropertyConfig("From Email Address", "The email address from which emails will originate.", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("from@address.com")>
        Public Property FromEmailAddress() As String = "from@address.com"

        ''' <summary>
        ''' Input to FromPhone, which tags it with " (f)" and places it last.
        ''' </summary>
        <PropertyConfig("From Fax Phone", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br /><b><u>From Fax Number - Your fax number if desired.</b></u></p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("From Fax Phone")>
        Public Property FromFaxPhone() As String = "From Fax Phone"

        <PropertyConfig("From Name", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p><b><u>From Name - Your name or department.</b></u><br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("From Name")>
        Public Property FromName() As String = "From Name"

        <PropertyConfig("From Office Address", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br /><b><u>From Address - Your office address if desired.</b></u><br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("From Office Address")>
        Public Property FromOfficeAddress() As String = "From Office Address"

        ''' <summary>
        ''' Input to FromPhone, which tags it with " (o)" and places it between the cell and fax
        ''' numbers.
        ''' </summary>
        <PropertyConfig("From Office Phone", "<body><header><span><p>Logo</p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br /><b><u>From Office Phone Number - Your office phone number if desired.</b></u><br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("From Office Phone")>
        Public Property FromOfficePhone() As String = "From Office Phone"

        ''' <summary>
        ''' The path is relative, so the file it points to depends on how the code that opens it
        ''' resolves the path. This property is one of the four flagged by FilterProperty for the
        ''' Text template.
        ''' </summary>
        <PropertyConfig("Logo File Path", "<body><header><span><p><b><u>Logo - The file location of an appropriatly sized image you would like to use as your logo if desired.</b></u></p></span></header><span><p>Salutation</p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("..\Email\logo.png")>
        Public Property LogoFilename() As String = "..\Email\logo.png"

        <PropertyConfig("Salutation", "<body><header><span><p>Logo</p></span></header><span><p><b><u>Salutation - Such as Dear, Hello, Greetings, etc.</b></u></p></span><span><p>Description</p></span><span><p>Report Data</p></span><span><p>Closing</p></span><span><p>From Name<br />From Company<br />From Address<br />From Cell Phone Number<br />From Office Phone Number<br />From Fax Number</p></span><footer><section>Copyright<br /></section><section>Disclaimer</section></footer></body>", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("Salutation")>
        Public Property Salutation() As String = "Salutation"

        <PropertyConfig("Subject", "The subject of the email.", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("Subject")>
        Public Property Subject() As String = "Subject"

        ''' <summary>
        ''' The help text presents this as the email document's title, which only some clients may
        ''' show, as distinct from Subject.
        ''' </summary>
        <PropertyConfig("Title", "The title of the email document that may be viewable in certain email clients.", CustomGroup:="Email Content"),
        UserLevel(1),
        DefaultValue("Title")>
        Public Property Title() As String = "Title"

#End Region

        ''' <summary>
        ''' Joins the non-blank phone numbers, in the order cell, office, fax, with "&lt;br/&gt;"
        ''' between them, so the result is meant to go into HTML. For example, a cell value of " 111
        ''' ", a blank office number and a fax value of "222" give "111 (c)&lt;br/&gt;222 (f)". If
        ''' all three are null, empty or whitespace, the result is an empty string rather than
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property FromPhone As String
            Get
                Dim phone As String = ""
                Dim lst As New List(Of String)
                ' Each value is trimmed before its tag is added. The IsNullOrWhiteSpace check runs
                ' first, so Trim is never called on Nothing.
                If Not String.IsNullOrWhiteSpace(Me.FromCellPhone) Then lst.Add(Me.FromCellPhone.Trim + " (c)")
                If Not String.IsNullOrWhiteSpace(Me.FromOfficePhone) Then lst.Add(Me.FromOfficePhone.Trim + " (o)")
                If Not String.IsNullOrWhiteSpace(Me.FromFaxPhone) Then lst.Add(Me.FromFaxPhone.Trim + " (f)")
                ' Join on an empty array would also yield an empty string. The Count check only
                ' skips the array copy and leaves phone at its initial empty value.
                If lst.Count > 0 Then
                    Dim out() As String = lst.ToArray
                    phone = Join(out, "<br/>")
                End If
                Return phone
            End Get
        End Property


        ''' <summary>
        ''' Returns the localized "Browse Report" or "Email Report" string, looked up by this type.
        ''' Any other ReportViewerType value falls through to an empty string.
        ''' </summary>
        Public ReadOnly Property ReportViewerDisplay As String
            Get
                ' The test reads GlobalCore.Settings.ReportSettings, not Me. On any other
                ' ReportSettings instance, the label therefore follows the global setting, not
                ' that instance's own ReportViewer.
                If GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.Browser Then
                    Return ResourceManager.GetResourceString(Me.GetType, "Browse Report")
                ElseIf GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.EmailClient Then
                    Return ResourceManager.GetResourceString(Me.GetType, "Email Report")
                End If

                Return ""
            End Get
        End Property


        ''' <summary>
        ''' A fixed dotted category string handed to the configuration framework through
        ''' IConfigurable; it is the same for every instance.
        ''' </summary>
        ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "General.Reports"
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when ReportTemplate is Text and the name is one of the four listed
        ''' properties. Any other name, or any other template, gives False.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If ReportTemplate = ReportTemplateType.Text Then
                Select Case propertyname
                    ' These are matched as literal property-name strings, so renaming any of these
                    ' properties requires changing the string here as well. Note that the phone,
                    ' name and address fields are not in this list.
                    Case "LogoFilename", "Description", "Copyright", "Disclaimer"
                        Return True
                End Select
            End If

            Return False
        End Function

        ''' <summary>
        ''' Ignores the name and reports every property as enabled, whatever the current template or
        ''' viewer.
        ''' </summary>
        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled

            Return True

        End Function


        ''' <summary>
        ''' Returns the per-instance GUID string held in mConfigID, which stays fixed for the
        ''' lifetime of the object.
        ''' </summary>
        ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        ''' <summary>
        ''' A constant name, the same for every instance, unlike ObjectId, which differs between
        ''' instances.
        ''' </summary>
        ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Reports"
            End Get
        End Property


    End Class

End Namespace
