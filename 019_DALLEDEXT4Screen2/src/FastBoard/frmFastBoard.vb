' Shows FG in a window whose title always follows FG's description, and passes settings load and
' save through to FG after the base form has handled them. On load it applies saved settings and
' then opens the startup contract, if one is given, before reporting itself loaded to GlobalCore.
' FG's ContractListUpdated and ViewChanged events both refresh the title.
Namespace FastBoard
Public Class frmFastBoard
	Inherits frmCore

#Region "Public Constructors"

	''' <summary>
	''' Get things set which aren't initialized in InitializeComponent
	''' </summary>
	Public Sub New(ByVal poParams As WindowStartupParams)
		MyBase.New(poParams, T4ClientWindow.FastBoard, IcoResource.FastBoard)

		' This call is required by the Windows Form Designer.
		InitializeComponent()

		'
		' Set screen specific text menu items etc
		'
		InitializeScreenText()

		'
		' Listen for component events
		'
		If FG IsNot Nothing Then
			AddHandler FG.ContractListUpdated, AddressOf UpdateTitleBarText
		End If

	End Sub

#End Region

#Region "Properties"

#End Region

#Region "Delegates"

#End Region

#Region "Public Events"

#End Region

#Region "Public Methods"

	Public Overrides Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
		Try
			MyBase.SaveSettings(poNode, pblnMinimum)

			' FG is saved only when a node is given, but the base form saves regardless.
			If poNode Is Nothing = False Then
				FG.SaveSettings(poNode, False)
			End If
		Catch ex As Exception
			Tracing.ErrorTrace("frmFastRankingBoard.SaveSettings(), Error: {0}", ex)
		End Try
	End Sub

	Public Overloads Overrides Sub LoadSettings(Optional ByVal poNode As Xml.XmlNode = Nothing)
		Call MyBase.LoadSettings(poNode)

		Try
			' Display settings are applied before FG loads its own, and the title is refreshed
			' last so it matches what FG loaded.
			Call OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)

			Call FG.LoadSettings(poNode)

			UpdateTitleBarText()
		Catch ex As Exception
			Tracing.ErrorTrace("frmFastBoard.LoadSettings(), Error: {0}", ex)
		End Try
	End Sub

#End Region

#Region "Protected Methods"

	Protected Sub InitializeScreenText()
		' 
		' Set window titles etc
		'
		Call UpdateTitleBarText()

		' Define how MenuText should be generated
		CombineText = True
	End Sub

	Private Sub UpdateTitleBarText()

		If FG IsNot Nothing Then
			Me.Text = FG.GetDescription()
		End If

	End Sub

	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
		' This stops major flicker on the form
		Call MyBase.OnLoad(e)

		' ResumeLayout(False) below resumes layout without forcing an immediate pass.
		Me.SuspendLayout()

		Try
			LoadSettings(StartupParams.Settings)

			If StartupParams.Contract IsNot Nothing Then
				FG.LoadContract(StartupParams.Contract)
			End If

		Catch ex As Exception
			Trace.WriteLine("frmFastBoard::Display Error: " & ex.ToString, "Error")
		End Try

		Me.ResumeLayout(False)

		' Runs even if loading failed, because that exception is caught above.
		If GlobalCore IsNot Nothing Then
			Call GlobalCore.Forms.FormLoaded(Me)
		End If
	End Sub

#End Region

#Region "Private Methods"

#End Region

#Region "Methods Handling Other Events"

#End Region

#Region "Methods Handling Global Events"

	Private Sub FG_ViewChanged() Handles FG.ViewChanged
		' BeginInvoke posts the title update to the UI thread without blocking the thread that
		' raised the event.
		If InvokeRequired Then
			Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf UpdateTitleBarText))
			Exit Sub
		End If

		UpdateTitleBarText()
	End Sub

#End Region

End Class
End Namespace
