Namespace Global.DALLEDEX.API.Interfaces
    ''' <summary>
    ''' A trading control that states the font size its layout is drawn for (VolumeButtons2).
    ''' </summary>
    Public Interface IControl
        ReadOnly Property DefaultFontSize() As Integer
    End Interface
End Namespace
