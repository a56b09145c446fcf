' Holds one object for each global settings section, reads and writes them as child elements of a
' caller-supplied XML node, and relays change notifications. LoadSettings and SaveSettings match
' each section to an element named after a DefaultSettings.SettingType value, so a saved node can
' be loaded back. The constructor subscribes to SharedSettingsHost: theme changes come back out as
' a Display SettingsChanged event, and alert edits are pushed to the host as a config change.
' Dispose detaches from the host and sets a flag that silences both public events.
' SharedSettingsChangedAttribute tags a class with a SharedSettingsChangedCategory and reads that
' tag back by reflection.
Imports System.ComponentModel
Imports System.Xml
Imports System.Windows.Forms
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings
''' <summary>
''' Container for the global settings sections. Sections are created once as field initializers and
''' are never replaced, so callers can keep the objects returned by the properties.
''' </summary>
Public Class Settings
    Implements IDisposable

    ''' <summary>
    ''' Raised only through RaiseSettingsChanged, so it stops firing after Dispose. Also raised with
    ''' Display when the shared host reports a Theme change.
    ''' </summary>
    Public Event SettingsChanged(ByVal SettingType As DefaultSettings.SettingType)

    Public Event NumPadSettingsChanged()

    Private moNumPickerSettings As New NumPickerSettings
    Private moAccountBoardSettings As New AccountBoardSettings
    Private moOrderEntrySettings As New Config.OrderEntrySettings
    Private moPromptSettings As New Config.PromptSettings
    Private moContractSettings As New Config.ContractSettings(moOrderEntrySettings)
    ''' <summary>
    ''' Taken from a shared property instead of being created here, so this object may also be used
    ''' outside this class. LoadSettings resets it to its defaults.
    ''' </summary>
    Private moChartWindowSettings As T4Chart.ChartWindowSettings = T4Chart.ChartWindowSettings.instance
    Private moQuoteBoardSettings As New Config.QuoteBoardSettings
    Private moOrderbookSettings As New OrderbookSettings
    Private moFillsSettings As New FillsSettings
    Private moGlobalSettings As New Config.GlobalSettings
    Private moOrderTicketSettings As New Config.OrderTicketSettings
    Private moDDESettings As New Config.DDESettings
    Private moAccountActivitySettings As New AccountActivitySettings
    Private moSavedWindows As New SavedWindowList
    Private mbDisposed As Boolean = False

    'Reporting/Alert Settings
    Private moRTDSettings As Config.RTDSettings = New Config.RTDSettings()
    Private moReportSettings As New ReportSettings
    ''' <summary>
    ''' Its SettingChanged event is wired by AddHandler in the constructor, not by a Handles clause.
    ''' </summary>
    Private WithEvents moAlertSettings As Config.AlertSettings = New Config.AlertSettings()

    Public Sub New()
        ' Subscribes to the host singleton. Dispose removes this handler so the host does not keep
        ' calling a disposed object.
        AddHandler SharedSettingsHost.Instance.SettingsChanged, AddressOf OnSharedSettingsChanged
        ' Any alert setting change is forwarded to the host as RaiseConfigChanged(True), not as
        ' this class's own SettingsChanged event.
        AddHandler moAlertSettings.SettingChanged, Sub() SharedSettingsHost.Instance.RaiseConfigChanged(True)
    End Sub

    ''' <summary>
    ''' Reacts only to the Theme category and maps it to a Display settings change. Other categories
    ''' are ignored here.
    ''' </summary>
    Private Sub OnSharedSettingsChanged(sender As Object, e As OptionSheet.EventArgs.SharedSettingsChangedEventArgs)
        If e.Category = SharedSettingsChangedCategory.Theme Then
            RaiseSettingsChanged(DefaultSettings.SettingType.Display)
        End If
    End Sub

    ''' <summary>
    ''' Public so section editors can announce a change of a given type. After Dispose the call does
    ''' nothing.
    ''' </summary>
    Public Sub RaiseSettingsChanged(ByVal SettingType As DefaultSettings.SettingType)
        If Not mbDisposed Then
            RaiseEvent SettingsChanged(SettingType)
        End If
    End Sub

    ''' <summary>
    ''' Same disposed guard as RaiseSettingsChanged, for the separate number pad event.
    ''' </summary>
    Public Sub RaiseNumpadSettingsChanged()
        If Not mbDisposed Then
            RaiseEvent NumPadSettingsChanged()
        End If
    End Sub

    ''' <summary>
    ''' Safe to call more than once: the handler is removed only on the first call. It is removed
    ''' only when the host reports an instance. The flag is set in every case, so later Raise calls
    ''' are no-ops.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not mbDisposed Then
            If SharedSettingsHost.HasInstance Then
                RemoveHandler SharedSettingsHost.Instance.SettingsChanged, AddressOf OnSharedSettingsChanged
            End If
        End If
        mbDisposed = True
    End Sub

    ''' <summary>
    ''' Read-only accessors for the section objects. None has a setter.
    ''' </summary>
    Public ReadOnly Property GlobalSettings() As Config.GlobalSettings
        Get
            Return moGlobalSettings
        End Get
    End Property

    Public ReadOnly Property OrderTicketSettings() As Config.OrderTicketSettings
        Get
            Return moOrderTicketSettings
        End Get
    End Property

    Public ReadOnly Property DDESettings() As Config.DDESettings
        Get
            Return moDDESettings
        End Get
    End Property

    Public ReadOnly Property RTDSettings() As Config.RTDSettings
        Get
            Return moRTDSettings
        End Get
    End Property

    Public ReadOnly Property ReportSettings() As ReportSettings
        Get
            Return moReportSettings
        End Get
    End Property

    Public ReadOnly Property NumPickerSettings() As NumPickerSettings
        Get
            Return moNumPickerSettings
        End Get
    End Property

    Public ReadOnly Property AccountBoardSettings() As AccountBoardSettings
        Get
            Return moAccountBoardSettings
        End Get
    End Property

    Public ReadOnly Property ContractSettings() As Config.ContractSettings
        Get
            Return moContractSettings
        End Get
    End Property

    Public ReadOnly Property ChartSettings() As T4Chart.ChartWindowSettings
        Get
            Return moChartWindowSettings
        End Get
    End Property

    Public ReadOnly Property OrderEntrySettings() As Config.OrderEntrySettings
        Get
            Return moOrderEntrySettings
        End Get
    End Property

    Public ReadOnly Property PromptSettings() As Config.PromptSettings
        Get
            Return moPromptSettings
        End Get
    End Property

    Public ReadOnly Property OrderbookSettings() As OrderbookSettings
        Get
            Return moOrderbookSettings
        End Get
    End Property

    Public ReadOnly Property FillsSettings() As FillsSettings
        Get
            Return moFillsSettings
        End Get
    End Property

    Public ReadOnly Property QuoteBoardSettings() As Config.QuoteBoardSettings
        Get
            Return moQuoteBoardSettings
        End Get
    End Property

    Public ReadOnly Property AccountActivitySettings() As AccountActivitySettings
        Get
            Return moAccountActivitySettings
        End Get
    End Property

    Public ReadOnly Property SavedWindows() As SavedWindowList
        Get
            Return moSavedWindows
        End Get
    End Property

    Public ReadOnly Property AlertSettings() As Config.AlertSettings
        Get
            Return moAlertSettings
        End Get
    End Property

    ''' <summary>
    ''' Chart window settings are reset before anything else, even when poNode is Nothing. A load
    ''' therefore never keeps chart values from an earlier config. Only element children are
    ''' examined, so comments and whitespace are skipped. Names that match no case are ignored. A
    ''' repeated element is loaded again over the earlier values. An exception ends the loop:
    ''' sections already read keep their new values, and later ones keep whatever they held before.
    ''' </summary>
    Public Sub LoadSettings(ByVal poNode As XmlNode)
        ConfigUtil.ResetConfigDefaults(moChartWindowSettings)

        If poNode IsNot Nothing Then
            Try
                For Each loNode As XmlNode In poNode.ChildNodes
                    If loNode.NodeType = XmlNodeType.Element Then
                        Select Case loNode.Name
                            ' The Global element is shared by five sections, which each read their
                            ' own part of the same node. This mirrors SaveSettings, which writes
                            ' all five into one element.
                            Case DefaultSettings.SettingType.Global.ToString
                                moGlobalSettings.LoadSettings(loNode)
                                moOrderTicketSettings.LoadSettings(loNode)
                                moDDESettings.LoadSettings(loNode)
                                ConfigUtil.RestoreConfigSettings(moRTDSettings, loNode)
                                ConfigUtil.RestoreConfigSettings(moReportSettings, loNode)
                            ' Matched by a literal name because this element is not one of the
                            ' sections held by this class. Its contents are read only to feed the
                            ' shared display styles.
                            Case "Display"
                                'the display chunk was also used for global settings in a few versions of the app (4.4.[235]), in case we opened a config from that version we'll load the global settings
                                'before that it was used for window specific stuff
                                Dim oNewDisplaySettings As DisplaySettings = Nothing
                                If SharedSettingsHost.Instance.TryGetDisplaySettings("", oNewDisplaySettings) Then
                                    'Backwards compatibility
                                    If Debugger.IsAttached OrElse APIPlus.Util.ConvertVersion(oNewDisplaySettings.SoftwareVersion) < APIPlus.Util.ConvertVersion("4.7.0.0") Then
                                        ' The reader object itself is discarded. Only its effect
                                        ' on the styles passed in remains.
                                        Dim loDisplaySettings As New DisplaySettingsObsolete
                                        loDisplaySettings.LoadObsoleteSettings(loNode, oNewDisplaySettings.Styles)
                                    End If
                                End If
                            Case DefaultSettings.SettingType.NumPicker.ToString
                                moNumPickerSettings.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.Account_Global.ToString
                                moAccountBoardSettings.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.Contract_Global.ToString
                                moContractSettings.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.Chart_Window_Global.ToString
                                moChartWindowSettings.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.Orderbook_Global.ToString
                                moOrderbookSettings.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.Fills_Global.ToString
                                moFillsSettings.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.AccountActivity_Global.ToString
                                moAccountActivitySettings.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.Chart_Global.ToString
                                ' Chart_Global has no field here. It goes to a shared static
                                ' loader on ChartSettings.
                                T4Chart.ChartSettings.LoadGlobalSettings(loNode)
                            Case DefaultSettings.SettingType.SavedWindows.ToString
                                moSavedWindows.LoadSettings(loNode)
                            Case DefaultSettings.SettingType.QuoteBoard_Global.ToString
                                ' These sections are restored through ConfigUtil instead of their
                                ' own LoadSettings method. SaveSettings uses the matching
                                ' ConfigUtil.SaveConfigSettings for the same three.
                                ConfigUtil.RestoreConfigSettings(moQuoteBoardSettings, loNode)
                            Case DefaultSettings.SettingType.OrderEntry_Global.ToString
                                ConfigUtil.RestoreConfigSettings(moOrderEntrySettings, loNode)
                            Case DefaultSettings.SettingType.Alerts_Global.ToString
                                ConfigUtil.RestoreConfigSettings(moAlertSettings, loNode)
                        End Select
                    End If
                Next loNode
            Catch loEx As Exception
                ' Load errors are only traced. The caller receives no exception and cannot tell
                ' how far loading got.
                Trace.WriteLine("Settings::LoadSettings Error: " & loEx.ToString, "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each section is written into a fresh element created from poNode.OwnerDocument and is
    ''' appended only if something was written. Element names are the same ones LoadSettings
    ''' matches, so the output loads back. poNode must belong to a document: an XmlDocument passed
    ''' directly has no OwnerDocument, so the first CreateNode fails, the Catch below handles it,
    ''' and nothing is written.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As XmlNode)
        If poNode IsNot Nothing Then
            Try

                Dim loDataNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Global.ToString, "")
                moGlobalSettings.SaveSettings(loDataNode)
                moOrderTicketSettings.SaveSettings(loDataNode)
                moDDESettings.SaveSettings(loDataNode)
                ConfigUtil.SaveConfigSettings(moRTDSettings, loDataNode)
                ConfigUtil.SaveConfigSettings(moReportSettings, loDataNode)
                ' Emptiness is judged by attribute count alone, so a Global element carrying only
                ' child nodes would not be appended.
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                'the display chunk was also used for global settings in a few versions of the app (4.4.[235]), keeping this so we can still save it if it exists.
                Dim oDspSettings As DisplaySettings = Nothing
                ' A Display element is written whenever the host has display settings, whatever
                ' their version. This keeps the legacy block present for LoadSettings to read.
                If SharedSettingsHost.Instance.TryGetDisplaySettings("", oDspSettings) Then
                    loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Display", "")
                    Dim loDisplaySettings As New DisplaySettingsObsolete
                    loDisplaySettings.SaveObsoleteSettings(loDataNode, oDspSettings.Styles)
                    If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)
                End If

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.NumPicker.ToString, "")
                moNumPickerSettings.SaveSettings(loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Account_Global.ToString, "")
                moAccountBoardSettings.SaveSettings(loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Contract_Global.ToString, "")
                moContractSettings.SaveSettings(loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Chart_Window_Global.ToString, "")
                moChartWindowSettings.SaveSettings(loDataNode)
                ' This section is tested with modGlobal.IsEmptyXMLElement instead of the attribute
                ' count. The same test is used for Chart_Global, SavedWindows and Alerts_Global
                ' below.
                If Not modGlobal.IsEmptyXMLElement(loDataNode) Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Orderbook_Global.ToString, "")
                moOrderbookSettings.SaveSettings(loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Fills_Global.ToString, "")
                moFillsSettings.SaveSettings(loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.QuoteBoard_Global.ToString, "")
                ConfigUtil.SaveConfigSettings(moQuoteBoardSettings, loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.OrderEntry_Global.ToString, "")
                ConfigUtil.SaveConfigSettings(moOrderEntrySettings, loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.AccountActivity_Global.ToString, "")
                moAccountActivitySettings.SaveSettings(loDataNode)
                If loDataNode.Attributes.Count > 0 Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Chart_Global.ToString, "")
                ' Writes the static chart settings held by ChartSettings, matching
                ' LoadGlobalSettings on load.
                T4Chart.ChartSettings.SaveGlobalSettings(loDataNode)
                If Not modGlobal.IsEmptyXMLElement(loDataNode) Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.SavedWindows.ToString, "")
                ' Saved window entries are written into this element and appended only if it is
                ' not empty.
                moSavedWindows.SaveSettings(loDataNode)

                If Not modGlobal.IsEmptyXMLElement(loDataNode) Then poNode.AppendChild(loDataNode)

                loDataNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, DefaultSettings.SettingType.Alerts_Global.ToString, "")
                ConfigUtil.SaveConfigSettings(moAlertSettings, loDataNode)
                ' Alerts go last. An exception in an earlier section means they are not written at
                ' all.
                If Not modGlobal.IsEmptyXMLElement(loDataNode) Then poNode.AppendChild(loDataNode)

            Catch loEx As Exception
                ' Save errors are traced and swallowed. Elements appended before the failure stay
                ' in poNode, so a partial result is possible.
                Trace.WriteLine("Settings::LoadSettings Error: " & loEx.ToString, "Error")
            End Try
        End If
    End Sub

