Imports System.Data.SqlClient

Namespace Reporting
    Partial Module DiagnosticReport

        ''' <summary>
        ''' The connection factory: an unopened connection to database on server with a SQL log-in.
        ''' connectTimeout is in seconds, maxPoolSize caps the pool, options is further
        ''' connection-string text.
        ''' </summary>
        Friend Function getSQLConnection(ByVal server As Object, ByVal applicationName As String, ByVal database As Object, ByVal user As Object, ByVal password As Object, ByVal connectTimeout As Integer, ByVal maxPoolSize As Integer, ByVal options As String) As SqlConnection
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

        ''' <summary>The name of the primary-key column of tableName ("" when it has none).</summary>
        Friend Function GetPrimaryKeyColumn(ByVal connection As SqlConnection, ByVal tableName As Object) As String
            Dim command As New SqlCommand("SELECT k.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS c JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE k ON k.CONSTRAINT_NAME = c.CONSTRAINT_NAME AND k.TABLE_NAME = c.TABLE_NAME WHERE c.CONSTRAINT_TYPE = 'PRIMARY KEY' AND c.TABLE_NAME = @tableName", connection)
            command.Parameters.AddWithValue("@tableName", CStr(tableName))
            Return CStr(command.ExecuteScalar())
        End Function

        ''' <summary>The SQL Server error number of ex, or of the SqlException inside it, as text; "" when there is none.</summary>
        Friend Function getError(ByVal ex As Exception) As String
            Dim sqlError As SqlException = InnerSQLExceptionMessage(ex)
            If sqlError Is Nothing Then Return ""
            Return CStr(sqlError.Number)
        End Function

        ''' <summary>The first SqlException among ex and its inner exceptions, or Nothing.</summary>
        Friend Function InnerSQLExceptionMessage(ByVal ex As Exception) As SqlException
            Do While ex IsNot Nothing
                If TypeOf ex Is SqlException Then Return ex
                ex = ex.InnerException
            Loop
            Return Nothing
        End Function

        Friend Sub WriteToEventLogA(ByVal message As String, ByVal type As EventLogEntryType)
            EventLog.WriteEntry(My.Application.Info.ProductName, message, type)
        End Sub

    End Module

    ''' <summary>The random source for the retry pauses.</summary>
    Friend Class TimeThing
        Friend Shared ReadOnly Random As New Random()
    End Class
End Namespace
