Imports System.Data.SqlClient

Namespace DataAccess
Partial Module Utilities

    ''' <summary>
    ''' The connection factory: an unopened connection to database on server with a SQL log-in.
    ''' connectTimeout is in seconds, maxPoolSize caps the pool, options is further connection-string
    ''' text.
    ''' </summary>
    Friend Function GetSqlConnection(ByVal server As Object, ByVal applicationName As String, ByVal database As Object, ByVal user As Object, ByVal password As Object, ByVal connectTimeout As Integer, ByVal maxPoolSize As Integer, ByVal options As String) As SqlConnection
        Dim builder As New SqlConnectionStringBuilder(options)
        builder.DataSource = CStr(server)
        builder.ApplicationName = applicationName
        builder.InitialCatalog = CStr(database)
        builder.UserID = CStr(user)
        builder.Password = CStr(password)
        builder.ConnectTimeout = connectTimeout
        builder.MaxPoolSize = maxPoolSize
        Return New SqlConnection(builder.ConnectionString)
    End Function

End Module
End Namespace
