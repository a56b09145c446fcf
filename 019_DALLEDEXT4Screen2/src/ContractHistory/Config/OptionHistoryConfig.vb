' Holds the user-editable settings for the option history view and exposes them to the grid
' configuration framework through attributes and IConfigurable. Each property's attributes supply
' a label, HTML help text, a group (Filters, Thresholds or Sounds), an optional custom editor, a
' numeric range and step, and a default that matches its initializer. The caller passes a callback
' into the constructor. The Play button's lambda later hands that callback the full path of the
' currently selected sound file. Identity members return fixed category and name strings and a
' per-instance GUID.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Screen2.Preferences
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Grid

Namespace ContractHistory.Config

    <Configurable("Option History Config", "User configurable settings.")>
    Public Class OptionHistoryConfig
        Implements IConfigurable

        ''' <summary>
        ''' Sound-playing callback from the constructor, which may be Nothing; the Play button reads
        ''' it only at click time.
        ''' </summary>
        Private moPlaySoundClick As Action(Of String)
        Public Sub New(playsoundclick As Action(Of String))
            moPlaySoundClick = playsoundclick
        End Sub

        '1 Click contract order entry
        <PropertyConfig("1 Click Contract Window", "<h4>ENABLE 1 CLICK CONTRACT WINDOW</h4><hr> Enable to open a contract window on all columns with a green column header. "),
         UserLevel(UserLevelAttribute.ConfigUserLevel.User),
         DefaultValue(True)>
        Public Property OneClickContractWindow As Boolean = True


        <PropertyConfig("RFQ's", "<h4>ENABLE RFQs</h4><hr> Choose to show RFQs. ", customGroup:="Filters"),
       UserLevel(UserLevelAttribute.ConfigUserLevel.User),
         DefaultValue(True)>
        Public Property RFQ As Boolean = True

        <PropertyConfig("Trade Type", "<h4>TRADE TYPE</h4><hr> Choose to diplay all, outright or spread trades ", customGroup:="Filters"),
