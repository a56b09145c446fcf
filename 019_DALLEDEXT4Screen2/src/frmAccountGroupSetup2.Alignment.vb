Partial Class frmAccountGroupSetup2
    ''' <summary>
    ''' Cell alignment flags of the group grid's columns, combined with Or into a T4Grid
    ''' TextAlignment: HCENTER Or VCENTER is TextAlignment.CenterMiddle.
    ''' </summary>
    <Flags()>
    Private Enum UserAlignment
        HCENTER = T4Grid.TextAlignment.CenterMiddle And &HF
        VCENTER = T4Grid.TextAlignment.CenterMiddle And &HF0
    End Enum
End Class
