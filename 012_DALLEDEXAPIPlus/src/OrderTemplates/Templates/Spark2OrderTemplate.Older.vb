' Defines the Spark2 template type with no settings of its own: it reports
' OrderTemplateType.Spark2 and the Spark_Other order link, and inherits all other behaviour from
' OrderSubmissionTemplateBase.
Namespace OrderTemplates.Templates
    Public Class Spark2OrderTemplate
        Inherits OrderSubmissionTemplateBase

        Sub New(uniqueid As String)
            MyBase.New(uniqueid)
        End Sub

        Public Overrides ReadOnly Property TemplateType As Classes.OrderTemplateType
            Get
                Return OrderTemplateType.Spark2
            End Get
        End Property

        Public Overrides ReadOnly Property OrderLink As OrderLink
            Get
                Return OrderLink.Spark_Other
            End Get
        End Property

    End Class
End Namespace
