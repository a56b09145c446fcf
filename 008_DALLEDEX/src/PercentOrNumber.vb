Imports System.Globalization

''' <summary>
''' A value that is either a plain number or a percentage ("25%"), or empty.
''' </summary>
<Serializable>
Public Structure PercentOrNumber

    ''' <summary>
    ''' A default structure has mbHasValue False, so Empty equals New PercentOrNumber() and shows as
    ''' "".
    ''' </summary>
    Public Shared ReadOnly Empty As New PercentOrNumber

    ''' <summary>
    ''' A percentage is held as its fraction, so Value can be used directly as a multiplier.
    ''' </summary>
    Private ReadOnly mdValue As Decimal
    Private ReadOnly mbHasValue As Boolean
    Private ReadOnly mbIsPercentage As Boolean

    Public Sub New(ByVal pdValue As Decimal, ByVal pbIsPercentage As Boolean)
        mdValue = pdValue
        mbIsPercentage = pbIsPercentage
        mbHasValue = True
    End Sub

    ''' <summary>The number, or the percentage as a fraction ("25%" gives 0.25).</summary>
    Public ReadOnly Property Value As Decimal
        Get
            Return mdValue
        End Get
    End Property

    Public ReadOnly Property HasValue As Boolean
        Get
            Return mbHasValue
        End Get
    End Property

    Public ReadOnly Property IsPercentage As Boolean
        Get
            Return mbIsPercentage
        End Get
    End Property

    ''' <summary>Reads "12.5" or "25%"; empty or unreadable text gives Empty.</summary>
    Public Shared Function Parse(ByVal psText As String) As PercentOrNumber
        If String.IsNullOrWhiteSpace(psText) Then Return Empty
        Dim lsText As String = psText.Trim()
        Dim lbPercent As Boolean = lsText.EndsWith("%")
        ' The "%" and any space before it are dropped, so "25 %" reads like "25%".
        If lbPercent Then lsText = lsText.Substring(0, lsText.Length - 1).Trim()
        Dim ldValue As Decimal
        ' The invariant culture is used whatever the user's culture is: "." is the decimal point
        ' and "," a group separator. Any text that fails to parse gives Empty rather than
        ' throwing.
        If Not Decimal.TryParse(lsText, NumberStyles.Number, CultureInfo.InvariantCulture, ldValue) Then Return Empty
        ' "25%" is stored as 25 / 100 = 0.25 with IsPercentage True, and "12.5" as 12.5 with
        ' IsPercentage False.
        Return New PercentOrNumber(If(lbPercent, ldValue / 100D, ldValue), lbPercent)
    End Function

    Public Overrides Function ToString() As String
        If Not mbHasValue Then Return ""
        ' Scales the fraction back by 100 before adding the "%", so a parsed percentage prints in
        ' the units it was typed in.
        If mbIsPercentage Then Return (mdValue * 100D).ToString(CultureInfo.InvariantCulture) & "%"
        Return mdValue.ToString(CultureInfo.InvariantCulture)
    End Function

End Structure
