' Keeps a per-firm group of the host's real accounts and the firm's parsed settings. Subscribe
' builds the group once from the host's current account list, then the AccountDetails handler adds
' or removes accounts as their details change. Unsubscribe drops the group and the list, so a
' later Subscribe starts over. SetDetails separately stores the firm message and decodes its
' trigger-action and auto-liquidation JSON.
Imports DALLEDEX.Messages

Public Class Firm
    Private moHost As Host
    Private msFirm As String
    Private moGroup As AccountGroup

    ''' <summary>
    ''' WithEvents routes this list's AccountDetails events to the handler below only while the
    ''' field holds a list; setting it to Nothing detaches the handler.
    ''' </summary>
    Private WithEvents moAccounts As AccountList

    Private moDetails As New MsgFirmDetails
    Private moFirmTriggerActions As New FirmTriggerActions
    Private moFirmAutoLiq As New FirmAutoLiq

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property iu() As String
        Get
            Return msFirm
        End Get
    End Property

    Public ReadOnly Property Group() As Account
        Get
            Return moGroup
        End Get
    End Property

    Friend Sub New(ByVal poHost As Host, ByVal psFirm As String)
        moHost = poHost
        msFirm = psFirm
    End Sub

    Public ReadOnly Property IsSubscribed As Boolean
        Get
            Return moGroup IsNot Nothing
        End Get
    End Property

    Public Sub [Subscribe]()

        If moGroup Is Nothing Then

            moAccounts = moHost.AccountData.Accounts

            ' Each subscription gets a new GUID identifier, and the firm string is passed for both
            ' of the next two arguments.
            moGroup = New AccountGroup(moHost, Guid.NewGuid.ToString, msFirm, msFirm)
            ' The adds below are bracketed by BeginUpdate and EndUpdate, and the Finally block
            ' runs EndUpdate even when enumerating the accounts throws.
            moGroup.BeginUpdate()

            Try

                For Each loAccount As Account In moAccounts

                    If loAccount.Firm = msFirm AndAlso loAccount.Type = Account.AccountType.Real Then

                        ' Already present?

                        If Not moGroup.GroupMembers.Contains(loAccount.AccountID) Then
                            moGroup.GroupMembers.Add(loAccount, 0, AccountGroup.MemberType.Normal)
                        End If

                    End If

                Next

            Catch loEx As Exception

                Throw loEx

            Finally

                moGroup.EndUpdate()

            End Try

        End If

    End Sub

    Public Sub Unsubscribe()
        If moGroup IsNot Nothing Then

            ' Clearing moAccounts unhooks the event handler, and clearing moGroup makes
            ' IsSubscribed false.
            moAccounts = Nothing
            moGroup = Nothing

        End If
    End Sub

    Public Sub SetDetails(ByVal msgDetails As MsgFirmDetails)
        moDetails = msgDetails

        Try
            ' The two JSON fields are decoded independently; a Nothing result or an exception
            ' falls back to a new default object, so these properties never return Nothing.
            moFirmTriggerActions = JsonUtil.FromJSON(Of FirmTriggerActions)(msgDetails.TriggerActionJSON)

            If moFirmTriggerActions Is Nothing Then moFirmTriggerActions = New FirmTriggerActions
        Catch loEx As Exception
            moFirmTriggerActions = New FirmTriggerActions
        End Try

        Try
            moFirmAutoLiq = JsonUtil.FromJSON(Of FirmAutoLiq)(msgDetails.AutoLiqJSON)

            If moFirmAutoLiq Is Nothing Then moFirmAutoLiq = New FirmAutoLiq
        Catch loEx As Exception
            moFirmAutoLiq = New FirmAutoLiq
        End Try

    End Sub

    Public ReadOnly Property TriggerActions() As FirmTriggerActions
        Get
            Return moFirmTriggerActions
        End Get
    End Property
    Public ReadOnly Property AutoLiq() As FirmAutoLiq
        Get
            Return moFirmAutoLiq
        End Get
    End Property

    ''' <summary>
    ''' A matching account is added once, keyed by AccountID; an account whose firm or type no
    ''' longer matches is removed, so the group follows live changes.
    ''' </summary>
    Private Sub moAccounts_AccountDetails(poAccount As Account) Handles moAccounts.AccountDetails

        If moGroup IsNot Nothing Then

            If poAccount.Firm = msFirm AndAlso poAccount.Type = Account.AccountType.Real Then

                If Not moGroup.GroupMembers.Contains(poAccount.AccountID) Then
                    moGroup.GroupMembers.Add(poAccount, 0, AccountGroup.MemberType.Normal)
                End If

            Else
                ' Remove from group?

                If moGroup.GroupMembers.Contains(poAccount.AccountID) Then

                    moGroup.GroupMembers.Remove(poAccount.AccountID)

                End If

            End If

        End If

    End Sub

End Class
