' Defines a batch order template that keeps all base template behaviour and only reports the Batch
' template type and no link between its orders.
Option Strict On

Option Explicit On

Namespace OrderTemplates.Templates
Public Class BatchOrderTemplate
    Inherits OrderSubmissionTemplateBase

    Public Sub New(ByVal uniqueid As String)
        MyBase.New(uniqueid)
    End Sub

    Public Overrides ReadOnly Property TemplateType() As OrderTemplateType
        Get
            Return OrderTemplateType.Batch
        End Get
    End Property

    Public Overrides ReadOnly Property OrderLink() As OrderLink
        Get
            Return OrderLink.None
        End Get
    End Property

End Class
End Namespace
