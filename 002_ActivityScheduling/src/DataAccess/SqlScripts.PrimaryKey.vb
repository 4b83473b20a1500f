Imports System.Data.SqlClient

Namespace DataAccess
Partial Module SqlScripts

    ''' <summary>The name of the primary-key column of tableName ("" when it has none).</summary>
    Friend Function GetPrimaryKey(ByVal connection As SqlConnection, ByVal tableName As Object) As String
        ' Matches constraints to key columns by constraint and table name, keeping only the
        ' table's primary key; the connection must already be open.
        Dim command As New SqlCommand("SELECT k.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS c JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE k ON k.CONSTRAINT_NAME = c.CONSTRAINT_NAME AND k.TABLE_NAME = c.TABLE_NAME WHERE c.CONSTRAINT_TYPE = 'PRIMARY KEY' AND c.TABLE_NAME = @tableName", connection)
        command.Parameters.AddWithValue("@tableName", CStr(tableName))
        ' Only the first row is read; with no primary key, ExecuteScalar returns Nothing and CStr
        ' passes it on.
        Return CStr(command.ExecuteScalar())
    End Function

End Module
End Namespace
