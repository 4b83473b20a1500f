Namespace CryptoSupport
    ''' <summary>
    ''' Only prefixes the id with "#": an id of 7 returns "#7".
    ''' </summary>
    Friend NotInheritable Class CryptoHelper
        Friend Shared Function DecryptString(ByVal id As Integer) As String
            Return "#" & id
        End Function
    End Class
End Namespace
