' A contract history window that chooses which contracts to show when it loads and saves that
' choice back. OnLoad first reads the saved attributes through LoadSettings, then picks the
' contract list in this order. Startup parameters come first; failing those, the saved
' comma-separated Exchanges/Contracts pairs; failing those, the single ExchangeID/ContractID pair,
' plus related contracts when a saved "Options" grid layout was selected. OH.Init receives the
' result. SaveSettings writes OH's current contracts as two parallel comma-joined lists, so the
' next load can rebuild them pair by pair. The window title follows OH's description.
Imports DALLEDEX.APIPlus

Namespace ContractHistory

  Friend Class frmContractHistory : Inherits frmCore

#Region "Member Variables"
    <Obsolete("This only exists for forward compatability.  Backward compatability does not exist.  Once users have saved post version 4.3.23.35 this can be removed.")>
    Private msLoaded_ExchangeID As String = ""
    <Obsolete("This only exists for forward compatability.  Backward compatability does not exist.  Once users have saved post version 4.3.23.35 this can be removed.")>
    Private msLoaded_ContractID As String = ""
    ''' <summary>
    ''' Parallel comma-separated lists. Position i in each list forms one exchange/contract pair.
    ''' </summary>
    Private msLoaded_Exchanges As String = ""
    Private msLoaded_Contracts As String = ""
#End Region

    Public Sub New()
      MyBase.New()
      InitializeComponent()
    End Sub
    Public Sub New(poParams As WindowStartupParams)
      MyBase.New(poParams, T4ClientWindow.OptionHistory, IcoResource.OptionHistory)
      InitializeComponent()
      InitializeScreenText()
      CombineText = True
    End Sub

#Region "Event Handlers"

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
      MyBase.OnCoreSettingsChanged(SettingType)
      ' SettingType is a set of flags. The mask test matches Display even when it arrives combined
      ' with other flags.
      If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
        ThemeController.ApplyThemeToTip(ttTips)
      End If
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
      MyBase.OnLoad(e)
      ' The panel stays hidden and layout suspended while contracts load. Both are restored after
      ' the Try, so the window still shows if loading fails.
      Me.SuspendLayout()
      Me.pnlNonTabs.Visible = False
      Try
        Me.Text = GetResourceString(Me.GetType, "Contract History Loading...")
        ' This has to run before the checks below, because it fills the msLoaded_* fields they
        ' read.
        Me.LoadSettings(StartupParams.Settings)

        Dim poList As New List(Of Contract)

        If StartupParams.ContractList Is Nothing OrElse StartupParams.ContractList.Count = 0 Then
          ' Both lists must be present and of equal length. For example, "CME,CME" with "ES" gives
          ' lengths 2 and 1, so no contract is loaded from them. Pairs whose contract lookup
          ' returns Nothing are skipped.
          If msLoaded_Exchanges <> "" AndAlso msLoaded_Contracts <> "" Then
            Dim lsExchangeIDs = Split(msLoaded_Exchanges, ",")
            Dim lsContractIDs = Split(msLoaded_Contracts, ",")
            If lsExchangeIDs.Length = lsContractIDs.Length Then
              For i As Integer = 0 To lsExchangeIDs.Length - 1
                Dim contract As Contract = GlobalCore.Host.MarketData.GetContract(lsExchangeIDs(i), lsContractIDs(i))
                If contract IsNot Nothing Then
                  poList.Add(contract)
                End If
              Next

            End If

          Else
            ' Fallback for settings that only hold the single ExchangeID/ContractID pair. That
            ' contract goes first and any related contracts follow it.
            Dim moContract = GlobalCore.Host.MarketData.GetContract(msLoaded_ExchangeID, msLoaded_ContractID)
            If moContract IsNot Nothing Then
              poList.Insert(0, moContract)

              ' Every GridLayout node in the settings named "Options" with Selected="True" appends
              ' the related contracts. More than one such node appends them again.
              Dim nodeList As Xml.XmlNodeList = StartupParams.Settings.SelectNodes("descendant-or-self::GridLayout")
              For Each instanceNode As Xml.XmlNode In nodeList
                Dim layoutName As String = GetAttribute(instanceNode, "LayoutName", "")
                Dim selected As String = GetAttribute(instanceNode, "Selected", "")
                If layoutName = "Options" AndAlso selected = "True" Then
                  Dim optionList As New List(Of Contract)
                  optionList = GlobalCore.Host.MarketData.GetRelatedContracts(moContract)
                  poList.AddRange(optionList)
                End If

              Next instanceNode

            End If
          End If
        Else
          ' The startup list is used as given, and the saved attributes are ignored.
          poList = StartupParams.ContractList
        End If

        OH.Init(poList)
      Catch ex As Exception
        ' Errors are only traced. The code below still shows the panel and reports the form as
        ' loaded.
        Trace.WriteLine("frmOptionHistory::Display Error: " & ex.ToString, "Error")
      End Try

      Me.pnlNonTabs.Visible = True
      Me.ResumeLayout(False)

      If GlobalCore IsNot Nothing Then
        GlobalCore.Forms.FormLoaded(Me)
      End If
    End Sub

    ''' <summary>
    ''' Because the base is not called, the form does not raise its MouseWheel event.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As System.Windows.Forms.MouseEventArgs)
    End Sub

    Private Sub frmOptionHistory_Deactivate(sender As Object, e As System.EventArgs) Handles Me.Deactivate
      Me.Refresh()
    End Sub

    Private Sub OH_DescriptionChanged() Handles OH.DescriptionChanged
      Me.Text = Me.OH.Description
    End Sub

#End Region

#Region "Settings"
    Public Overrides Sub SaveSettings(poNode As Xml.XmlNode, Optional pblnMinimum As Boolean = False)
      MyBase.SaveSettings(poNode, pblnMinimum)
      If poNode IsNot Nothing Then
        If pblnMinimum = False Then
          ' Both arrays are filled in the same order, so index i of each describes one contract.
          Dim contractList = Me.OH.GetContracts
          ' With no contracts, no Exchanges or Contracts attributes are written.
          If contractList.Count > 0 Then
            Dim csArray(contractList.Count - 1) As String
            Dim exArray(contractList.Count - 1) As String
            Dim index As Integer = 0
            For Each con In contractList
              csArray(index) = con.ContractID
              exArray(index) = con.ExchangeID
              index = index + 1
            Next
            SaveAttribute(poNode, "Exchanges", Join(exArray, ","))
            SaveAttribute(poNode, "Contracts", Join(csArray, ","))
          End If
        End If
        ' OH always saves its full settings, even when pblnMinimum is True.
        Me.OH.SaveSettings(poNode, False)
      End If
    End Sub

    Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
      MyBase.LoadSettings(poNode)
      Try
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)

        OH.LoadSettings(poNode)
        ' The single ExchangeID/ContractID attributes are still read so that older saved layouts
        ' load, but SaveSettings never writes them.
        msLoaded_ExchangeID = GetAttribute(poNode, "ExchangeID", "")
        msLoaded_ContractID = GetAttribute(poNode, "ContractID", "")
        msLoaded_Exchanges = GetAttribute(poNode, "Exchanges", "")
        msLoaded_Contracts = GetAttribute(poNode, "Contracts", "")

      Catch ex As Exception
        Trace.WriteLine(String.Format("frmOptionHistory::LoadSettings Error: {0}", ex.ToString), "Error")
      End Try

    End Sub

#End Region

#Region "Initialize Screen Text"
    Protected Sub InitializeScreenText()

    End Sub
#End Region

  End Class

End Namespace
