' Holds the alert options: the alert sound, whether the alert list opens, the default flash colour
' and the default actions that new alerts start with. The configuration grid reads the attributed
' properties and calls FilterProperty to hide some of them. The DefaultActions list changes only
' through AddItem and RemoveItem, which also hook or unhook each action's DeleteItem event. The
' Play Sound button is a toggle: OnPlaySound starts playback and EndPlaySound stops it, with an
' optional timer that cuts the sound off after Duration seconds. Each visible change raises
' SettingChanged.
Imports System.Drawing.Text
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid
Imports DALLEDEX.Automation.Alerts
Imports DALLEDEX.Automation.TaskDef.Triggers
Imports DALLEDEX.Automation.TaskDef.Actions
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Grid.UserEdit.Editors.FileOpenEditor

Namespace Settings.Config

    <Configurable("Alert Settings")>
    Public Class AlertSettings
        Implements IConfigurable
        Implements IConfigurableListHost
        ''' <summary>
        ''' Raised by OnSettingsChanged, AddItem and RemoveItem; the constructor's AddItem calls
        ''' raise it before any handler can be attached, so those calls reach no listener.
        ''' </summary>
        Public Event SettingChanged As EventHandler

        ''' <summary>
        ''' Acts as the toggle state: non-Nothing means a sound is playing, and Nothing means the
        ''' button should start one.
        ''' </summary>
        Private WithEvents moSoundPlayer As System.Media.SoundPlayer = Nothing
        ''' <summary>
        ''' Started only when Loop is off; its Tick calls EndPlaySound, which ends a sound that
        ''' would otherwise loop forever.
        ''' </summary>
        Private WithEvents moPlayTimer As New Timer
        ''' <summary>
        ''' Both buttons call OnPlaySound, which checks moSoundPlayer rather than which button was
        ''' pressed; only the caption differs between them.
        ''' </summary>
        Private moPlaySoundButton As New T4Grid.Configuration.ButtonValue(GetResourceString(Me.GetType, "Test"), AddressOf OnPlaySound)
        Private moStopSoundButton As New T4Grid.Configuration.ButtonValue(GetResourceString(Me.GetType, "Stop"), AddressOf OnPlaySound)

        ''' <summary>
        ''' The two default actions go through AddItem rather than straight into the list, so their
        ''' DeleteItem events are wired to RemoveItem like any action added later.
        ''' </summary>
        Public Sub New()
            'set defaults:

            AddItem("DefaultActions", New AlertActionConfig With {.Action = ActionType.EmailAlert})
            AddItem("DefaultActions", New AlertActionConfig With {.Action = ActionType.Sound})
        End Sub

        Public Sub OnSettingsChanged()
            RaiseEvent SettingChanged(Me, EventArgs.Empty)
        End Sub


        <PropertyConfigAttribute("Enabled",
                     "<h4>Enabled</h4><hr>Whether to play a sound when an alert triggers.</p>",
                     CustomGroup:="Alert Sound"), DefaultValue(True)>
        Public Overridable Property Enabled As Boolean = True

        ''' <summary>
        ''' The default is a bare file name; OnPlaySound checks FullName with IO.File.Exists and
        ''' does nothing when the file is not found.
        ''' </summary>
        <PropertyConfigAttribute("File",
                     "<h4>File</h4><hr>Audio file that will be played when this condition is met.</p>",
                     CustomEditor:="AlarmFileOpen",
                     CustomGroup:="Alert Sound")>
        Public Property AlarmSoundFile As FileOpenEditor.FileDetails = New FileOpenEditor.FileDetails("alert_siren_01.wav", "alert_siren_01.wav")

        <PropertyConfigAttribute("Loop",
                     "",
                     CustomGroup:="Alert Sound"), DefaultValue(True)>
        Public Property [Loop] As Boolean = True

        ''' <summary>
        ''' Converted to milliseconds for the timer, so the default 5 gives an interval of 5000.
        ''' FilterProperty hides this setting while Loop is on.
        ''' </summary>
        <PropertyConfigAttribute("Duration (seconds)",
                     "",
                     CustomGroup:="Alert Sound"), DefaultValue(5)>
        Public Property Duration As Integer = 5

        ''' <summary>
        ''' Holds whichever of the two button instances is current. It starts as the Test button,
        ''' which works because that field is declared and initialised above this line.
        ''' </summary>
        <PropertyConfigAttribute("Play Sound",
                    "<h4>Play Sound</h4><hr>Play the currently selected sound.</p>",
                    Restorable:=False,
                    CustomGroup:="Alert Sound")>
        Public Property PlaySound As T4Grid.Configuration.ButtonValue = moPlaySoundButton

        <PropertyConfigAttribute("Open Alert List",
                    "<h4>Open Alert List</h4><hr><p>If enabled, the alert maanger window will open when an alert triggers unless it is already open.</p>",
                     CustomGroup:="Interface"), DefaultValue(True)>
        Public Property OpenAlertManager As Boolean = True


        <PropertyConfigAttribute("Flash Color",
                    "<h4>Flash Color</h4><hr><p>The default color to set for the alert flash color.</p>",
                    CustomGroup:="Defaults"), DefaultValue(GetType(Color), "#AA1415")>
        Public Property DefaultFlashColor As Color = ColorTranslator.FromHtml("#AA1415")

        <PropertyConfigAttribute("Action",
                "<h4>Default Action</h4><hr><p>Action to take when an alert triggers.</p><p>These actions will be set bby default on new alert submissions, but can be customized per-alert.</p>",
                CustomGroup:="Defaults")>
        Public Property DefaultActions As List(Of AlertActionConfig) = New List(Of AlertActionConfig)

        <PropertyConfigAttribute("Add Action",
                "<h4>Add Action</h4><hr>Adds a new action to the alert default actions.</p>",
                CustomGroup:="Defaults",
                Restorable:=False)>
        Public ReadOnly Property AddAction As T4Grid.Configuration.ButtonValue
            Get
                ' The backing field is declared further down; the order does not matter because it
                ' is only read when the getter runs.
                Return moAddActionButtonValue
            End Get
        End Property

        ''' <summary>
        ''' These four settings and ComparisonType are hidden by FilterProperty unless a debugger is
        ''' attached.
        ''' </summary>
        Public Property LineHeight As Integer = 4
        Public Property ArrowWidth As Integer = 11
        Public Property ArrowHeight As Integer = 9

        Public Property ForceComparisonType As Boolean = False
        Public Property ComparisonType As ComparisonTriggerDef.ValueCompare = ComparisonTriggerDef.ValueCompare.Hits

        ''' <summary>
        ''' When not playing, this swaps the button to Stop and raises SettingChanged before
        ''' playback begins. Playback always uses PlayLooping; when Loop is off, only the timer
        ''' limits how long it runs. If PlayLooping throws, moSoundPlayer is already assigned, so
        ''' the next press runs EndPlaySound and restores the Test button.
        ''' </summary>
        Private Sub OnPlaySound()
            Try
                If moSoundPlayer IsNot Nothing Then
                    EndPlaySound()
                Else
                    If AlarmSoundFile IsNot Nothing Then
                        If IO.File.Exists(AlarmSoundFile.FullName) Then
                            If Not [Loop] Then
                                ' The LoadCompleted handler sets this same interval and starts the
                                ' timer again.
                                moPlayTimer.Interval = 1000 * Duration
                                moPlayTimer.Start()
                            End If

                            PlaySound = moStopSoundButton
                            OnSettingsChanged()

                            moSoundPlayer = New Media.SoundPlayer
                            moSoundPlayer.SoundLocation = AlarmSoundFile.FullName
                            moSoundPlayer.PlayLooping()
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' This does nothing when no sound is playing, so a press or timer tick after the sound has
        ''' stopped has no effect. The timer is stopped first so it cannot fire again on a disposed
        ''' player.
        ''' </summary>
        Private Sub EndPlaySound()
            If moSoundPlayer IsNot Nothing Then
                moPlayTimer.Stop()
                moSoundPlayer.Stop()
                moSoundPlayer.Dispose()
                moSoundPlayer = Nothing
                PlaySound = moPlaySoundButton
                OnSettingsChanged()
            End If
        End Sub

        Private Sub moSoundPlayer_LoadCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles moSoundPlayer.LoadCompleted
            'fires after SoundLocation is set, not after playing sound.
            If Not [Loop] Then
                moPlayTimer.Interval = 1000 * Duration
                moPlayTimer.Start()
            End If
        End Sub

        ''' <summary>
        ''' This fires after Duration seconds only if the timer was started, which happens only when
        ''' Loop was off.
        ''' </summary>
        Private Sub moPlayTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moPlayTimer.Tick
            EndPlaySound()
        End Sub

        ''' <summary>
        ''' Pressing this adds a blank AlertActionConfig through AddItem, so its DeleteItem event is
        ''' hooked like any other action.
        ''' </summary>
        Private moAddActionButtonValue As New T4Grid.Configuration.ButtonValue(GetResourceString(Me.GetType, "Add Action"), AddressOf OnAddAction)
        Private Sub OnAddAction()
            AddItem("DefaultActions", New AlertActionConfig)
        End Sub


        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Alerts"
            End Get
        End Property

        ''' <summary>
        ''' A new GUID is made for each instance, so the ID differs every time the object is
        ''' created.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid.ToString
        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Alerts"
            End Get
        End Property

        ''' <summary>
        ''' A return of True hides the property. Duration is hidden while Loop is on, since the
        ''' timer is then never started. The second test matches LineHeight, ArrowWidth,
        ''' ArrowHeight, ForceComparisonType or ComparisonType; for example, "ArrowWidth" with no
        ''' debugger attached returns True.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If propertyname = "Duration" AndAlso [Loop] Then
                Return True
            End If

            If Not (propertyname <> "LineHeight" AndAlso
                propertyname <> "ArrowWidth" AndAlso
                propertyname <> "ArrowHeight" AndAlso
                propertyname <> "ForceComparisonType") OrElse
                propertyname = "ComparisonType" Then

                If Not Debugger.IsAttached Then

                    Return True
                End If


            End If

            Return False
        End Function

        ''' <summary>
        ''' Every property stays editable; only FilterProperty controls visibility.
        ''' </summary>
        Function IsEnabled(propertyName As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        ''' <summary>
        ''' Items that are not AlertActionConfig are ignored without tracing, while an unknown
        ''' property name is traced. Adding the same instance twice puts it in the list twice and
        ''' attaches two DeleteItem handlers.
        ''' </summary>
        Sub AddItem(propertyName As String, item As Object) Implements IConfigurableListHost.AddItem
            If propertyName = "DefaultActions" Then
                If TypeOf item Is AlertActionConfig Then
                    With CType(item, AlertActionConfig)
                        Me.DefaultActions.Add(CType(item, AlertActionConfig))
                        AddHandler .DeleteItem, AddressOf DeleteAlertaction
                        RaiseEvent SettingChanged(Me, System.EventArgs.Empty)
                    End With
                End If
            Else
                Tracing.ErrorTrace("AlertSettings.AddItem(), Error: No property named '{0}' to add item to.", propertyName)
            End If
        End Sub
        ''' <summary>
        ''' Runs when an action raises its own DeleteItem event, for example from its delete control
        ''' in the grid.
        ''' </summary>
        Private Sub DeleteAlertaction(ByVal poAlertaction As AlertActionConfig)
            Me.RemoveItem("DefaultActions", poAlertaction)
        End Sub
        ''' <summary>
        ''' List.Remove drops only the first matching entry and returns quietly if the item is
        ''' absent. SettingChanged is raised in either case, and one DeleteItem handler is detached.
        ''' </summary>
        Sub RemoveItem(propertyName As String, item As Object) Implements IConfigurableListHost.RemoveItem
            If propertyName = "DefaultActions" Then
                If TypeOf item Is AlertActionConfig Then
                    With CType(item, AlertActionConfig)
                        Me.DefaultActions.Remove(CType(item, AlertActionConfig))
                        RemoveHandler CType(item, AlertActionConfig).DeleteItem, AddressOf DeleteAlertaction
                        RaiseEvent SettingChanged(Me, System.EventArgs.Empty)
                    End With
                End If
            Else
                Tracing.ErrorTrace("AlertSettings.RemoveItem(), Error: No property named '{0}' to remove item from.", propertyName)
            End If
        End Sub

    End Class
End Namespace
