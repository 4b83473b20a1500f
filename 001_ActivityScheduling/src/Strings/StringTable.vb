Namespace Strings
    Friend NotInheritable Class StringTable
        Friend Shared Function Lookup(ByVal id As Integer) As String
            ' Builds the text from the id alone, so 42 gives "#42".
            Return "#" & id
        End Function
    End Class
End Namespace
