' Wraps SqlClient statements and queries in retry loops so transient errors are absorbed instead
' of reaching the caller. Two functions work on a connection the caller passes in, and two others
' build their own connection through GetSqlConnection from server, database, user and password,
' replacing it when it turns out closed or unusable. Errors are classified by comparing the
' exception's exact message text: timeouts and dropped shared-memory transports are retried after
' a 500 ms pause, closed or unreusable connections are rebuilt before retrying, and other errors
' are rethrown. ExecuteNonQueryWithRetry retries every error the same way, and ExecuteQueryToArray
' reads the first column of a result into trimmed strings.
Imports System.Data.SqlClient

Namespace DataAccess
Partial Module Utilities

    ''' <summary>
    ''' Runs the command with up to 10 attempts, 500 ms apart, and never reaches the caller with a
    ''' failure. After the tenth failure it writes the query and the last error to the event log and
    ''' returns 0.
    ''' </summary>
    Friend Function ExecuteNonQueryWithRetry(ByVal commandText As Object, ByRef connection As SqlConnection) As Integer
        Dim success As Boolean = False
        Dim result As Integer = 0
        Dim attempts As Integer = 0
        Dim lastError As System.Exception = Nothing
        Do Until success
            ' The check runs before each attempt, so the event log entry is written once, after
            ' the tenth failure, when lastError is already set. The loop ends after logging.
            If attempts = 10 Then
                EventLog.WriteEntry(Process.GetCurrentProcess().MainModule.FileVersionInfo.ProductName, "SQL timeout. Query: " & CStr(commandText) & vbLf & lastError.Message & vbLf & lastError.StackTrace, EventLogEntryType.Error)
                Exit Do
            End If
            Try
                ' A fresh SqlCommand is built on every attempt over the same connection, which is
                ' never opened here, so a connection that is not already open fails each attempt
                ' and ends in the event log entry.
                result = New SqlCommand(CStr(commandText), connection).ExecuteNonQuery()
                success = True
            Catch ex As System.Exception
                lastError = ex
                attempts += 1
                System.Threading.Thread.Sleep(500)
            End Try
        Loop
        ' Holds ExecuteNonQuery's count when an attempt succeeded and stays 0 when all ten
        ' attempts failed.
        Return result
    End Function

    ''' <summary>
    ''' Opens its own connection from GetSqlConnection and closes and disposes it before returning,
    ''' also when it rethrows. Errors are sorted by exact message text, so any other wording falls
    ''' through to the rethrow.
    ''' </summary>
    Friend Function ExecuteNonQueryWithReconnect(ByVal commandText As Object, ByVal server As Object, ByVal database As Object, ByVal user As Object, ByVal password As Object) As Integer
        Dim connection As SqlConnection
        Dim result As Integer
        Dim done As Boolean
        Dim attempts As Integer
        ' The connection is created from the arguments on every call and opened only when
        ' GetSqlConnection did not already return it open.
        connection = GetSqlConnection(server, "connstr", CStr(database), CStr(user), CStr(password), 90, 500, "")
        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If
        done = False
        result = 0
        Do
            Try
                result = New SqlCommand(CStr(commandText), connection).ExecuteNonQuery()
                done = True
            Catch ex As System.Exception
                ' Timeouts and dropped shared-memory transports are retried on the same connection
                ' after a 500 ms pause, 10 times at most; after that they are rethrown.
                If (ex.Message = "Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding." Or ex.Message = "A transport-level error has occurred when receiving results from the server. (provider: Shared Memory Provider, error: 0 - No process is on the other end of the pipe.)") And attempts < 10 Then
                    attempts += 1
                    System.Threading.Thread.Sleep(500)
                ElseIf ex.Message = "The connection object cannot be reused." Or ex.Message = "The connection is closed." Then
                    Try
                        connection.Close()
                    Catch ex2 As System.Exception
                    End Try
                    connection.Dispose()
                    connection = Nothing
                    connection = GetSqlConnection(server, "connstr", CStr(database), CStr(user), CStr(password), 90, 500, "")
                    If connection.State <> ConnectionState.Open Then
                        connection.Open()
                    End If
                ElseIf ex.Message <> "There is no row at position 0." Then
                    ' The connection is disposed before the rethrow because the caller never
                    ' receives it and nothing else would release it.
                    connection.Dispose()
                    Throw ex
                End If
            End Try
        Loop Until done
        ' Close and Dispose are guarded separately so a failure in Close does not stop the
        ' Dispose.
        Try
            connection.Close()
        Catch ex As System.Exception
        End Try
        Try
            connection.Dispose()
            connection = Nothing
        Catch ex As System.Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Fills a table from a caller-owned connection and may swap that connection, because the
    ''' parameter is ByRef the caller's variable ends up holding any replacement opened here.
    ''' </summary>
    Friend Function FillTableWithRetry(ByRef connection As SqlConnection, ByVal commandText As Object) As DataTable
        Dim result As DataTable
        Dim table As DataTable
        Dim connectionString As String
        Dim databaseName As String
        ' A missing connection yields Nothing rather than an exception, so callers must test the
        ' result.
        If connection Is Nothing Then
            Return Nothing
        End If
        ' A connection that is not open is replaced by a new one built from its connection string
        ' and switched to the same database; failures here are swallowed and resurface as errors
        ' inside the retry loop.
        If connection.State <> ConnectionState.Open Then
            connectionString = connection.ConnectionString
            databaseName = connection.Database
            Try
                connection.Dispose()
                connection = Nothing
            Catch ex As System.Exception
            End Try
            Try
                connection = New SqlConnection(connectionString)
                connection.Open()
                connection.ChangeDatabase(databaseName)
            Catch ex As System.Exception
            End Try
        End If
        table = Nothing
        Try
            Dim done As Boolean = False
            Dim attempts As Integer = 0
            Do Until done
                Try
                    Dim selectCommand As SqlCommand = New SqlCommand(CStr(commandText), connection)
                    ' A CommandTimeout of 0 lets the query run without a time limit, so the
                    ' timeout branch below is reached only through errors the server or transport
                    ' report.
                    selectCommand.CommandTimeout = 0
                    Dim adapter As SqlDataAdapter = New SqlDataAdapter(selectCommand)
                    Dim dataSet As DataSet = New DataSet("Result")
                    ' The adapter fills a DataSet and the first table is taken; a command that
                    ' returns no result set has no Tables(0), which throws and goes to the error
                    ' handling.
                    adapter.Fill(dataSet)
                    table = dataSet.Tables(0)
                    table.TableName = dataSet.Tables(0).TableName
                    Try
                        selectCommand.Dispose()
                        selectCommand = Nothing
                        adapter.Dispose()
                        adapter = Nothing
                    Catch ex As System.Exception
                    End Try
                    done = True
                Catch ex As System.Exception
                    ' Every failure counts, but only the last branch checks the count, so timeouts
                    ' and reconnects are retried without limit.
                    attempts += 1
                    If ex.Message = "Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding." Or ex.Message = "A transport-level error has occurred when receiving results from the server. (provider: Shared Memory Provider, error: 0 - No process is on the other end of the pipe.)" Then
                        System.Threading.Thread.Sleep(500)
                    ElseIf ex.Message = "The connection object cannot be reused." Or ex.Message = "The connection is closed." Then
                        Dim savedConnectionString As String = connection.ConnectionString
                        Dim savedDatabaseName As String = connection.Database
                        Try
                            connection.Dispose()
                            connection = Nothing
                        Catch ex2 As System.Exception
                        End Try
                        Try
                            connection = New SqlConnection(savedConnectionString)
                            connection.Open()
                            connection.ChangeDatabase(savedDatabaseName)
                        Catch ex2 As System.Exception
                        End Try
                    ElseIf ex.Message <> "There is no row at position 0." Then
                        If attempts >= 30 Then
                            ' The new exception carries the command text in its message and the
                            ' original error as InnerException, keeping both visible to the
                            ' caller.
                            Throw New System.Exception("" & commandText, ex)
                        End If
                        Dim handled As Boolean = False
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message = "" Then
                            handled = True
                            table = New DataTable()
                            table.TableName = ""
                        End If
                        If Not handled Then
                            If ex IsNot Nothing Then
                                Throw New System.Exception("" & commandText, ex)
                            End If
                            Throw New System.Exception("" & commandText)
                        End If
                    End If
                End Try
            Loop
        Catch ex As SqlException
            Throw ex
        End Try
        ' A copy is returned and the filled table disposed, so the caller owns a table that shares
        ' nothing with the adapter used here.
        result = table.Copy()
        result.TableName = table.TableName
        Try
            table.Dispose()
            table = Nothing
        Catch ex As System.Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Like ExecuteNonQueryWithReconnect, owns its connection from creation to close, but fills a
    ''' DataTable and, having no attempt counter, retries timeouts indefinitely.
    ''' </summary>
    Friend Function FillTableWithReconnect(ByVal commandText As Object, ByVal server As Object, ByVal database As Object, ByVal user As Object, ByVal password As Object) As DataTable
        Dim connection As SqlConnection
        Dim result As DataTable
        Dim table As DataTable
        Dim selectCommand As SqlCommand
        Dim adapter As SqlDataAdapter

        connection = GetSqlConnection(server, "connstr", CStr(database), CStr(user), CStr(password), 90, 500, "")
        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If
        table = Nothing
        Try
            Dim done As Boolean = False
            Do
                Try
                    selectCommand = New SqlCommand(CStr(commandText), connection)
                    selectCommand.CommandTimeout = 0
                    adapter = New SqlDataAdapter(selectCommand)
                    ' A new DataTable per attempt keeps rows loaded by a failed attempt out of the
                    ' result.
                    table = New DataTable()
                    adapter.Fill(table)
                    Try
                        selectCommand.Dispose()
                        selectCommand = Nothing
                        adapter.Dispose()
                        adapter = Nothing
                    Catch ex As System.Exception
                    End Try
                    done = True
                Catch ex As System.Exception
                    If ex.Message = "Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding." Or ex.Message = "A transport-level error has occurred when receiving results from the server. (provider: Shared Memory Provider, error: 0 - No process is on the other end of the pipe.)" Then
                        System.Threading.Thread.Sleep(500)
                    ElseIf ex.Message = "The connection object cannot be reused." Or ex.Message = "The connection is closed." Then
                        Try
                            connection.Close()
                        Catch ex2 As System.Exception
                        End Try
                        connection.Dispose()
                        connection = Nothing
                        connection = GetSqlConnection(server, "connstr", CStr(database), CStr(user), CStr(password), 90, 500, "")
                        If connection.State <> ConnectionState.Open Then
                            connection.Open()
                        End If
                    ElseIf ex.Message <> "There is no row at position 0." Then
                        ' The connection is disposed here because the rethrow skips the cleanup
                        ' after the loop.
                        connection.Dispose()
                        Throw ex
                    End If
                End Try
            Loop Until done
        Catch ex As SqlException
            Throw ex
        End Try
        ' The copy is what reaches the caller; the filled table is disposed right after.
        result = table.Copy()
        Try
            table.Dispose()
            table = Nothing
        Catch ex As System.Exception
        End Try
        ' At the end the connection is only closed, not disposed, and the local reference is then
        ' dropped.
        Try
            connection.Close()
        Catch ex As System.Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns one string per row, taken from the first column and trimmed; for example rows " a "
    ''' and "b" give {"a", "b"}.
    ''' </summary>
    Friend Function ExecuteQueryToArray(ByRef connection As SqlConnection, ByVal commandText As Object) As String()
        ' The adapter opens the connection for Fill and closes it again when it was closed, so the
        ' caller need not open it first.
        Dim adapter As New SqlDataAdapter(CStr(commandText), connection)
        Dim table As New DataTable()
        Dim values As New List(Of String)()
        Try
            ' A SqlException is shown in a message box and execution continues with whatever rows
            ' were loaded, usually none, so the caller gets an empty or partial array; other
            ' exception types propagate.
            adapter.Fill(table)
        Catch ex As SqlException
            MsgBox(ex.Message)
        End Try
        Dim lastIndex As Integer = table.Rows.Count - 1
        For i As Integer = 0 To lastIndex
            ' Item(0) requires the result to have at least one column; ToString turns numbers,
            ' dates and other types into text before the trim.
            values.Add(table.Rows(i).Item(0).ToString().Trim())
        Next
        Return values.ToArray()
    End Function

End Module
End Namespace
