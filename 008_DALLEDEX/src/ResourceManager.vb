Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Text

''' <summary>How GetResourceString shapes the text it returns.</summary>
Public Enum ResourceStringFormatType
    ''' <summary>
    ''' None, NoChange, Standard, Generic and BasicString all hold 0, so they compare equal and
    ''' FormatText returns their text unchanged; each unassigned member counts on from the one
    ''' before, so Colon is 1.
    ''' </summary>
    None = 0
    NoChange = None
    Standard = None
    Generic = None
    BasicString = None
    Colon
    ColonAfterToken
    Label
    Suffix
    Postfix
    Ellipsis
    ''' <summary>
    ''' Each alias shares the value it names, so Ellipses, FirstCapital, PROPER_CASE and UPPER_CASE
    ''' format exactly like Ellipsis, ucfirst, InTitleCase and Uppercase.
    ''' </summary>
    Ellipses = Ellipsis
    Parentheses
    ucfirst
    FirstCapital = ucfirst
    SingleCap
    Sentence
    Capitalized
    InTitleCase
    PROPER_CASE = InTitleCase
    LowercaseFirstLetter
    Uppercase
    UPPER_CASE = Uppercase
    GENERAL_LETTER_CAPTION
    ControlCaption
    Instruction
    ShortString
    Pluralized
    ToOperatingSystem
End Enum