UserLevel(UserLevelAttribute.ConfigUserLevel.User),
        DefaultValue(GetType(TradeDisplayType), "0")>
        Public Property TradeType As TradeDisplayType = TradeDisplayType.All

        ''' <summary>
        ''' Edited to two decimals in steps of 0.1 within 0 to 99999, so a typed value like 0.125 is
        ''' shown rounded to two places.
        ''' </summary>
        <PropertyConfig("Hide net edge threshold (<=)", "<h4>HIDE NET EDGE</h4><hr> Choose to hide the net edge when the net edge's value is less than or equal to the specified value. ", customGroup:="Thresholds", customeditor:="Numeric2DecimalsZeroOff", MaxValue:=99999, MinValue:=0, valueIncrement:=0.1, DisplayDecimals:=2),
   UserLevel(UserLevelAttribute.ConfigUserLevel.User),
        DefaultValue(0.0F)>
        Public Property NetEdgeFilter As Decimal = 0

        ''' <summary>
        ''' The minimum is 1 rather than 0, so the lowest setting equals the default and hides no
        ''' trades below one lot.
        ''' </summary>
        <PropertyConfig("Hide trade volume below", "<h4>HIDE TRADE VOLUME BELOW</h4><hr> Choose to hide the trade when the trade volume is below the specified value ", customGroup:="Thresholds", MaxValue:=99999, MinValue:=1, valueIncrement:=1, DisplayDecimals:=0),
    UserLevel(UserLevelAttribute.ConfigUserLevel.User),
         DefaultValue(1)>
        Public Property VolumeFilter As Integer = 1


        <PropertyConfig("Highlight net edge threshold (>=)", "<h4>HIGHLIGHT NET EDGE</h4><hr> Choose to highlight the net edge when the net edge's value is greater than or equal to the specified value. ", customGroup:="Thresholds", customeditor:="Numeric2DecimalsZeroOff", MaxValue:=99999, MinValue:=0, valueIncrement:=0.1, DisplayDecimals:=2),
        UserLevel(UserLevelAttribute.ConfigUserLevel.User),
        DefaultValue(0.0F)>
        Public Property HighlightNetEdgeFilter As Decimal = 0

        <PropertyConfig("Highlight trade quantity threshold (>)", "<h4>HIGHLIGHT TRADE QUANTITY THRESHOLD</h4><hr> Choose to highlight the trade when the trade quantity is greater than or equal to the specified value. ", customGroup:="Thresholds", customeditor:="NumericIntegerZeroOff", MaxValue:=99999, MinValue:=0, valueIncrement:=1, DisplayDecimals:=0),
         UserLevel(UserLevelAttribute.ConfigUserLevel.User),
         DefaultValue(0)>
        Public Property HighlightFilter As Integer = 0


        ''' <summary>
        ''' The ButtonValue is built in a field initializer, which runs before the constructor body
        ''' assigns moPlaySoundClick. That works because the lambda captures Me and reads
        ''' moSoundFile and moPlaySoundClick only when clicked, so a sound chosen later is the one
        ''' played.
        ''' </summary>
        Private moPlaySoundButton As New DALLEDEX.T4Grid.Configuration.ButtonValue(Me.GetType().GetResourceString("Play"),
               Sub()
                   ' Any exception from the callback or the file details is traced at Error level
                   ' instead of escaping into the configuration UI.
                   Try
                       If moSoundFile IsNot Nothing Then
                           If moSoundFile IsNot Nothing AndAlso moPlaySoundClick IsNot Nothing Then
                               ' Passes the full path of the selected file, not the FileDetails
                               ' object, so the callback needs only a string.
                               moPlaySoundClick.Invoke(moSoundFile.FullName)
                           End If
                       End If
                   Catch ex As Exception
                       TraceException(TraceLevel.Error, ex, "", "")
                   End Try
               End Sub)
        ''' <summary>
        ''' Marked restorable:=False because it is an action button with no setting value to reset.
        ''' </summary>
        <PropertyConfig("Sample Sound", "<h4>Sample Sound</h4><hr>Sample the currently selected sound.</p>", customGroup:="Sounds", restorable:=False)>
        Public Property PlaySound As DALLEDEX.T4Grid.Configuration.ButtonValue
            Get
                Return moPlaySoundButton
            End Get
            Set(value As DALLEDEX.T4Grid.Configuration.ButtonValue)
                ' Replacing the button also replaces the click behaviour, since the play logic
                ' lives only in the original instance's lambda.
                moPlaySoundButton = value
            End Set
        End Property

        <PropertyConfig("Trade Audio Alert Threshold (>=)", "<h4>Trade Audio Alert Threshold (>=)</h4><hr>Play a sound when the trade quantity is greater than or equal to the specified value. ", customGroup:="Sounds", customeditor:="NumericIntegerZeroOff", MaxValue:=99999, MinValue:=0, valueIncrement:=1, DisplayDecimals:=0),
       UserLevel(UserLevelAttribute.ConfigUserLevel.User),
        DefaultValue(0)>
        Public Property TradeVolumeSound As Integer = 0

        ''' <summary>
        ''' Shared with the Play button's lambda; while it is Nothing, clicking Play does nothing.
        ''' </summary>
        Private moSoundFile As FileOpenEditor.FileDetails
        <PropertyConfig("Sound", "<h4>Sound</h4><hr>Audio file that will be played when the trade quantity of a trade is greater then or equal to the specified value.</p>",
                       customGroup:="Sounds", customEditor:="SoundFileOpen")>
        Public Property SoundFile As FileOpenEditor.FileDetails
            Get
                Return moSoundFile
            End Get
            Set(value As FileOpenEditor.FileDetails)
                moSoundFile = value
            End Set
        End Property

        ''' <summary>
        ''' Generated once when the instance is created and not stored by this class, so each new
        ''' instance reports a different ObjectId.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid
        Public ReadOnly Property Category As String Implements Configuration.IConfigurable.Category
            Get
                Return "Contract History"
            End Get
        End Property
        ''' <summary>
        ''' Returns False for every property name, whatever the framework uses the result for.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements Configuration.IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Every property reports as enabled, so none is greyed out based on another setting's
        ''' value.
        ''' </summary>
        Public Function IsEnabled(propertyname As String) As Boolean Implements Configuration.IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements Configuration.IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements Configuration.IConfigurable.ObjectName
            Get
                ' Differs from the Configurable attribute's "Option History Config" caption, so
                ' the framework's display name and this object name are two separate strings.
                Return "Option History"
            End Get
        End Property

    End Class
End Namespace
