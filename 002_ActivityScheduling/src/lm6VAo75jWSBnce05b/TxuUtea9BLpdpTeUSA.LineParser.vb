Namespace lm6VAo75jWSBnce05b
Partial Friend Module TxuUtea9BLpdpTeUSA
   Partial Private Class LineParser

      Private Shared Function ClfQ4EgElyIGFDVvPwt(ByVal s As String, ByVal value As String) As Boolean
         Return s.StartsWith(value)
      End Function

      Private Shared Function se7AA6gCqTNXhKNXbXv(ByVal s As String, ByVal value As String) As Boolean
         Return s.EndsWith(value)
      End Function

      Private Shared Function s6b0wigXDt0J7fS7RVg(ByVal s As String, ByVal value As String) As Integer
         Return s.IndexOf(value)
      End Function

      Private Shared Function txFdAdgp5Ohxegi2Opk(ByVal s As String) As String
         Return s.Trim()
      End Function

      Private Shared Function aTvJlBgid1EYUySd2uL(ByVal s As String, ByVal value As String) As Boolean
         Return String.Equals(s, value)
      End Function

      Private Shared Function iQUnoNgQWlunYNG96eu(ByVal s As String) As Integer
         Return s.Length
      End Function

   End Class
End Module
End Namespace
