' Gives right-click volume choices with display text: None 0, Net 1, Volume 2.
Imports System.ComponentModel

Namespace ContractWindow.Config
    Public Enum RightClickVolumeType
        <Description("None")> Undefined = 0
        <Description("Net")> Net
        <Description("Volume")> Volume
    End Enum
End Namespace
