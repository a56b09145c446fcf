' Exposes window display settings to the configuration editor and reads or writes some of them
' directly on the hosting frmCore form, which it finds through the control given to the
' constructor. The constructor also builds two layout buttons whose actions hand the hosting
' window to GlobalCore.Settings.SavedWindows. FilterProperty and IsEnabled decide visibility and
' editability. The titlebar style follows the theme and the shared-layout flag needs the
' constructor switch. Caller-named properties are hidden, and the font size is editable only while
' the local font is on.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus

Namespace Properties.Config

<ConfigurableAttribute("Display Config", "User configurable settings.")> _
Public Class DisplayConfig
    Implements IConfigurable

    ''' <summary>
    ''' A new Guid is made for each instance, so ObjectId is distinct for every DisplayConfig built.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()

    ''' <summary>
    ''' This is the control whose form hosts these settings; Name and both button actions locate the
    ''' frmCore through it.
    ''' </summary>
    Private moControl As System.Windows.Forms.Control
    ''' <summary>
    ''' These are property names that FilterProperty hides, compared by exact match; the array is
    ''' empty when the caller omits them.
    ''' </summary>
    Private moFilterProperties As String()
    ''' <summary>
    ''' Set only by the constructor; while it is False, FilterProperty hides SharedLayout.
    ''' </summary>
    Private mblnEnableSharedLayout As Boolean = False


#Region "Constructor"
    '*********************************************************************************
    'Constructor
    '
    '*********************************************************************************
    ''' <summary>A display config without the shared-layout choice and with no hidden properties.</summary>
    Public Sub New(ByVal control As System.Windows.Forms.Control)
        ' Chains with the ParamArray omitted, so moFilterProperties becomes an empty array and no
        ' extra properties are hidden.
        Me.New(control, False)
    End Sub

    Public Sub New(ByVal control As System.Windows.Forms.Control, ByVal enablesharedlayout As Boolean, ByVal ParamArray filterproperties As String())
        mblnEnableSharedLayout = enablesharedlayout
        Me.moControl = control
        Me.moFilterProperties = filterproperties

        ' The action looks at moControl only when it runs. It takes the control's form if that is
        ' a frmCore, or otherwise the control itself. It does nothing when neither is a frmCore or
        ' when moControl is Nothing.
        moSetAsDefaultButton = New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Set as Default"), Sub()
                                                                                                                                If moControl IsNot Nothing Then
                                                                                                                                    Dim core As frmCore = TryCast(moControl.FindForm(), frmCore)
                                                                                                                                    If core Is Nothing Then
                                                                                                                                        core = TryCast(moControl, frmCore)
                                                                                                                                    End If
                                                                                                                                    If core IsNot Nothing Then
                                                                                                                                        GlobalCore.Settings.SavedWindows.AddQuick(core, "")
                                                                                                                                    End If
                                                                                                                                End If
                                                                                                                            End Sub)
        ' Uses the same frmCore lookup as Set as Default, but hands the window to AddSaved rather
        ' than AddQuick.
        moSaveCopyButton = New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Save Copy"), Sub()
                                                                                                                       If moControl IsNot Nothing Then
                                                                                                                           Dim core As frmCore = TryCast(moControl.FindForm(), frmCore)
                                                                                                                           If core Is Nothing Then
                                                                                                                               core = TryCast(moControl, frmCore)
                                                                                                                           End If
                                                                                                                           If core IsNot Nothing Then
                                                                                                                               GlobalCore.Settings.SavedWindows.AddSaved(core, "", Nothing)
                                                                                                                           End If
                                                                                                                       End If
                                                                                                                   End Sub)
    End Sub
#End Region

#Region "Window Name"
    '*********************************************************************************
    'Window title
    '
    '*********************************************************************************
    <PropertyConfig("Name", "", CustomGroup:="Layout", Restorable:=False), UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner), System.ComponentModel.DefaultValue("")> _
    Public Property Name() As String
        Get
            ' Reads the caption from the hosting frmCore's CustomText; any other kind of form, or
            ' no form, yields an empty string.
            Dim form As System.Windows.Forms.Form
            form = Me.moControl.FindForm()

            If Not form Is Nothing Then
                If TypeOf form Is frmCore Then
                    Return DirectCast(form, frmCore).CustomText
                End If
            End If
            Return ""
        End Get
        Set(ByVal Value As String)
            ' Writes only when the host is a frmCore; otherwise the value is dropped, so a later
            ' read still returns an empty string.
            Dim form As System.Windows.Forms.Form
            form = Me.moControl.FindForm()

            If Not form Is Nothing Then
                If TypeOf form Is frmCore Then
                    DirectCast(form, frmCore).CustomText = Value
                End If
            End If
        End Set
    End Property
#End Region

