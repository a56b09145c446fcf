Imports DALLEDEX.APIPlus

Namespace OptionSheet

    ''' <summary>
    ''' Fills the sheet's months toolstrip with one checked button per expiry of the contract (the
    ''' shown one checked) and reports the expiry a click picks.
    ''' </summary>
    Friend Class TabMonthsController

        Public Event MonthSelected(ByVal poContractExpiry As APIPlus.ContractExpiry)

        Private ReadOnly moToolStrip As ToolStrip

        Public Sub New(ByVal poToolStrip As ToolStrip)
            moToolStrip = poToolStrip
        End Sub

        ''' <summary>Lists the expiries of the expiry's contract, in the contract's order.</summary>
        Public Sub Init(ByVal poContractExpiry As APIPlus.ContractExpiry)
            moToolStrip.SuspendLayout()
            Try
                For Each loItem As ToolStripItem In moToolStrip.Items
                    ' Detaching the handler before clearing means the discarded buttons no longer
                    ' call Item_Click.
                    RemoveHandler loItem.Click, AddressOf Item_Click
                Next
                moToolStrip.Items.Clear()
                ' Returning here still runs the Finally block, so layout resumes and the strip
                ' stays empty.
                If poContractExpiry Is Nothing Then Return
                For Each loCE As APIPlus.ContractExpiry In poContractExpiry.Contract.Expiries
                    Dim loButton As New ToolStripButton(modGlobal.GetExpiryDateDisplay(loCE.ExpiryDate))
                    loButton.Tag = loCE
                    ' With CheckOnClick off, Item_Click alone sets the checked states, so a click
                    ' never unchecks the shown month.
                    loButton.CheckOnClick = False
                    ' The check is by reference, so only the very expiry instance passed in is
                    ' checked.
                    loButton.Checked = loCE Is poContractExpiry
                    AddHandler loButton.Click, AddressOf Item_Click
                    moToolStrip.Items.Add(loButton)
                Next
            Finally
                moToolStrip.ResumeLayout()
            End Try
        End Sub

        Private Sub Item_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim loButton As ToolStripButton = TryCast(sender, ToolStripButton)
            If loButton Is Nothing Then Return
            For Each loItem As ToolStripItem In moToolStrip.Items
                Dim loOther As ToolStripButton = TryCast(loItem, ToolStripButton)
                ' Only the clicked button ends up checked; items that are not buttons are left
                ' alone.
                If loOther IsNot Nothing Then loOther.Checked = loOther Is loButton
            Next
            ' Listeners get Nothing when the button's Tag holds no ContractExpiry.
            RaiseEvent MonthSelected(TryCast(loButton.Tag, APIPlus.ContractExpiry))
        End Sub

    End Class

End Namespace
