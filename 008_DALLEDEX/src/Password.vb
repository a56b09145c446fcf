Imports System.Xml

''' <summary>
''' The password policy the server sets at login: with complexity on, a new password has at
''' least 8 characters, an upper and a lower case letter and a digit, and does not contain the
''' user name; with it off, it must only be non-empty.
''' </summary>
Public NotInheritable Class Password

    Public Const MinLengthComplex As Integer = 8

    Private Sub New()
    End Sub

    ''' <summary>"" when the password meets the policy, else what it lacks.</summary>
    Public Shared Function CheckComplexity(ByVal psPassword As String, ByVal psUsername As String, ByVal pbComplexity As Boolean) As String
        If String.IsNullOrEmpty(psPassword) Then Return "The password cannot be empty."
        If Not pbComplexity Then Return ""
        If psPassword.Length < MinLengthComplex Then Return String.Format("The password must be at least {0} characters long.", MinLengthComplex)
        If Not psPassword.Any(AddressOf Char.IsUpper) Then Return "The password must contain an upper case letter."
        If Not psPassword.Any(AddressOf Char.IsLower) Then Return "The password must contain a lower case letter."
        If Not psPassword.Any(AddressOf Char.IsDigit) Then Return "The password must contain a digit."
        If Not String.IsNullOrEmpty(psUsername) AndAlso psPassword.IndexOf(psUsername, StringComparison.OrdinalIgnoreCase) >= 0 Then Return "The password must not contain the user name."
        Return ""
    End Function

    Private Shared Function Rules(ByVal pbComplexity As Boolean, ByVal piExpireDays As Integer, ByVal piHistoryDays As Integer) As List(Of String)
        Dim loRules As New List(Of String)
        If pbComplexity Then
            loRules.Add(String.Format("At least {0} characters", MinLengthComplex))
            loRules.Add("At least one upper case letter, one lower case letter and one digit")
            loRules.Add("Must not contain the user name")
        Else
            loRules.Add("Must not be empty")
        End If
        If piExpireDays > 0 Then loRules.Add(String.Format("Expires after {0} days", piExpireDays))
        If piHistoryDays > 0 Then loRules.Add(String.Format("Cannot reuse a password used in the last {0} days", piHistoryDays))
        Return loRules
    End Function

    ''' <summary>The policy as XML: &lt;PasswordComplexity&gt; with one &lt;Rule Text="..."/&gt; a rule.</summary>
    Public Shared Function ComplexityDescription(ByVal pbComplexity As Boolean, ByVal piExpireDays As Integer, ByVal piHistoryDays As Integer) As XmlDocument
        Dim loDoc As New XmlDocument
        Dim loRoot As XmlElement = loDoc.CreateElement("PasswordComplexity")
        loDoc.AppendChild(loRoot)
        XMLUtil.SaveAttribute(loRoot, "Complexity", pbComplexity)
        XMLUtil.SaveAttribute(loRoot, "ExpireDays", piExpireDays)
        XMLUtil.SaveAttribute(loRoot, "HistoryDays", piHistoryDays)
        For Each lsRule As String In Rules(pbComplexity, piExpireDays, piHistoryDays)
            Dim loRule As XmlElement = loDoc.CreateElement("Rule")
            XMLUtil.SaveAttribute(loRule, "Text", lsRule)
            loRoot.AppendChild(loRule)
        Next
        Return loDoc
    End Function

    ''' <summary>The policy as lines of text for a message box.</summary>
    Public Shared Function ComplexityDescriptionDisplay(ByVal pbComplexity As Boolean, ByVal piExpireDays As Integer, ByVal piHistoryDays As Integer) As String
        Return "Password requirements:" & Environment.NewLine & String.Join(Environment.NewLine, Rules(pbComplexity, piExpireDays, piHistoryDays).Select(Function(r) "- " & r))
    End Function

End Class
