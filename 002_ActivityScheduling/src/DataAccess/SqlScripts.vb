Imports System.Data.SqlClient
Imports System.Text

Namespace DataAccess
Partial Module SqlScripts

    ''' <summary>
    ''' 获取表
    ''' </summary>
    Friend Function GetTables(ByVal connection As Object, ByVal byXType As Boolean) As String()
        ' Only SqlException is caught, shown in a message box and turned into a Nothing result;
        ' other errors, such as a connection that is not a SqlConnection, reach the caller.
        Try
            Dim dataAdapter As SqlClient.SqlDataAdapter
            ' XType 'U' lists user tables by type code; the other query asks OBJECTPROPERTY for
            ' tables not marked as shipped with the server. Both sort by name.
            If byXType Then
                dataAdapter = New SqlClient.SqlDataAdapter("SELECT name FROM SysObjects Where XType='U' ORDER BY Name", DirectCast(connection, SqlClient.SqlConnection))
            Else
                dataAdapter = New SqlClient.SqlDataAdapter("select name from dbo.sysobjects WHERE  (OBJECTPROPERTY(id, N'IsTable') = 1 AND OBJECTPROPERTY(id, N'IsMSShipped') = 0) ORDER BY NAME", DirectCast(connection, SqlClient.SqlConnection))
            End If
            Dim dataSet As New DataSet()
            ' Fill opens a closed connection and closes it again afterwards; rows land in a table
            ' named "ds", read back by that name.
            dataAdapter.Fill(dataSet, "ds")
            ' The upper bound is Count - 1, so zero rows give an empty array, not Nothing; Nothing
            ' from this function means a SQL error.
            Dim names(dataSet.Tables("ds").Rows.Count - 1) As String
            For i As Integer = 0 To dataSet.Tables("ds").Rows.Count - 1
                ' Only the first column is kept, converted with ToString.
                names(i) = dataSet.Tables("ds").Rows(i)(0).ToString
            Next
            Return names
        Catch e As SqlClient.SqlException
            MsgBox(e.Message)
            GetTables = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' 得到表信息
    ''' </summary>
    ''' <param name="views">是否得到视图</param>
    Friend Function FetchFirstColumnWithOptions(ByVal connection As Object, Optional views As Boolean = False) As String()
        ' The views flag switches between XType 'v' (views) and 'U' (user tables); unlike
        ' GetTables, SQL errors go back to the caller.
        Try
            Dim dataAdapter As SqlClient.SqlDataAdapter
            If views Then
                dataAdapter = New SqlClient.SqlDataAdapter("SELECT name FROM SysObjects Where XType='v' ORDER BY Name", DirectCast(connection, SqlClient.SqlConnection))
            Else
                dataAdapter = New SqlClient.SqlDataAdapter("SELECT name FROM SysObjects Where XType='U' ORDER BY Name", DirectCast(connection, SqlClient.SqlConnection))
            End If
            Dim dataSet As New DataSet()
            ' With no table name given, Fill puts the rows in Tables(0).
            dataAdapter.Fill(dataSet)
            Dim names(dataSet.Tables(0).Rows.Count - 1) As String
            For i As Integer = 0 To dataSet.Tables(0).Rows.Count - 1
                names(i) = dataSet.Tables(0).Rows(i)(0).ToString
            Next
            Return names
        Catch e As SqlClient.SqlException
            Throw e
        End Try
    End Function

    ''' <summary>
    ''' 得到视图数组
    ''' </summary>
    Friend Function GetViews(ByVal connection As Object) As String()
        ' Same query and result as FetchFirstColumnWithOptions with views set to True.
        Try
            Dim dataAdapter As SqlClient.SqlDataAdapter
            dataAdapter = New SqlClient.SqlDataAdapter("SELECT name FROM SysObjects Where XType='v' ORDER BY Name", DirectCast(connection, SqlClient.SqlConnection))
            Dim dataSet As New DataSet()
            dataAdapter.Fill(dataSet)
            Dim names(dataSet.Tables(0).Rows.Count - 1) As String
            For i As Integer = 0 To dataSet.Tables(0).Rows.Count - 1
                names(i) = dataSet.Tables(0).Rows(i)(0).ToString
            Next
            Return names
        Catch e As SqlClient.SqlException
            Throw e
        End Try
    End Function

    ''' <summary>
    ''' INSERT / UPDATE
    ''' </summary>
    ''' <param name="tableName">表</param>
    ''' <param name="originalRow">修改原始数据</param>
    ''' <param name="newRow">修改数据</param>
    ''' <param name="database">链接</param>
    ''' <param name="excludedColumns">不修改的字段</param>
    Friend Function BuildSqlUpdateScript(ByVal tableName As Object, ByVal originalRow As Object, ByVal newRow As Object, ByVal database As Object, ByVal server As Object, ByVal uid As Object, ByVal pwd As Object, Optional excludedColumns As String = "") As String
        ' Opens its own connection from the server and log-in arguments only to look up the key
        ' column, and closes it before returning; any exception makes the result an empty string.
        Dim readConnection As SqlClient.SqlConnection = Nothing
        Dim script As String = ""
        Try
            ' Application name "PRIRALIN", 90-second connect timeout, pool of at most 500, no
            ' extra options.
            readConnection = DataAccess.Utilities.GetSqlConnection(server, "PRIRALIN", database, uid, pwd, 90, 500, "")
            ' GetPrimaryKey runs a command, which needs an open connection.
            If readConnection.State <> ConnectionState.Open Then readConnection.Open()
            Dim keyName As String = GetPrimaryKey(readConnection, tableName)
            ' A missing original row is replaced by a new row of newRow's table; such a row is
            ' detached, so a detached newRow then takes the first branch.
            If originalRow Is Nothing Then
                originalRow = newRow.Table.NewRow()
            End If
            ' The first branch builds columns and values from newRow alone; an attached row on
            ' either side takes the comparison branch.
            If originalRow.RowState = DataRowState.Detached And newRow.RowState = DataRowState.Detached Then
                Dim columnList As New List(Of String)
                Dim columnBuilder As New StringBuilder()
                Dim valueList As New List(Of String)
                Dim valueBuilder As New StringBuilder()
                script = "" & tableName & ""
                For i As Integer = 0 To newRow.Table.Columns.Count - 1
                    ' Auto-increment columns are skipped. excludedColumns is one string searched
                    ' with Contains, so a column is skipped when its name occurs anywhere in it:
                    ' "Id,Name" skips Id and Name.
                    If Not newRow.Table.Columns(i).AutoIncrement And Not excludedColumns.Contains(newRow.Table.Columns(i).ColumnName) Then
                        ' Commas go in before every kept column but the first, on both builders
                        ' together, so names and values stay in step.
                        If columnList.Count > 0 Then
                            columnBuilder.Append(",")
                            valueBuilder.Append(",")
                        End If
                        columnList.Add(newRow.Table.Columns(i).ColumnName)
                        columnBuilder.Append("" & newRow.Table.Columns(i).ColumnName & "")
                        valueList.Add(newRow(newRow.Table.Columns(i).ColumnName).ToString())
                        ' Single quotes are removed, not escaped: O'Brien is written as 'OBrien'.
                        ' A value that is blank once quotes are removed adds no text.
                        If newRow(newRow.Table.Columns(i).ColumnName).ToString().Replace("'", "").Trim().Length > 0 Then
                            valueBuilder.Append("'" & newRow(newRow.Table.Columns(i).ColumnName).ToString().Replace("'", "") & "'")
                        Else
                            valueBuilder.Append("")
                        End If
                    End If
                Next
                script = script & columnBuilder.ToString()
                script = script & ""
                script = script & valueBuilder.ToString()
                script = script & ""
            Else
                Dim changedColumns As New List(Of String)
                Dim changedValues As New List(Of String)
                Dim stringBuilder As New StringBuilder()
                script = "update " & tableName & " set "
                For i As Integer = 0 To newRow.Table.Columns.Count - 1
                    Dim newValue As Object = newRow(newRow.Table.Columns(i).ColumnName)
                    Dim oldValue As Object = originalRow(newRow.Table.Columns(i).ColumnName)
                    Dim changed As Boolean = False
                    Try
                        ' And binds tighter than Or, so this is true when exactly one of the two
                        ' values is DBNull.
                        If newValue.GetType() Is GetType(DBNull) And Not oldValue.GetType() Is GetType(DBNull) Or Not newValue.GetType() Is GetType(DBNull) And oldValue.GetType() Is GetType(DBNull) Then
                            changed = True
                        Else
                            ' Same non-null type: compared with late-bound <>, and a comparison
                            ' that throws leaves changed False. Differing types count as changed.
                            If newValue.GetType() Is oldValue.GetType() Then
                                Try
                                    If newValue.GetType() IsNot GetType(DBNull) Then
                                        If newValue <> oldValue Then
                                            changed = True
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            Else
                                changed = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    ' Equal text always wins: DBNull and "" both give "", so that pair counts as
                    ' unchanged even though the check above flagged it.
                    If newValue.ToString() = oldValue.ToString() Then
                        changed = False
                    End If
                    ' The same substring rule for excludedColumns applies here.
                    If changed And Not excludedColumns.Contains(newRow.Table.Columns(i).ColumnName) Then
                        If changedColumns.Count > 0 Then
                            stringBuilder.Append(",")
                        End If
                        changedColumns.Add(newRow.Table.Columns(i).ColumnName)
                        changedValues.Add(newRow(newRow.Table.Columns(i).ColumnName).ToString())
                        If newRow(newRow.Table.Columns(i).ColumnName).ToString().Replace("'", "").Trim().Length > 0 Then
                            stringBuilder.Append("" & newRow.Table.Columns(i).ColumnName & "='" & newRow(newRow.Table.Columns(i).ColumnName).ToString().Replace("'", "") & "'")
                        Else
                            stringBuilder.Append("" & newRow.Table.Columns(i).ColumnName & "")
                        End If
                    End If
                Next
                script = script & stringBuilder.ToString()
                ' The key value comes from originalRow, so the row is matched by its original key
                ' even if newRow changed it; quotes are stripped as for the other values.
                script = script & " where " & keyName & "='" & originalRow(keyName).ToString().Replace("'", "") & "'"
                ' With no changed columns, the update text is dropped and only the table name is
                ' returned.
                If changedColumns.Count = 0 Then
                    script = "" & tableName & ""
                End If
            End If
        Catch ex As Exception
            script = ""
        End Try
        ' Runs after both success and the catch, since every exception is caught; only an open
        ' connection is closed.
        If Not readConnection Is Nothing Then
            If readConnection.State = ConnectionState.Open Then
                readConnection.Close()
            End If
        End If
        Return script
    End Function

End Module
End Namespace