''' <summary>A language the user can pick at login.</summary>
Public Class CultureItem

    Public ReadOnly Property Name As String
    Public ReadOnly Property DisplayName As String

    Public Sub New(ByVal psName As String, ByVal psDisplayName As String)
        Name = psName
        DisplayName = psDisplayName
    End Sub

    ''' <summary>
    ''' Anything that shows the item as text shows DisplayName, not the culture name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class

''' <summary>
''' The text lookup for the user's language. The program ships no translation tables, so every
''' lookup gives the text it is asked for, shaped per ResourceStringFormatType. In a language other
''' than the default, each text looked up is recorded once in NewMissingResources, which the host
''' reports to the server.
''' </summary>
Public NotInheritable Class ResourceManager

    <Serializable>
    Public Class MissingResource
        Public Property TypeName As String
        Public Property Text As String
        Public Property Culture As String

        ''' <summary>
        ''' The parameterless constructor and settable properties let a MissingResource be built
        ''' empty and filled property by property.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal psTypeName As String, ByVal psText As String, ByVal psCulture As String)
            TypeName = psTypeName
            Text = psText
            Culture = psCulture
        End Sub

        ''' <summary>
        ''' Joins the three fields with '|': culture "de-DE", type "X.Form1", text "Play" gives
        ''' "de-DE|X.Form1|Play", so the same text under another type or culture is a separate
        ''' entry.
        ''' </summary>
        Public Function Key() As String
            Return Culture & "|" & TypeName & "|" & Text
        End Function
    End Class

    Public Const DefaultCulture As String = "en-US"

    ''' <summary>
    ''' Shared by every caller on every thread.
    ''' </summary>
    Private Shared msCurrentCulture As String = DefaultCulture
    ''' <summary>
    ''' Remembers every key ever recorded. Because RecordMissing checks it first, an entry taken out
    ''' of NewMissingResources is not added again.
    ''' </summary>
    Private Shared ReadOnly moReported As New ConcurrentDictionary(Of String, Boolean)

    Public Shared ReadOnly NewMissingResources As New ConcurrentDictionary(Of String, MissingResource)

    ''' <summary>
    ''' Only shared members are used, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Property CurrentCulture As String
        Get
            Return msCurrentCulture
        End Get
        Set(value As String)
            ' Nothing or "" falls back to DefaultCulture, so msCurrentCulture is never Nothing,
            ' which the StartsWith in IsDefaultLanguage relies on.
            msCurrentCulture = If(String.IsNullOrEmpty(value), DefaultCulture, value)
        End Set
    End Property

    Public Shared ReadOnly Property IsDefaultLanguage As Boolean
        Get
            ' Any culture starting with "en" counts as the default: "en-GB" gives True, and
            ' nothing is recorded for it.
            Return msCurrentCulture.StartsWith("en", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Shared Function GetSupportedCultures() As CultureItem()
        ' Only the default culture is offered; NativeName gives its name in its own language.
        Return {New CultureItem(DefaultCulture, New CultureInfo(DefaultCulture).NativeName)}
    End Function

    Public Shared Function GetResourceString(ByVal poType As Type, ByVal psText As String) As String
        ' None formats nothing, but the text is still recorded.
        Return GetResourceString(poType, psText, ResourceStringFormatType.None)
    End Function

    ''' <summary>
    ''' pbFormat False returns the text as it is; pbRecordMissing False keeps texts that come from
    ''' data (exchange descriptions) out of the missing list.
    ''' </summary>
    Public Shared Function GetResourceString(ByVal poType As Type, ByVal psText As String, ByVal pbFormat As Boolean, ByVal pbRecordMissing As Boolean) As String
        ' The text comes back unchanged whatever pbFormat holds. Nothing gives "" and is never
        ' recorded.
        If psText Is Nothing Then Return ""
        If pbRecordMissing Then RecordMissing(poType, psText)
        Return psText
    End Function

    Public Shared Function GetResourceString(ByVal poType As Type, ByVal psText As String, ByVal penFormat As ResourceStringFormatType) As String
        If psText Is Nothing Then Return ""
        ' The raw text is recorded before formatting, so "Name" asked for with Colon records
        ' "Name", not "Name:".
        RecordMissing(poType, psText)
        Return FormatText(psText, penFormat)
    End Function

    ''' <summary>An enum value's name in words: "StopLimit" gives "Stop Limit".</summary>
    Public Shared Function GetResourceEnumString(ByVal poValue As Object) As String
        If poValue Is Nothing Then Return ""
        ' For a value with no named member, ToString gives its number, which passes through
        ' unchanged.
        Dim lsName As String = poValue.ToString()
        Dim loText As New StringBuilder
        For i As Integer = 0 To lsName.Length - 1
            Dim c As Char = lsName(i)
            If c = "_"c Then
                loText.Append(" "c)
                Continue For
            End If
            ' A space goes in only where an uppercase letter follows a lowercase one: "StopLimit"
            ' gives "Stop Limit", but "GTCOrder" stays "GTCOrder" and "STOP_LIMIT" gives "STOP
            ' LIMIT".
            If i > 0 AndAlso Char.IsUpper(c) AndAlso Char.IsLower(lsName(i - 1)) Then loText.Append(" "c)
            loText.Append(c)
        Next
        ' Recorded under the enum's own full type name.
        Return GetResourceString(poValue.GetType(), loText.ToString())
    End Function

    Private Shared Sub RecordMissing(ByVal poType As Type, ByVal psText As String)
        If IsDefaultLanguage OrElse psText.Length = 0 Then Return
        ' A Nothing type is recorded with an empty type name.
        Dim loResource As New MissingResource(If(poType Is Nothing, "", poType.FullName), psText, msCurrentCulture)
        ' TryAdd is atomic, so when two threads record the same text at once only one adds it to
        ' NewMissingResources.
        If moReported.TryAdd(loResource.Key(), True) Then NewMissingResources.TryAdd(loResource.Key(), loResource)
    End Sub

    Private Shared Function FormatText(ByVal psText As String, ByVal penFormat As ResourceStringFormatType) As String
        ' Empty text returns here, before psText(0) below could fail.
        If psText.Length = 0 Then Return psText
        Select Case penFormat
            Case ResourceStringFormatType.Colon, ResourceStringFormatType.ColonAfterToken, ResourceStringFormatType.Label
                ' Adds nothing when the suffix is already there: "Name:" stays "Name:".
                Return If(psText.EndsWith(":"), psText, psText & ":")
            Case ResourceStringFormatType.Ellipsis
                Return If(psText.EndsWith("..."), psText, psText & "...")
            Case ResourceStringFormatType.Parentheses
                Return "(" & psText & ")"
            Case ResourceStringFormatType.ucfirst, ResourceStringFormatType.SingleCap, ResourceStringFormatType.ControlCaption
                ' Only the first character changes: "sELL" gives "SELL".
                Return Char.ToUpper(psText(0)) & psText.Substring(1)
            Case ResourceStringFormatType.Sentence
                ' Lowers the rest as well: "sELL now" gives "Sell now".
                Return Char.ToUpper(psText(0)) & psText.Substring(1).ToLower()
            Case ResourceStringFormatType.Capitalized, ResourceStringFormatType.InTitleCase, ResourceStringFormatType.GENERAL_LETTER_CAPTION
                ' Uses the thread's current culture, not msCurrentCulture; ToTitleCase leaves
                ' all-uppercase words alone, so "buy USD" gives "Buy USD".
                Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(psText)
            Case ResourceStringFormatType.LowercaseFirstLetter
                Return Char.ToLower(psText(0)) & psText.Substring(1)
            Case ResourceStringFormatType.Uppercase
                Return psText.ToUpper()
            ' The None aliases and members with no case here, such as Suffix, Pluralized and
            ' ToOperatingSystem, return the text unchanged.
            Case Else
                Return psText
        End Select
    End Function

End Class

''' <summary>
''' The lookup called on the type that owns the text: GetType(X).GetResourceString("Play"). A module's
''' members answer unqualified calls anywhere under DALLEDEX before the imported ResourceManager, so
''' every form of ResourceManager.GetResourceString stands here.
''' </summary>
Public Module ResourceManagerExtensions

    ''' <summary>
    ''' Each extension forwards to the ResourceManager overload with the same parameters, so
    ''' recording and formatting are the same either way.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetResourceString(ByVal poType As Type, ByVal psText As String) As String
        Return ResourceManager.GetResourceString(poType, psText)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetResourceString(ByVal poType As Type, ByVal psText As String, ByVal penFormat As ResourceStringFormatType) As String
        Return ResourceManager.GetResourceString(poType, psText, penFormat)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetResourceString(ByVal poType As Type, ByVal psText As String, ByVal pbFormat As Boolean, ByVal pbRecordMissing As Boolean) As String
        Return ResourceManager.GetResourceString(poType, psText, pbFormat, pbRecordMissing)
    End Function

End Module