End Class

''' <summary>
''' At most one per class. Inherited is True, so a derived class reports its base class's category
''' unless it declares its own.
''' </summary>
<AttributeUsage(AttributeTargets.Class, Inherited:=True, AllowMultiple:=False)>
Public Class SharedSettingsChangedAttribute
    Inherits Attribute

    ''' <summary>
    ''' Set only by the constructor and read back by GetCategory.
    ''' </summary>
    Public ReadOnly ConfigUpdateCategory As SharedSettingsChangedCategory
    Public Sub New(ByVal c As SharedSettingsChangedCategory)
        ConfigUpdateCategory = c
    End Sub

    ''' <summary>
    ''' Returns Undefined when pi is Nothing or carries no attribute. Because inherit is True and
    ''' AllowMultiple is False, the lookup yields zero or one match. For example, a class derived
    ''' from one tagged Theme returns Theme.
    ''' </summary>
    Public Shared Function GetCategory(pi As Reflection.MemberInfo) As SharedSettingsChangedCategory
        If pi IsNot Nothing Then
            Dim oAttributes As Object() = pi.GetCustomAttributes(GetType(SharedSettingsChangedAttribute), True)
            If oAttributes.Length = 1 Then
                ' The cast cannot fail, because GetCustomAttributes was filtered to this attribute
                ' type.
                Dim oAttribute = TryCast(oAttributes(0), SharedSettingsChangedAttribute)
                Return oAttribute.ConfigUpdateCategory
            End If
        End If
        Return SharedSettingsChangedCategory.Undefined
    End Function

End Class

End Namespace
