' Event arguments that pass an order submission template to handlers, together with a flag saying
' whether it was deleted.
Option Strict On
Option Explicit On

Imports DALLEDEX.APIPlus.OrderTemplates.Templates

Namespace OrderTemplates.EventArgs

    Public Class OrderTemplateEventArgs
        Inherits System.EventArgs

        Public Sub New(ByVal ordertemplate As OrderSubmissionTemplateBase, ByVal deleted As Boolean)
            moTemplate = ordertemplate
            mblnIsDeleted = deleted
        End Sub

        ''' <summary>
        ''' Set only by the constructor.
        ''' </summary>
        Private mblnIsDeleted As Boolean


        ' Store the Order in the event object.
        Private moTemplate As OrderSubmissionTemplateBase

        Public ReadOnly Property OrderTemplate() As OrderSubmissionTemplateBase
            Get
                Return moTemplate
            End Get
        End Property

        Public ReadOnly Property IsDeleted() As Boolean
            Get
                Return mblnIsDeleted
            End Get
        End Property

    End Class
End Namespace
