Namespace FirmBoard
Partial Public Class FirmBoardGrid2

    ''' <summary>
    ''' Mono's Windows Forms has no Control.LogicalToDeviceUnits (.NET 4.7); it draws at 96 dpi,
    ''' where one logical unit is one device pixel.
    ''' </summary>
    Private Shadows Function LogicalToDeviceUnits(ByVal value As Integer) As Integer
        Return value
    End Function

End Class
End Namespace
