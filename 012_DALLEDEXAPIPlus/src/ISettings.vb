' Contracts for objects that write their settings into an XmlNode and read them back. ISettings
' adds a minimal-save flag and delegates matching its two methods, and IModelSettings adds a reset
' to defaults.
Imports System.Xml

Public Interface ISettings

    Sub SaveSettings(ByVal poNode As XmlNode, Optional pblnMinimum As Boolean = False)

    Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)

    Delegate Sub LoadSettingsDelgate(ByVal poNode As XmlNode)
    Delegate Sub SaveSettingsDelgate(ByVal poNode As XmlNode, ByVal pblnMinimum As Boolean)

End Interface

Public Interface IModelSettings
    Sub LoadSettings(ByVal poNode As System.Xml.XmlNode)
    Sub SaveSettings(ByVal poNode As System.Xml.XmlNode)
    Overloads Sub SetToDefaultSettings()
End Interface
