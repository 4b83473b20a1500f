Namespace PRIRALIN
Partial Public Class ActionEvaluator

    Public Delegate Sub DoneExecutingEventHandler()

End Class
End Namespace
