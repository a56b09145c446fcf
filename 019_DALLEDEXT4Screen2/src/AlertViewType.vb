' Lists alert trigger kinds with display text. Undefined is 0 and the rest start at 100.
Imports System.ComponentModel

Public Enum AlertViewType
    Undefined
    <Description("On Fill")> Alert_OnFill = 100
    <Description("On Working")> Alert_OnWorking
    <Description("On Submission")> Alert_OnSubmission
    ''' <summary>
    ''' The explicit 104 leaves 103 unassigned, so later members count on to
    ''' Alert_OnOptionPartialFill = 110.
    ''' </summary>
    <Description("On Rejected")> Alert_OnRejected = 104
    <Description("On Pulled")> Alert_OnPulled
    <Description("On Partial Fill")> Alert_OnPartialFill
    <Description("On Pit Fill")> Alert_OnPitFill
    <Description("On RFQ")> Alert_OnRFQ
    <Description("On Option Fill")> Alert_OnOptionFill
    <Description("On Partial Option Fill")> Alert_OnOptionPartialFill
End Enum
