' Runs SQL text against SQL Server through ADO.NET, either as non-query commands that return the
' affected row count or as queries whose rows go into a DataTable or a string array. The retry
' loops sort failures by the code text that getError yields: lock conflicts pause for a random
' time and retry, login and missing-procedure codes rebuild the connection, and client timeouts
' retry at once. The WithReconnect variants build, open and close their own connection from the
' server, database and credential values. The other functions use a connection the caller passes
' ByRef, and FillDataTable may swap that connection for a new one. Query results are copied out
' before the working table is disposed.
Namespace Reporting
Partial Module DiagnosticReport

    ''' <summary>
    ''' Runs cmd on the caller's connection and retries any failure up to 10 times, with a random
    ''' pause between tries; it never reconnects. After the tenth failure it writes the query text
    ''' and the last error to the event log and returns 0 instead of throwing, so the caller gets
    ''' the same value as for a command that changed no rows.
    ''' </summary>
    Friend Function ExecuteCommandWithLogging(ByVal cmd As Object, ByRef dbconn As SqlClient.SqlConnection) As Integer

        Dim success As Boolean = False
        Dim Result As Integer = 0
        Dim tries As Integer = 0
        Dim lastError As Exception = Nothing
        ' The give-up check sits at the top of the loop, so exactly 10 attempts fail before
        ' logging, while a success leaves through the loop condition.
        Do Until success = True

            If tries = 10 Then
                ' lastError is always set here, because tries only grows inside the Catch.
                WriteToEventLogA("Error in SQL Function." & vbCrLf & vbCrLf & "Query String:" & cmd & vbCrLf & vbCrLf & getError(lastError) & vbCrLf & vbCrLf & lastError.Message, EventLogEntryType.Error)
                Exit Do
            End If

            Try
                Dim dbcmd As New SqlClient.SqlCommand(cmd, dbconn)
                ' Result keeps only the count from the successful attempt; failed attempts leave
                ' it at 0.
                Result = dbcmd.ExecuteNonQuery()
                success = True
            Catch ex As Exception
                lastError = ex
                tries = tries + 1
                System.Threading.Thread.Sleep(TimeThing.Random.Next(0, 500))
            End Try

        Loop
        Return Result

    End Function

    ''' <summary>
    ''' Opens its own connection. Deadlocks (1205) and lock timeouts (1222) wait and retry without a
    ''' limit. Login failures (18456) and missing procedures (2812) reconnect and retry, and client
    ''' timeouts (-2) retry at once, 10 times in all. After that, and on any other error, the error
    ''' is rethrown and the connection disposed.
    ''' </summary>
    Friend Function ExecuteWithReconnect(ByVal cmd As Object, ByVal server As Object, ByVal DB As Object, ByVal user As Object, ByVal pass As Object) As Integer

        Dim connection As SqlClient.SqlConnection
        Dim success As Boolean
        Dim Result As Integer
        Dim tries As Integer

        ' The first connect and open happen outside any Try, so a failure to connect reaches the
        ' caller with no retry.
        connection = getSQLConnection(server, "ApplicationName", DB, user, pass, 90, 500, "")

        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If

        success = False
        Result = 0

        Do Until success = True

            Try
                Dim dbcmd As New SqlClient.SqlCommand(cmd, connection)
                Result = dbcmd.ExecuteNonQuery()

                success = True

            Catch ex As Exception

                ' tries is shared by the reconnect and timeout branches. For example, 6 reconnects
                ' and 4 timeouts use up the 10 allowed, and the next error of either kind falls to
                ' the Else and is rethrown.
                If getError(ex) = "1205" Or getError(ex) = "1222" Then

                    System.Threading.Thread.Sleep(TimeThing.Random.Next(0, 500))

                ElseIf (getError(ex) = "18456" Or getError(ex) = "2812") And tries < 10 Then

                    tries += 1
                    Try
                        ' A failed Close is ignored because the old connection is thrown away
                        ' anyway; the new one is opened before the loop runs the same command
                        ' again.
                        connection.Close()
                    Catch e As Exception
                    End Try
                    connection.Dispose()
                    connection = Nothing

                    connection = getSQLConnection(server, "ApplicationName", DB, user, pass, 90, 500, "")

                    If connection.State <> ConnectionState.Open Then
                        connection.Open()
                    End If

                ElseIf getError(ex) = "-2" And tries < 10 Then

                    tries += 1

                Else

                    ' The connection is disposed before the rethrow, since the caller never
                    ' receives it.
                    connection.Dispose()
                    Throw ex

                End If

            End Try

        Loop

        ' After success, errors on close and dispose are swallowed so they cannot hide a result
        ' already obtained.
        Try
            connection.Close()
        Catch e As Exception
        End Try
        Try
            connection.Dispose()
            connection = Nothing
        Catch e As Exception

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Runs the query and returns a copy of its first result table, or Nothing when no connection
    ''' is given. Because the connection is ByRef, a closed connection is replaced with a new one
    ''' built from its connection string and database, and the caller's variable then refers to that
    ''' new object; a reconnect error in the loop does the same.
    ''' </summary>
    Friend Function FillDataTable(ByRef ConnectionDB As SqlClient.SqlConnection, ByVal cmd As Object) As DataTable
        Dim ConnectionString, DatabaseName As String
        Dim tempData As DataTable
        Dim result As DataTable

        If ConnectionDB Is Nothing Then
            Return Nothing
        End If

        If ConnectionDB.State <> ConnectionState.Open Then
            ' The string and database name are read before disposing because the new connection is
            ' built from them, and ChangeDatabase restores the database the old connection was
            ' using. Errors while reopening are swallowed, so a failure here shows up later as a
            ' command error inside the loop.
            ConnectionString = ConnectionDB.ConnectionString
            DatabaseName = ConnectionDB.Database
            Try
                ConnectionDB.Dispose()
                ConnectionDB = Nothing
            Catch ex As Exception

            End Try
            Try
                ConnectionDB = New SqlClient.SqlConnection(ConnectionString)

                ConnectionDB.Open()

                ConnectionDB.ChangeDatabase(DatabaseName)
            Catch ex As Exception

            End Try
        End If

        tempData = Nothing

        Try
            Dim success As Boolean = False
            Dim tries As Integer = 0
            Do Until success = True
                Try
                    Dim command As New SqlClient.SqlCommand(cmd, ConnectionDB)
                    ' A timeout of 0 lets the query run with no client time limit.
                    command.CommandTimeout = 0

                    Dim adapter As New SqlClient.SqlDataAdapter(command)

                    Dim ds As New System.Data.DataSet("tables")

                    adapter.Fill(ds)

                    tempData = ds.Tables(0)
                    tempData.TableName = ds.Tables(0).TableName

                    Try
                        command.Dispose()
                        command = Nothing
                        adapter.Dispose()
                        adapter = Nothing
                    Catch

                    End Try
                    success = True
                Catch ex As Exception
                    ' tries counts every failure, but only reconnects and errors that fall to the Else
                    ' branch are capped at 30. Deadlocks and timeouts keep looping.
                    tries += 1

                    ' tries also counts earlier lock and timeout failures. For example, after 29
                    ' deadlocks a single login failure makes tries 30, and that failure is thrown
                    ' at once.
                    If getError(ex) = "1205" Or getError(ex) = "1222" Then

                        System.Threading.Thread.Sleep(TimeThing.Random.Next(0, 500))
                    ElseIf getError(ex) = "18456" Or getError(ex) = "2812" Then
                        If tries >= 30 Then Throw New Exception("Error excuting SQL command. Table: " & cmd, ex)
                        Dim dbString As String = ConnectionDB.ConnectionString

                        Dim localdbString As String = ConnectionDB.Database
                        Try
                            ConnectionDB.Dispose()
                            ConnectionDB = Nothing
                        Catch e As Exception

                        End Try
                        Try
                            ConnectionDB = New SqlClient.SqlConnection(dbString)

                            ConnectionDB.Open()

                            ConnectionDB.ChangeDatabase(localdbString)
                        Catch e As Exception

                        End Try
                    ElseIf getError(ex) = "-2" Then

                    Else
                        If tries >= 30 Then
                            Throw New Exception("Error excuting SQL command. Table: " & cmd, ex)
                        Else
                            ' Below 30 tries, an Else error never retries. If the inner SQL error
                            ' has code 102, the call counts as a success and returns an empty
                            ' table named SysErrorTable; any other error is wrapped with the
                            ' command text and thrown.
                            Dim sysException As Boolean = False
                            If InnerSQLExceptionMessage(ex) IsNot Nothing Then
                                If getError(InnerSQLExceptionMessage(ex)) = "102" Then
                                    sysException = True

                                    tempData = New DataTable()
                                    tempData.TableName = "SysErrorTable"
                                    success = True
                                End If
                            End If

                            If sysException = False Then
                                If ex IsNot Nothing Then
                                    Throw New Exception("Error excuting SQL command. Table: " & cmd, ex)
                                Else
                                    Throw New Exception("Error excuting SQL command. Table: " & cmd)
                                End If
                            End If
                        End If
                    End If

                End Try
            Loop

        Catch ex As SqlClient.SqlException

            Throw ex

        End Try

        ' The caller gets a copy, so disposing the working table below does not touch the returned
        ' data.
        result = tempData.Copy()
        result.TableName = tempData.TableName

        Try
            tempData.Dispose()
            tempData = Nothing
        Catch e As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Same retry rules as ExecuteWithReconnect, but its command has no timeout, and it returns the
    ''' first result set as a DataTable.
    ''' </summary>
    Friend Function FillDataTableWithReconnect(ByVal cmd As Object, ByVal server As Object, ByVal DB As Object, ByVal user As Object, ByVal pass As Object) As DataTable
        Dim connection As SqlClient.SqlConnection
        Dim tempdata As DataTable
        Dim outputTable As DataTable
        Dim tries As Integer

        connection = getSQLConnection(server, "ApplicationName", DB, user, pass, 90, 500, "")

        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If

        tempdata = Nothing

        Try
            Dim successful As Boolean = False
            Do Until successful = True
                Try
                    Dim command As New SqlClient.SqlCommand(cmd, connection)
                    command.CommandTimeout = 0

                    Dim adapter As New SqlClient.SqlDataAdapter(command)

                    ' A new table is made on each attempt so that rows from a failed attempt are
                    ' not carried over.
                    tempdata = New DataTable()

                    adapter.Fill(tempdata)

                    Try
                        command.Dispose()
                        command = Nothing
                        adapter.Dispose()
                        adapter = Nothing
                    Catch

                    End Try
                    successful = True
                Catch ex As Exception

                    ' Unlike ExecuteWithReconnect, the timeout branch here has no tries check, so
                    ' client timeouts retry without limit. Only reconnects stop at 10; after that
                    ' the error falls to the Else and is rethrown.
                    If getError(ex) = "1205" Or getError(ex) = "1222" Then

                        System.Threading.Thread.Sleep(TimeThing.Random.Next(0, 500))

                    ElseIf (getError(ex) = "18456" Or getError(ex) = "2812") And tries < 10 Then

                        tries += 1
                        Try
                            connection.Close()
                        Catch e As Exception

                        End Try
                        connection.Dispose()
                        connection = Nothing

                        connection = getSQLConnection(server, "ApplicationName", DB, user, pass, 90, 500, "")

                        If connection.State <> ConnectionState.Open Then
                            connection.Open()
                        End If
                    ElseIf getError(ex) = "-2" Then

                    Else
                        connection.Dispose()
                        Throw ex
                    End If
                End Try
            Loop
        Catch ex As SqlClient.SqlException

            Throw ex

        End Try

        outputTable = tempdata.Copy()

        Try
            tempdata.Dispose()
            tempdata = Nothing
        Catch e As Exception
        End Try

        ' On success the connection is closed but not disposed here, and a failed close is ignored
        ' because the table has already been copied.
        Try
            connection.Close()
        Catch e As Exception
        End Try

        Return outputTable

    End Function

    ''' <summary>
    ''' Returns the first column of each row as strings. The adapter opens and closes the connection
    ''' itself if it is closed. A SqlException is only shown in a message box, so a failed query
    ''' returns whatever rows were filled, often none, instead of raising an error.
    ''' </summary>
    Friend Function GetFirstColumnValues(ByRef connection As SqlClient.SqlConnection, ByVal cmd As Object) As String()
        Dim adapter As SqlClient.SqlDataAdapter
        Dim table As DataTable

        adapter = New SqlClient.SqlDataAdapter(cmd, connection)
        table = New DataTable

        Dim values As New List(Of String)

        Try
            adapter.Fill(table)

        Catch ex As SqlClient.SqlException
            MsgBox(getError(ex), MsgBoxStyle.OkOnly, Nothing)
        End Try

        Dim i As Integer

        ' On an empty table lastIndex is -1, so the loop does not run and an empty array is
        ' returned.
        Dim lastIndex As Integer = table.Rows.Count - 1

        For i = 0 To lastIndex

            ' Concatenating with "" turns a null cell into an empty string and any other value
            ' into its string form.
            values.Add(table.Rows(i).Item(0) & "")

        Next

        Return values.ToArray

    End Function

End Module
End Namespace
