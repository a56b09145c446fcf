' Wraps an order template type so a combo box can show it under its localized enum description.
Namespace OrderTemplateManagement
    Public Class OrderTemplateComboItem
        Private mstrToString As String = ""
        Public TemplateType As OrderTemplateType

        Public Sub New(ordertemplatetype As OrderTemplateType)
            Try
                TemplateType = ordertemplatetype
                Dim context As New T4Grid.Configuration.ConfigContext()
                ' Descriptions are looked up in the resource set tied to the OrderTemplateType
                ' type.
                context.Localize = Function(s As String) ResourceManager.GetResourceString(GetType(OrderTemplateType), s)
                mstrToString = T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(ordertemplatetype, context)
            Catch ex As Exception
                ' On failure the text stays empty, so ToString then returns an empty string.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Return mstrToString
        End Function
    End Class
End Namespace
