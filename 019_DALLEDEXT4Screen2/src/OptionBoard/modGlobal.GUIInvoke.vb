' The GUIInvoke form the option board and the market picker call with a delegate of their own type
' (MethodInvoker or a named delegate) and optional arguments: it runs on the control's GUI thread
' without the caller waiting.
Partial Public Module modGlobal

    Public Sub GUIInvoke(ByVal poControl As Control, ByVal poMethod As [Delegate], Optional ByVal poArgs() As Object = Nothing)
        GUIInvoke(poControl, poMethod, poArgs, False)
    End Sub

End Module
