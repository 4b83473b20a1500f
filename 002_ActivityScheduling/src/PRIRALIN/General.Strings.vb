Namespace PRIRALIN
    Partial Public Module General

        ' The code hides its own strings behind these getters; each returns a marker for its id.
        Public Function DecryptString(ByVal id As Integer) As String
            Return "#" & id
        End Function

        Public Function Language(ByVal id As Integer) As String
            Return "#" & id
        End Function

        Public Function GetString(ByVal id As Integer) As String
            Return "#" & id
        End Function

        Friend Function CIF(ByVal key As String) As String
            Return "#" & key
        End Function

    End Module
End Namespace
