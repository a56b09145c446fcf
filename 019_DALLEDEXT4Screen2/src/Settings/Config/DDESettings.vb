' Holds the DDE feed options and exposes them to the settings UI through attributes and the
' IConfigurable members. Values are persisted as short XML attributes. LoadSettings reads each
' attribute, and SaveSettings writes an attribute only when its value differs from the default.
' The depth buffer has no storage here and passes through to the global contract settings.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports System.Xml

Namespace Settings.Config

    <Configurable("Global Settings")>
    Public Class DDESettings
        Implements ISettings
        Implements IConfigurable
        ''' <summary>
        ''' A new GUID is created for each instance, so ObjectId stays fixed for the life of an
        ''' object but differs between instances and between runs.
        ''' </summary>
        Dim mConfigID As String = Guid.NewGuid.ToString()


        ''' <summary>
        ''' Reads and writes go straight to GlobalCore's contract settings. LoadSettings and
        ''' SaveSettings here never touch this value.
        ''' </summary>
        <PropertyConfigAttribute("Depth Buffer", "<h4>Depth Buffer</h4><hr><p>Adjusts the market data refresh rate specific to the DDE feed.  Depending on market conditions and the buffer settings the refresh rate can go from 1 update a second to 20+ updates a second.", CustomGroup:="DDE")>
        Public Property DDEDepthBuffer As DepthBuffer
            Get
                Return GlobalCore.Settings.ContractSettings.DDEDepthBuffer
            End Get
            Set(ByVal Value As DepthBuffer)
                GlobalCore.Settings.ContractSettings.DDEDepthBuffer = Value
            End Set
        End Property

        <PropertyConfigAttribute("Replace Empty String", "<h4>Replace Empty String</h4><hr><p>The string that is returned in place of empty string when the calculated result is empty string.</p>",
                                 CustomGroup:="DDE")>
        Public Property DDEReplaceEmptyString As String = DEF_ReplaceEmptyString

        <PropertyConfigAttribute("OpenOffice", "<h4>OpenOffice</h4><hr><p></p>Whether the DDE format should be changed for OpenOffice support.  This only effects how DDE formulas are built and copied into the clipboard.  It does not prevent use of Excel and OpenOffice at the same time from a data streaming point of view.",
                                 CustomGroup:="DDE")>
        Public Property DDEOpenOffice As Boolean = DEF_DDEOpenOffice

        <PropertyConfigAttribute("Text Encoding", "<h4>Text Encoding</h4><hr><p></p>DDE text encoding.  Old versions of Excel are Unicode.  Newer versions are UTF32.  OpenOffice is ASCII.  Requires spreadsheets to be closed and reopened.",
                                 CustomGroup:="DDE")>
        Public Property DDETextEncoding As TextEncodingType = TextEncodingType.Unicode

        ''' <summary>
        ''' Each read passes the same default that the property starts with and that SaveSettings
        ''' compares against. This keeps the load and save paths symmetric.
        ''' </summary>
        Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
            DDEOpenOffice = CBool(GetAttribute(poNode, "DDEO", DEF_DDEOpenOffice))
            DDEReplaceEmptyString = GetAttribute(poNode, "DDEES", DEF_ReplaceEmptyString)
            ' The encoding is stored as its integer value and converted back to the enum on load.
            DDETextEncoding = CInt(GetAttribute(poNode, "DDETE", TextEncodingType.Unicode))
        End Sub
        ''' <summary>
        ''' Only values that differ from their defaults produce attributes, so a node saved with all
        ''' defaults stays empty. pblnMinimum is not consulted.
        ''' </summary>
        Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            If DDEOpenOffice <> DEF_DDEOpenOffice Then SaveAttribute(poNode, "DDEO", DDEOpenOffice)
            If DDETextEncoding <> TextEncodingType.Unicode Then SaveAttribute(poNode, "DDETE", DDETextEncoding)
            If DDEReplaceEmptyString <> DEF_ReplaceEmptyString Then SaveAttribute(poNode, "DDEES", DDEReplaceEmptyString)
        End Sub


        ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "General.DDE"
            End Get
        End Property


        ''' <summary>
        ''' Returning False keeps every property visible, and IsEnabled returning True leaves them
        ''' all editable.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "DDE"
            End Get
        End Property
    End Class
End Namespace
