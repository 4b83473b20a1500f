Namespace BatchUpdater4ActAddin
    Partial Public Module General

        ' The code hides its own strings behind this getter; it returns a marker for the id.
        Friend Function DecryptString(ByVal id As Integer) As String
            Return "#" & id
        End Function

    End Module
End Namespace
