Imports System.Data.SqlClient
Imports System.Text
Imports BatchUpdater4Act.CoreClasses

Namespace Reporting
    Partial Module DiagnosticReport
        Function FetchColumnValues(connection As Object, forCommunications As Boolean) As String()
            Dim adapter As SqlDataAdapter
            Dim dataSet As DataSet

            If forCommunications = False Then
                adapter = New SqlDataAdapter(
            "select substring(parameter_name,2, len(parameter_name) -1) 'params' from information_schema.parameters where specific_name like '%spPRIRALIN_UpdateActivitiesExt%'", DirectCast(connection, SqlConnection))
            Else
                adapter = New SqlDataAdapter(
            "select substring(parameter_name,2, len(parameter_name) -1) 'params' from information_schema.parameters where specific_name like '%spPRIRALIN_UpdateCommExt%'", DirectCast(connection, SqlConnection))
            End If
            dataSet = New DataSet()
            Try
                ' The results go into a table named "a", which the following lines read back by
                ' that name. Fill opens a closed connection for the query and closes it again
                ' afterwards.
                adapter.Fill(dataSet, "a")
                Dim index As Integer
                Dim values() As String
                ' With zero rows this is ReDim values(-1), which makes an empty array, so the
                ' caller gets an empty array and not Nothing.
                ReDim values(dataSet.Tables("a").Rows.Count - 1)
                For index = 0 To dataSet.Tables("a").Rows.Count - 1
                    values(index) = dataSet.Tables("a").Rows(index)(0).ToString
                Next
                Return values
            Catch ex As SqlException
                ' A SqlException is shown to the user and logged, and the function then returns
                ' Nothing, so callers must check for Nothing. Exceptions of any other type are not
                ' caught and reach the caller.
                MsgBox(ex.ToString)
                CoreFuncs.WriteError()
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs the same two queries as FetchColumnValues, but a SqlException reaches the caller
        ''' instead of being shown. When forCommunications is left out, the activities procedure is
        ''' queried.
        ''' </summary>
        Function FetchColumnValuesStrict(connection As Object, Optional forCommunications As Boolean = False) As String()
            Dim adapter As SqlDataAdapter
            Dim dataSet As DataSet

            If forCommunications = False Then
                adapter = New SqlDataAdapter(
            "select substring(parameter_name,2, len(parameter_name) -1) 'params' from information_schema.parameters where specific_name like '%spPRIRALIN_UpdateActivitiesExt%'", DirectCast(connection, SqlConnection))
            Else
                adapter = New SqlDataAdapter(
            "select substring(parameter_name,2, len(parameter_name) -1) 'params' from information_schema.parameters where specific_name like '%spPRIRALIN_UpdateCommExt%'", DirectCast(connection, SqlConnection))
            End If
            dataSet = New DataSet()
            Try
                adapter.Fill(dataSet)
                Dim index As Integer
                Dim values() As String
                ReDim values(dataSet.Tables(0).Rows.Count - 1)
                For index = 0 To dataSet.Tables(0).Rows.Count - 1
                    values(index) = dataSet.Tables(0).Rows(index)(0).ToString
                Next
                Return values
            Catch ex As SqlException
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the column names of table PRIRALINAddInCommunicationsExt, one per result row,
        ''' without removing any characters. A SqlException is passed on to the caller.
        ''' </summary>
        Function FetchRowValues(connection As Object) As String()
            Dim adapter As SqlDataAdapter
            Dim dataSet As DataSet

            adapter = New SqlDataAdapter("SELECT column_name 'params' FROM Information_Schema.Columns WHERE table_name = 'PRIRALINAddInCommunicationsExt'", DirectCast(connection, SqlConnection))
            dataSet = New DataSet()
            Try
                adapter.Fill(dataSet)
                Dim index As Integer
                Dim values() As String
                ReDim values(dataSet.Tables(0).Rows.Count - 1)
                For index = 0 To dataSet.Tables(0).Rows.Count - 1
                    values(index) = dataSet.Tables(0).Rows(index)(0).ToString
                Next
                Return values
            Catch ex As SqlException
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Compares two DataRows of the same table and returns the text of an INSERT or an UPDATE
        ''' for tableName. Any failure returns an empty script. The connection is created and closed
        ''' inside this call.
        ''' </summary>
        Function BuildChangeScript(tableName As Object, originalRow As Object, currentRow As Object, server As Object, login As Object, password As Object, catalog As Object, Optional excludedColumn As String = "") As String

            Dim sqlConnection As SqlConnection = Nothing
            Dim script As String = ""

            Try
                'Create the connection
                sqlConnection = getSQLConnection(server, "PRIRALINAddInCommunications", CStr(catalog), CStr(login), CStr(password), 90, 500, "")
                'Open the connection
                If sqlConnection.State <> ConnectionState.Open Then
                    ' The connection is opened only if it is not already open. It is closed at the
                    ' end on every path, including failures.
                    sqlConnection.Open()
                End If
                'Get the table's key column
                Dim keyColumn As String = GetPrimaryKeyColumn(sqlConnection, tableName)
                ' A missing original row is replaced by a new row of the current row's table, and
                ' that new row is Detached. So if the current row is also Detached, an INSERT is
                ' built. Otherwise an UPDATE is built against that blank row.
                If originalRow Is Nothing Then
                    originalRow = DirectCast(currentRow, DataRow).Table.NewRow
                End If

                ' Only a pair of Detached rows, meaning neither row was ever added to a table,
                ' produces an INSERT.
                If DirectCast(originalRow, DataRow).RowState = DataRowState.Detached And DirectCast(currentRow, DataRow).RowState = DataRowState.Detached Then
                    'Insert Statement
                    Dim columnNames As List(Of String) = New List(Of String)
                    Dim columnList As StringBuilder = New StringBuilder
                    Dim columnValues As List(Of String) = New List(Of String)
                    Dim valueList As StringBuilder = New StringBuilder
                    script = String.Concat("INSERT INTO ", tableName, " (")
                    For columnIndex As Integer = 0 To DirectCast(currentRow, DataRow).Table.Columns.Count - 1
                        ' Auto-increment columns and the excluded column are left out, so the
                        ' column list and the value list stay the same length.
                        If Not DirectCast(currentRow, DataRow).Table.Columns(columnIndex).AutoIncrement And Not String.Equals(excludedColumn, DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName) Then
                            If columnNames.Count > 0 Then
                                columnList.Append(", ")
                                valueList.Append(", ")
                            End If
                            columnNames.Add(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName)
                            columnList.Append(String.Concat("""", DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName, """"))
                            columnValues.Add(DirectCast(currentRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName).ToString)

                            ' A value that is empty after trimming is written as Null. Any other
                            ' value is wrapped in double quotes with its inner double quotes
                            ' doubled, so He said "hi" becomes "He said ""hi""".
                            If DirectCast(currentRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName).ToString.Replace("""", """""").Trim.Length > 0 Then
                                valueList.Append(String.Concat("""", DirectCast(currentRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName).ToString.Replace("""", """"""), """"))
                            Else
                                valueList.Append("Null")
                            End If

                        End If
                    Next
                    script = String.Concat(script, columnList.ToString)
                    script = String.Concat(script, ") VALUES (")
                    script = String.Concat(script, valueList.ToString)
                    script = String.Concat(script, ")")
                Else
                    'Update Statement
                    Dim changedColumns As List(Of String) = New List(Of String)
                    Dim changedValues As List(Of String) = New List(Of String)
                    Dim assignments As StringBuilder = New StringBuilder
                    script = String.Concat("UPDATE ", tableName, " SET ")
                    For columnIndex As Integer = 0 To DirectCast(currentRow, DataRow).Table.Columns.Count - 1
                        Dim currentValue As Object = DirectCast(currentRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName)
                        Dim originalValue As Object = DirectCast(originalRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName)
                        Dim isChanged As Boolean = False
                        Try
                            ' In VB, And binds tighter than Or, so this is true exactly when one
                            ' side is DBNull and the other is not.
                            If currentValue.GetType Is GetType(DBNull) And originalValue.GetType IsNot GetType(DBNull) Or currentValue.GetType IsNot GetType(DBNull) And originalValue.GetType Is GetType(DBNull) Then
                                'If only one of them is a DBNull, the value has changed.
                                isChanged = True
                            Else
                                If currentValue.GetType Is originalValue.GetType Then
                                    Try
                                        'If the types are equal in the 2 datarows... then compare both of them with each other.
                                        If currentValue.GetType IsNot GetType(DBNull) Then
                                            ' Values of the same type are compared with late-bound
                                            ' <>. If that comparison throws, the error is logged
                                            ' and the column keeps isChanged False.
                                            If currentValue <> originalValue Then isChanged = True
                                        End If
                                    Catch ex As Exception
                                        CoreFuncs.WriteError()
                                    End Try
                                Else
                                    ' Values of different types count as changed here, but the
                                    ' string check below can undo this.
                                    isChanged = True
                                End If
                            End If
                        Catch ex As Exception
                            CoreFuncs.WriteError()
                        End Try
                        ' Equal text always means unchanged. For example, Integer 5 and Decimal 5
                        ' differ in type, so they are marked changed above, but both print as "5"
                        ' and are reset here.
                        If currentValue.ToString = originalValue.ToString Then isChanged = False
                        ' The excluded column is never written into the SET list, even when it
                        ' changed.
                        If isChanged And Not String.Equals(excludedColumn, DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName) Then
                            If changedColumns.Count > 0 Then
                                assignments.Append(", ")
                            End If
                            changedColumns.Add(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName)
                            changedValues.Add(DirectCast(currentRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName).ToString)
                            If DirectCast(currentRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName).ToString.Replace("""", """""").Trim.Length > 0 Then
                                assignments.Append(String.Concat("""", DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName, """=""", DirectCast(currentRow, DataRow)(DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName).ToString.Replace("""", """"""), """"))
                            Else
                                assignments.Append(String.Concat("""", DirectCast(currentRow, DataRow).Table.Columns(columnIndex).ColumnName, """=Null"))
                            End If
                        End If
                    Next

                    script = String.Concat(script, assignments.ToString)
                    ' The WHERE clause takes the key value from the original row, so an update
                    ' that changes the key still targets the row under its old key.
                    script = String.Concat(script, " WHERE """, keyColumn, """=""", DirectCast(originalRow, DataRow)(keyColumn).ToString.Replace("""", """"""), """")
                    ' When no column changed, the UPDATE text is thrown away. It is replaced by a
                    ' short string built around the table name.
                    If changedColumns.Count = 0 Then
                        script = String.Concat("", tableName, """")
                    End If
                End If
            Catch ex As Exception
                ' Any exception, including one from opening the connection or finding the key
                ' column, discards the partly built script and writes the error to the event log.
                script = ""
                CoreFuncs.WriteError()
            End Try
            ' The connection is checked for Nothing because creating it may have failed before it
            ' was assigned.
            If Not sqlConnection Is Nothing Then
                If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
            End If

            Return script
        End Function
    End Module
End Namespace
