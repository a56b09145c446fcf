' Holds the settings for one sound alert, keyed by an alert view type: whether it is enabled,
' which sound file it plays and which users' actions trigger it. Attributes and IConfigurable
' expose these settings to the configuration editor, and ISettings persists them to XML. The
' constructor seeds a default sound named after the view type. LoadSettings overwrites values from
' node attributes. SaveSettings writes only values that differ from the defaults, so a settings
' element that matches every default is never written and loading keeps the constructor's
' defaults.
Imports DALLEDEX.T4Grid
Imports system.xml
Imports DALLEDEX.ResourceManager
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Grid.Configuration

<Configuration.Configurable("Sounds Config")>
Public Class AlertConfig
  Implements Configuration.IConfigurable
  Implements APIPlus.ISettings

  Private mstrName As String, _
      meAlertUserType As AlertUserType = AlertUserType.All, 'Default
      meAlertViewType As AlertViewType = AlertViewType.Undefined,
      moSound As Alerts.Sound, _
      mblnEnabled As Boolean = False, _
      mstrCatagory As String = "Sounds"

  ''' <summary>
  ''' The Play button is bound to OnPlaySound when the object is created, so pressing it in the
  ''' editor previews the current sound.
  ''' </summary>
  Private moPlaySoundButton As Configuration.ButtonValue = New Configuration.ButtonValue(GetResourceString(Me.GetType(), "Play"), AddressOf OnPlaySound)

  '*** Config ID ***'
  Private mConfigID As String = Guid.NewGuid().ToString()

  Public Sub New(ByVal view As AlertViewType, ByVal catagory As String)
    mstrName = view.ToString()
    meAlertViewType = view
    moSound = New Alerts.Sound(meAlertViewType.ToString())
    mstrCatagory = catagory
  End Sub

  ''' <summary>
  ''' Does nothing when no sound is set or the sound is empty. Playback errors are traced rather
  ''' than thrown back to the button handler.
  ''' </summary>
  Private Sub OnPlaySound()
    Try
      If Not moSound Is Nothing AndAlso Not moSound.IsEmpty Then
        Alerts.PlayWavResource(moSound.FullFileName, meAlertViewType)
      End If
    Catch ex As Exception
      TraceException(TraceLevel.Error, ex, "", "")
    End Try
  End Sub

  <Configuration.PropertyConfig("Enabled", _
      "<h4>Enabled</h4><hr>Audio alerts will be played when this condition is met.</p>")> _
  Public Overridable Property Enabled() As Boolean
    Get
      Enabled = mblnEnabled
    End Get
    Set(ByVal Value As Boolean)
      mblnEnabled = Value
    End Set
  End Property

  <Configuration.PropertyConfig("File", _
    "<h4>File</h4><hr>Audio file that will be played when this condition is met.</p>", CustomEditor:="SoundFileOpen")> _
  Public Property SoundFile() As FileOpenEditor.FileDetails
    Get
      If Not moSound Is Nothing Then
        Return New FileOpenEditor.FileDetails(moSound.FileName, moSound.FullFileName)
      End If
      Return Nothing
    End Get
    Set(ByVal Value As FileOpenEditor.FileDetails)
      ' Assigning Nothing keeps the current sound instead of clearing it.
      If Not Value Is Nothing Then
        moSound = New Alerts.Sound(Value.FullName)
      End If
    End Set
  End Property
  <Configuration.PropertyConfig("Play Sound", _
  "<h4>Play Sound</h4><hr>Play the currently selected sound.</p>", Restorable:=False)> _
  Public Property PlaySound() As Configuration.ButtonValue
    Get
      Return moPlaySoundButton
    End Get
    Set(ByVal value As Configuration.ButtonValue)
      moPlaySoundButton = value
    End Set
  End Property

  <Configuration.PropertyConfig("Users", _
      "<h4>Users</h4><hr>Whether or not audio alerts are played when orders manipulated by other individuals.</p>")> _
  Public Property AlertUserType() As AlertUserType
    Get
      AlertUserType = meAlertUserType
    End Get
    Set(ByVal Value As AlertUserType)
      meAlertUserType = Value
    End Set
  End Property

  Public ReadOnly Property AlertViewType() As AlertViewType
    Get
      Return meAlertViewType
    End Get
  End Property

  Public Property Sound() As Alerts.Sound
    Get
      Return moSound
    End Get
    Set(ByVal Value As Alerts.Sound)
      moSound = Value
    End Set
  End Property

  Public ReadOnly Property Name() As String
    Get
      Name = mstrName
    End Get
  End Property
  Public ReadOnly Property Category() As String Implements IConfigurable.Category
    Get
      Return mstrCatagory
    End Get
  End Property
  ''' <summary>
  ''' No property is hidden or disabled for any name passed in.
  ''' </summary>
  Public Overridable Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
    Return False
  End Function
  Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
    Return True
  End Function

  Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
    Get
      Return mConfigID
    End Get
  End Property

  Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
    Get
      Return OnGetObjectName()
    End Get
  End Property

  Public Overridable Function OnGetObjectName() As String
    ' default behaviour
    Return Configuration.ConfigUtil.GetEnumValueDescription(meAlertViewType, Nothing)
  End Function

  Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
    Try
      If (Not poNode Is Nothing) Then

        Try
          ' Enum.Parse accepts either a name or a numeric string, and the default is "0". If the
          ' AlertViewType attribute resolves to Undefined, the OrderViewType attribute is tried
          ' instead.
          meAlertViewType = System.Enum.Parse(meAlertViewType.GetType(), GetAttribute(poNode, "AlertViewType", CInt(0)))
          If meAlertViewType = AlertViewType.Undefined Then
            meAlertViewType = System.Enum.Parse(meAlertViewType.GetType(), GetAttribute(poNode, "OrderViewType", CInt(0)))
          End If
          Try
            ' An unparsable user type falls back to All, which matches the default that
            ' SaveSettings omits.
            AlertUserType = System.Enum.Parse(AlertUserType.GetType(), GetAttribute(poNode, "AlertUserType", AlertUserType.All.ToString))
          Catch ex As Exception
            AlertUserType = AlertUserType.All
          End Try

          Try
            ' A missing attribute reads as False, matching SaveSettings, which writes Enabled only
            ' when it is True.
            Enabled = CBool(GetAttribute(poNode, "Enabled", Boolean.FalseString))
          Catch ex As Exception
            Enabled = False
          End Try

          ' Fall back to the Default.ini sound settings
          If meAlertViewType <> AlertViewType.Undefined Then
            Dim strDefaultFilePath As String = meAlertViewType.ToString()
            ' When there is no FilePath attribute, the path defaults to the view type name. That
            ' is the same sound the constructor creates, so an unsaved path keeps following the
            ' default.
            Dim strFilePath As String = GetAttribute(poNode, "FilePath", strDefaultFilePath)

            If Not String.IsNullOrWhiteSpace(strFilePath) Then
              Sound = New Alerts.Sound(GetAttribute(poNode, "FilePath", strFilePath))
            End If
          End If
        Catch ex As Exception
          ' Any failure while reading the view type marks the alert Undefined. The user type and
          ' Enabled values already assigned before the failure are kept.
          meAlertViewType = AlertViewType.Undefined
        End Try

      End If
    Catch ex As Exception
      Trace.WriteLine("AlertConfig::LoadSettings Error: " + ex.ToString(), "Error")
    End Try
  End Sub

  Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
    Try
      If (Not poNode Is Nothing) Then
        ' The child element is only created here; it is appended at the end, and only if it gained
        ' attributes.
        Dim lNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, Settings.DefaultSettings.SettingType.SoundAlerts.ToString(), "")
        Dim DefaultSound As Alerts.Sound = New Alerts.Sound(Me.AlertViewType.ToString())

        ' Saving default values in the user.ini causes them to ignore any changes to the default.ini
        ' "[None]" is not saved as the file path, otherwise reading the config value does not work anymore.
        If (Sound.FullFileName <> DefaultSound.FullFileName And Sound.FullFileName <> "[None]") Then
          SaveAttribute(lNode, "FilePath", Sound.FullFileName)
        End If

        If Enabled Then
          SaveAttribute(lNode, "Enabled", Enabled)
        End If


        If (Me.AlertUserType <> AlertUserType.All) Then
          SaveAttribute(lNode, "AlertUserType", Me.AlertUserType.ToString())
        End If

        ' AlertViewType is added last and only when another attribute was written. CType on an
        ' enum yields its numeric value, which LoadSettings parses back with Enum.Parse.
        If lNode.Attributes.Count > 0 Then
          SaveAttribute(lNode, "AlertViewType", CType(Me.AlertViewType, String))
          poNode.AppendChild(lNode)
        End If
      End If

    Catch ex As Exception
      Trace.WriteLine("AlertConfig::SaveSettings Error: " + ex.ToString(), "Error")
    End Try
  End Sub
End Class
