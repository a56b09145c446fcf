' Defines the Spark2 template, which carries no settings or logic of its own. It reports
' OrderTemplateType.Spark2 and the Spark2 order link, and takes all other behaviour from
' OrderSubmissionTemplateBase.
Namespace OrderTemplates.Templates

    Public Class Spark2OrderTemplate
        Inherits OrderSubmissionTemplateBase

#Region "Constructor"
        Public Sub New(uniqueid As String)
            MyBase.New(uniqueid)
        End Sub
#End Region

#Region "Template Properties"
        Public Overrides ReadOnly Property TemplateType As OrderTemplateType
            Get
                Return OrderTemplateType.Spark2
            End Get
        End Property

        Public Overrides ReadOnly Property OrderLink As OrderLink
            Get
                Return OrderLink.Spark2
            End Get
        End Property
#End Region

    End Class

End Namespace
