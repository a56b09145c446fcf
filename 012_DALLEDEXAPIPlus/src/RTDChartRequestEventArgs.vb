' Event data for a chart request: it carries the requested chart's ID, fixed at construction, and
' a ChartDDE that can be set later.
Imports DALLEDEX.T4Chart.DataExport

Public Class RTDChartRequestEventArgs

    Inherits EventArgs

    Public Sub New(chartID As String)
        _ChartID = chartID
    End Sub

    Private ReadOnly _ChartID As String

    Public ReadOnly Property ChartID() As String
        Get
            Return _ChartID
        End Get
    End Property

    Private _ChartDDE As ChartDDE

    ''' <summary>
    ''' Writable, unlike ChartID, so the chart can be assigned after the args are created.
    ''' </summary>
    Public Property ChartDDE() As ChartDDE
        Get
            Return _ChartDDE
        End Get
        Set(ByVal Value As ChartDDE)
            _ChartDDE = Value
        End Set
    End Property

End Class
