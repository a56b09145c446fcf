Namespace OrderTemplateManagement.GridControllers
    ''' <summary>
    ''' Grid of a Spark2 template. The template places no orders at price levels of its own (it only
    ''' tags the orders it submits with the Spark2 order link), so the grid stays empty and the
    ''' template is edited through its settings alone.
    ''' </summary>
    Public Class Spark2GridController
        Inherits OrderTemplateGridControllerBase

    End Class
End Namespace
