Namespace TextTools
    ''' <summary>Settings and ID lists are stored as Base64 of their UTF-8 text.</summary>
    Friend Class TextCodec
        Public Shared Function Decode(ByVal text As String, ByVal isBase64 As Boolean) As String
            If Not isBase64 Then Return text
            Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text))
        End Function
    End Class
End Namespace
