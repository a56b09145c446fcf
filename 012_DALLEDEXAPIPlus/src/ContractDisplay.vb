' Builds and caches the text shown for a contract, in three forms: a short Description, a
' FullDescription and a FullDetailedDescription. The first request for any form runs
' GenerateDescriptions, which fills all three from the contract's InternalDescription, an optional
' known prefix, resource lookups and the Settings.ContractDisplay mode. Description and
' FullDescription add the delayed marker at call time when the exchange's data is delayed, while
' the detailed form has the marker baked in when it is generated.
Imports DALLEDEX.T4Grid

''' <summary>Provides external clients with properties for displaying contracts.</summary>
''' <remarks>All contract properties and methods returning strings should go through this class to allow users to choose 
''' between prefixing, not prefixing, leading zeros, no leading zeros, etc. in the displays.</remarks>
''' <example>Static Function GetContractDescription(poContract As Contract) As String
''' 	Return poContract.Display.Description()
''' End Function</example>
Public Class ContractDisplay
    ''' <summary>
    ''' The three cached strings start empty; a whitespace-only value counts as not yet generated,
    ''' so it triggers regeneration on the next request.
    ''' </summary>
    Private moHost As Host
    Private moContract As Contract
    Private msDescription As String = Nothing
    Private msFullDescription As String = Nothing
    Private msFullDetailedDescription As String

    ''' <summary>
    ''' Only code in this assembly creates these; the contract passed in must already belong to an
    ''' exchange, because the description methods read Exchange.MarketDataType.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poContract As Contract)
        moHost = poHost
        moContract = poContract
    End Sub

    ''' <summary>Gets a pointer to the application host.</summary>
    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>Gets a reference to the Exchange object that owns this contract.</summary>
    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moContract.Exchange
        End Get
    End Property

    ''' <summary>Gets a reference to this object's underlying contract.</summary>
    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    ''' <summary>Gets the MarketType of this contract.</summary>
    Public ReadOnly Property Type() As MarketType
        Get
            Return moContract.Type
        End Get
    End Property

    ''' <summary>Same as Contract.ExchangeID</summary>
    Public ReadOnly Property ExchangeID() As String
        Get
            Return moContract.ExchangeID
        End Get
    End Property

    ''' <summary>Same as Contract.ContractID</summary>
    Public ReadOnly Property ContractID() As String
        Get
            Return moContract.ContractID
        End Get
    End Property

    ''' <summary>Gets the ContractType of this Market.</summary>
    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moContract.ContractType
        End Get
    End Property

    ''' <summary>Produces a best name for this contract, given available information.</summary>
    ''' <returns>Returns the short description according to the contract display setting, marked when the exchange data is delayed.</returns>
    Public Function Description(Optional ByVal pbIncludeDelayedIndicator As Boolean = True) As String
        ' Generation fills all three caches at once, so a later FullDescription or
        ' FullDetailedDescription call reuses this work.
        If String.IsNullOrWhiteSpace(msDescription) Then GenerateDescriptions()
        ' The marker is added on each call rather than cached, so Description(False) gives the
        ' bare text for sorting or matching.
        If pbIncludeDelayedIndicator AndAlso Me.Exchange.MarketDataType = MarketDataType.Delayed Then
            Return Chr(171) & msDescription
        Else
            Return msDescription
        End If
    End Function

    ''' <summary>Produces a best name for this contract, given available information.</summary>
    ''' <returns>Returns the full description, with any prefix, marked when the exchange data is delayed.</returns>
    Public Function FullDescription(Optional ByVal pbIncludeDelayedIndicator As Boolean = True) As String
        If String.IsNullOrWhiteSpace(msFullDescription) Then GenerateDescriptions()
        If pbIncludeDelayedIndicator AndAlso Me.Exchange.MarketDataType = MarketDataType.Delayed Then
            Return Chr(171) & msFullDescription
        Else
            Return msFullDescription
        End If
    End Function

    ''' <summary>
    ''' All three texts are built in one pass because the detailed form is assembled from the short
    ''' and full forms after they have been prefixed.
    ''' </summary>
    Private Sub GenerateDescriptions()
        Dim lsPrefix As String
        Dim lsDescription As String
        Dim lasPrefix() As String

        ' Cash contracts skip prefixes, resource lookups and display modes, and use the internal
        ' description as is for all three forms.
        If moContract.Type = MarketType.Cash Then
            msDescription = moContract.InternalDescription
            msFullDescription = moContract.InternalDescription
            msFullDetailedDescription = moContract.InternalDescription
        Else
            lsPrefix = ""
            lsDescription = moContract.InternalDescription

            ' Splitting at most once keeps any later colons in the description, so "SIM:AB:C"
            ' gives the prefix "SIM" and the description "AB:C".
            lasPrefix = Split(moContract.InternalDescription, ":", 2)
            If lasPrefix.Length = 2 Then
                Select Case lasPrefix(0)
                    ' Only these prefixes are stripped. For "XYZ:ABC" the prefix stays empty and
                    ' "XYZ:ABC" is used whole as the description.
                    Case "LV", "SIM", "DV", "D-30m", "D-12h", "D-1d", "D-2d", "D-3d", "D-4d", "D-5d"
                        lsPrefix = lasPrefix(0)
                        lsDescription = lasPrefix(1)
                End Select
            End If

            ' Both the prefix and the description are passed through the resource manager, so they
            ' can be shown in localized form.
            lsPrefix = ResourceManager.GetResourceString(Me.GetType(), lsPrefix, False, True)
            msFullDescription = ResourceManager.GetResourceString(Me.GetType(), lsDescription, False, True)

            If modTrace.goSwitchTrace.TraceVerbose Then
                Trace.WriteLine("ContractDisplay.GenerateDesriptions 1 Prefix=" & lsPrefix & "FullDetailedDescription=" & msFullDetailedDescription &
                                " FullDescription=" & msFullDescription & " Description=" & msDescription &
                                " ContractDisplay=" & Settings.ContractDisplay.ToString())
            End If

            ' The display mode picks the short form. The NoPrefix modes show a code, while the
            ' other modes reuse the full description.
            Select Case Settings.ContractDisplay
                ' This mode prefers the clearing code and uses ContractID only when the clearing
                ' code is blank.
                Case ContractDisplayMode.NoPrefix_AllZeros
                    If Not String.IsNullOrWhiteSpace(moContract.ClearingCode) Then
                        msDescription = moContract.ClearingCode
                    Else
                        msDescription = moContract.ContractID
                    End If
                Case ContractDisplayMode.NoPrefix_NoZeros
                    msDescription = moContract.ContractID
                ' The prefixed modes end up here, so the short and full descriptions match before
                ' the prefix is added.
                Case Else
                    msDescription = msFullDescription
            End Select

            If modTrace.goSwitchTrace.TraceVerbose Then
                Trace.WriteLine("ContractDisplay.GenerateDesriptions 2 Prefix=" & lsPrefix & "FullDetailedDescription=" & msFullDetailedDescription &
                                " FullDescription=" & msFullDescription & " Description=" & msDescription &
                                " ContractDisplay=" & Settings.ContractDisplay.ToString())
            End If

            ' The prefix is put back in front of both forms, so with "SIM" and a ContractID of
            ' "ES" in NoPrefix_NoZeros the short form becomes "SIM:ES".
            If Not String.IsNullOrWhiteSpace(lsPrefix) Then
                msDescription = lsPrefix & ":" & msDescription
                msFullDescription = lsPrefix & ":" & msFullDescription
            End If

            If modTrace.goSwitchTrace.TraceVerbose Then
                Trace.WriteLine("ContractDisplay.GenerateDesriptions 3 Prefix=" & lsPrefix & "FullDetailedDescription=" & msFullDetailedDescription &
                                " FullDescription=" & msFullDescription & " Description=" & msDescription &
                                " ContractDisplay=" & Settings.ContractDisplay.ToString())
            End If

            ' This runs last because it uses the values set above, with the delayed marker
            ' added as Description(True) and FullDescription(True) would. The cached detailed
            ' text keeps the delayed marker as it was when generated.
            Dim lsShownDescription As String = msDescription
            Dim lsShownFullDescription As String = msFullDescription
            If Me.Exchange.MarketDataType = MarketDataType.Delayed Then
                lsShownDescription = Chr(171) & msDescription
                lsShownFullDescription = Chr(171) & msFullDescription
            End If
            ' Each mode adds, in brackets, the parts the short form lacks. A clearing code is
            ' added only when it is set and differs from ContractID.
            Select Case Settings.ContractDisplay
                ' The short form is ContractID, so the brackets hold the full description and,
                ' when it differs, the clearing code.
                Case ContractDisplayMode.NoPrefix_NoZeros
                    If Not String.IsNullOrWhiteSpace(Me.Contract.ClearingCode) AndAlso Me.Contract.ClearingCode <> Me.Contract.ContractID Then
                        msFullDetailedDescription = lsShownDescription & " " & ResourceManager.GetResourceEnumString(Me.Contract.ContractType) & " (" & lsShownFullDescription & ", " & Me.Contract.ClearingCode.ToString & ")"
                    Else
                        msFullDetailedDescription = lsShownDescription & " " & ResourceManager.GetResourceEnumString(Me.Contract.ContractType) & "(" & lsShownFullDescription & ")"
                    End If
                ' The short form may already be the clearing code, so the brackets hold the full
                ' description and ContractID instead.
                Case ContractDisplayMode.NoPrefix_AllZeros
                    If Not String.IsNullOrWhiteSpace(Me.Contract.ClearingCode) AndAlso Me.Contract.ClearingCode <> Me.Contract.ContractID Then
                        msFullDetailedDescription = lsShownDescription & " " & ResourceManager.GetResourceEnumString(Me.Contract.ContractType) & " (" & lsShownFullDescription & ", " & Me.Contract.ContractID & ")"
                    Else
                        msFullDetailedDescription = lsShownDescription & " " & ResourceManager.GetResourceEnumString(Me.Contract.ContractType) & " (" & lsShownFullDescription & ")"
                    End If
                ' The short form already holds the full description, so the brackets hold
                ' ContractID and, when it differs, the clearing code.
                Case Else        'PREFIX_NOZEROS & PREFIX_ALLZEROS
                    If Not String.IsNullOrWhiteSpace(Me.Contract.ClearingCode) AndAlso Me.Contract.ClearingCode <> Me.Contract.ContractID Then
                        msFullDetailedDescription = lsShownDescription & " " & ResourceManager.GetResourceEnumString(Me.Contract.ContractType) & " (" & Me.Contract.ContractID & ", " & Me.Contract.ClearingCode & ")"
                    Else
                        msFullDetailedDescription = lsShownDescription & " " & ResourceManager.GetResourceEnumString(Me.Contract.ContractType) & " (" & Me.Contract.ContractID & ")"
                    End If
            End Select

            If modTrace.goSwitchTrace.TraceVerbose Then
                Trace.WriteLine("ContractDisplay.GenerateDesriptions 4 Prefix=" & lsPrefix & "FullDetailedDescription=" & msFullDetailedDescription &
                                " FullDescription=" & msFullDescription & " Description=" & msDescription &
                                " ContractDisplay=" & Settings.ContractDisplay.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' This form is never given the delayed marker at call time; it carries whatever marker applied
    ''' when it was generated.
    ''' </summary>
    Public Function FullDetailedDescription() As String
        If String.IsNullOrWhiteSpace(msFullDetailedDescription) Then GenerateDescriptions()
        Return msFullDetailedDescription
    End Function

    ''' <summary>
    ''' ToString gives the short form with the delayed marker, as Description() does by default.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Description()
    End Function
End Class
