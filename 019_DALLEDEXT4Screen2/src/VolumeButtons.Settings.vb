''' <summary>
''' The pad's own settings: the left and right click volumes and the max-show volume.
''' </summary>
Partial Public Class VolumeButtons

    ''' <summary>
    ''' pblnMinimum is not used here; the two volume boxes are saved as their raw text, and a
    ''' Nothing node saves nothing.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        If poNode Is Nothing Then Return
        SaveAttribute(poNode, "LVol", numLeftVolume.Text)
        SaveAttribute(poNode, "RVol", numRightVolume.Text)
        SaveAttribute(poNode, "MaxShow", MaxShow.ToString())
    End Sub

    ''' <summary>
    ''' Attributes fall back to the third argument given to GetAttribute; a MaxShow value CInt
    ''' cannot convert makes this throw after both volumes are already set.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        If poNode Is Nothing Then Return
        numLeftVolume.Text = GetAttribute(poNode, "LVol", "1")
        numRightVolume.Text = GetAttribute(poNode, "RVol", "1")
        MaxShow = CInt(GetAttribute(poNode, "MaxShow", "0"))
    End Sub

End Class
