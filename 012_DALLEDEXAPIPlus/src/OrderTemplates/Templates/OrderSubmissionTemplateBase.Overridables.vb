Namespace OrderTemplates.Templates
    Partial Public Class OrderSubmissionTemplateBase

        ''' <summary>How the template's orders are linked (each template kind names its own).</summary>
        Public MustOverride ReadOnly Property OrderLink As OrderLink

        ''' <summary>
        ''' Builds the order submission the template stands for. Templates that can submit on their
        ''' own override this; the others return False and leave ordersubmit unchanged.
        ''' </summary>
        Public Overridable Function TryGetOrderSubmit(host As Host,
                                                      account As Account,
                                                      market As Market,
                                                      ordersource As OrderSource,
                                                      buysell As BuySell,
                                                      priceclicked As Price?,
                                                      quantity As Integer,
                                                      isprimaryuser As Boolean,
                                                      ByRef ordersubmit As OrderSubmit) As Boolean
            Return False
        End Function

    End Class
End Namespace