#Region "Style"
    '*********************************************************************************
    'Title bar style
    '
    '*********************************************************************************
    <PropertyConfig("Titlebar Style", "<h4>TITLEBAR STYLE</h4><hr><p>A style to be applied to the titlebar of windows representing a specific contract.</p>", CustomGroup:="Layout", Restorable:=False)> _
    Public Property TitlebarStyle As New StyleTitlebar
#End Region

#Region "Layout - Buttons"
    '*********************************************************************************
    'Set as Default
    '
    '*********************************************************************************
    <PropertyConfig("Layout", "", CustomGroup:="Layout", Restorable:=False), UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
    Public Property SetAsDefault As ButtonValue
        Get
            Return moSetAsDefaultButton
        End Get
        Set(ByVal value As ButtonValue)
            moSetAsDefaultButton = value
        End Set
    End Property
    Private moSetAsDefaultButton As ButtonValue

    '*********************************************************************************
    'Save copy
    '
    '*********************************************************************************
    <PropertyConfig("Save", "", CustomGroup:="Layout", Restorable:=False), UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
    Public Property SaveCopy As ButtonValue
        Get
            Return moSaveCopyButton
        End Get
        Set(ByVal value As ButtonValue)
            moSaveCopyButton = value
        End Set
    End Property
    Private moSaveCopyButton As ButtonValue
#End Region

#Region "Font"
    '*********************************************************************************
    'Local font
    '
    '*********************************************************************************
    <PropertyConfig("Local Font", "", CustomGroup:="Font"), UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner), System.ComponentModel.DefaultValue(False)> _
    Public Property LocalFont() As Boolean
        Get
            Return mblnLocalFont
        End Get
        Set(ByVal Value As Boolean)
            mblnLocalFont = Value
            ' Switching the local font off resets FontSize to its default of 10. Switching it back
            ' on therefore starts from 10 rather than the last chosen size.
            If Not Me.mblnLocalFont Then
                FontSize = 10
            End If
        End Set
    End Property
    Private mblnLocalFont As Boolean = False

    '*********************************************************************************
    'Font size
    '
    '*********************************************************************************
    <PropertyConfig("Font Size", "", CustomGroup:="Font", MinValue:=6, MaxValue:=20), UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner), System.ComponentModel.DefaultValue(10)> _
    Public Property FontSize() As Integer
        Get
            Return miFontSize
        End Get
        Set(ByVal Value As Integer)
            ' Stores any value unchanged; the 6 to 20 range is declared only in the PropertyConfig
            ' attribute.
            miFontSize = Value
        End Set
    End Property
    Private miFontSize As Integer = 10

#End Region

#Region "Shared Layout"
    '*********************************************************************************
    'Shared layout
    '
    '*********************************************************************************
    <PropertyConfig("Shared Layout", "", CustomGroup:="Layout"), UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
    Public Property SharedLayout() As Boolean
        Get
            Return Me.mblnSharedLayout
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnSharedLayout = Value
        End Set
    End Property
    ''' <summary>
    ''' The flag itself is just stored; whether it appears at all depends on the enablesharedlayout
    ''' constructor argument via FilterProperty.
    ''' </summary>
    Private mblnSharedLayout As Boolean
#End Region

#Region "IConfigurable"
    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Layout"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Dim blnFilter As Boolean = False

        ' TitlebarStyle and SharedLayout are decided by their own rules before the filter list is
        ' checked, so naming them in filterproperties changes nothing.
        If propertyname = "TitlebarStyle" Then
            If Theme.Instance.Config.ShowCustomTitleBar Then
                blnFilter = False
            Else
                blnFilter = True
            End If
        ElseIf propertyname = "SharedLayout" Then
            If Not Me.mblnEnableSharedLayout Then
                blnFilter = True
            Else
                blnFilter = False
            End If
        Else
            'Hide those that match the filter properties
            If Not Me.moFilterProperties Is Nothing AndAlso Me.moFilterProperties.Length > 0 Then
                ' Matching is exact and case-sensitive. Example: with filterproperties "FontSize"
                ' and "LocalFont", FontSize is hidden but Name is shown, and so would be a request
                ' for "fontsize".
                For Each strProp As String In Me.moFilterProperties
                    If propertyname.Equals(strProp) Then
                        blnFilter = True
                        Exit For
                    End If
                Next
            Else
                blnFilter = False
            End If
        End If
        Return blnFilter
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' This ties FontSize's editability to LocalFont, matching the reset in the LocalFont
        ' setter; every other property stays editable.
        If propertyname = "FontSize" Then
            Return LocalFont
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Built from the per-instance Guid, so two DisplayConfig objects never share an ObjectId.
    ''' </summary>
    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "DisplayConfig"
        End Get
    End Property
#End Region

End Class

End Namespace
