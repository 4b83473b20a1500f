' Registers address and phone templates with the current framework, and builds a new numbered
' table for a record source through a staged series of SQL commands. The two template functions
' map the source to a record type with ToRecordType and call Templates.Add while the framework
' database is locked. ImportRecords opens one connection, picks the first free number from 1 to
' 999 for the source's table prefix, and derives every name from it. It then runs the stages in a
' fixed order on that connection, and one generated ID ties the rows from several stages together.
Imports Act.Framework
Imports Act.Framework.Database
Imports System.Data.SqlClient

Namespace ActivityScheduling
Partial Module AccessorSynchronizer

#Region "FormatAddress"

    ''' <summary>
    ''' Registers the name as an address template for the record type of source and returns it
    ''' unchanged. The database is locked only around the Templates.Add call.
    ''' </summary>
    Public Function AddAddressTemplate(ByVal templateName As Object, ByVal source As RecordSource) As String

        ' The template is bound to the record type that ToRecordType maps from the source, so the
        ' same name can be registered separately for each record type.
        Dim TargetType As RecordType = ToRecordType(source)

        Dim AddressFormat As New AddressTemplate(CStr(templateName), TargetType)
        ' The lock is taken before the Try, so the Finally only releases a lock that was acquired;
        ' if Templates.Add throws, the database is unlocked and the exception reaches the caller.
        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
        Try
            CurrentFramework.Templates.Add(AddressFormat)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try
        ' Returns the name as a string, not the template object.
        Return CStr(templateName)

    End Function

    ''' <summary>
    ''' Strips a stored six-character suffix from the name, returns an empty string when the name
    ''' ends with a stored ten-character suffix, and otherwise registers a phone template under the
    ''' resulting name.
    ''' </summary>
    Public Function AddPhoneTemplate(ByVal templateName As Object, ByVal source As RecordSource) As String

        Dim TargetType As RecordType = ToRecordType(source)

        Try
            ' For a 12-character name, Mid(name, 7, 6) compares characters 7 to 12, and the next
            ' line keeps the first 7 characters before Trim. A name shorter than six characters
            ' gives Mid a start below 1, which throws, so the empty Catch skips the check.
            If Mid(templateName, Len(templateName) - 5, 6) = GetString(13760) Then
                templateName = Trim(Mid(templateName, 1, Len(templateName) - 5))
            End If
        Catch ex As Exception
        End Try
        Try
            ' The check runs on the already-trimmed name. A match returns an empty string before
            ' anything is registered, so callers can tell that no template was added.
            If Mid(templateName, Len(templateName) - 9, 10) = GetString(13776) Then
                Return ""
            End If
        Catch ex As Exception
        End Try

        Dim PhoneFormat As New PhoneTemplate(CStr(templateName), TargetType)
        ' The unlock sits after the Try rather than in a Finally, but the empty Catch means
        ' Templates.Add cannot skip it.
        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
        Try
            CurrentFramework.Templates.Add(PhoneFormat)
        Catch ex As Exception
        End Try
        CurrentFramework.Database.UnlockDatabase()

        ' Returns the possibly trimmed name, which is the name the template was registered under.
        Return CStr(templateName)
    End Function

#End Region

#Region "DatabaseStatements"


    ''' <summary>
    ''' Creates a numbered table for the source and records it in several further statements, one
    ''' stage after another on a single connection. The outer handler reports which stage failed and
    ''' always closes the connection.
    ''' </summary>
    Private Sub ImportRecords(ByVal source As RecordSource)

        ' ChangeDatabase switches to the framework's database, so the unqualified table names in
        ' the statements below resolve there.
        Dim Connection As SqlConnection = DataAccess.ConnectionFactory.OpenConnection(CurrentFramework.ConnectionString, 30)

        Connection.ChangeDatabase(CurrentFramework.DatabaseName)

        Dim r As SqlClient.SqlCommand = Nothing
        Dim TableName As String = ""
        Dim SourceTableName As String = ""
        Dim TableCheckQuery As String = ""
        ' Existing table names are read once, up front. The number search compares against this
        ' snapshot and does not query again.
        Dim ExistingTables() As String = Reporting.DiagnosticReport.FetchColumnValuesStrict(Connection, False)
        Dim TableIndex As Integer = 0
        Dim TableExists As Boolean = True
        ' One ID is generated per call and reused in stages 3, 4 and 8 and in the lookup built at
        ' stage 9, so the rows those stages write refer to each other.
        Dim TableRecordID As Guid = Guid.NewGuid()
        Dim TableType As String = ""
        Dim TableRecordIDName As String = ""
        Dim TableRelationFieldName As String = ""
        ' Stage holds the last step that started. Stages 9 and 10 cover several commands each, so
        ' a reported stage can point to any of them.
        Dim Stage As Integer = 0

        Try
            Stage = 1
            Dim FieldDeclaration As String

            ' Every case has the same shape with different stored strings and type codes. For a
            ' source that matches no case, all the names stay empty and stage 2 runs with them.
            Select Case source

                Case RecordSource.Contact
                    Stage = 1
                    ' For each number the inner loop compares every existing name with prefix plus
                    ' number. If numbers 1 and 2 are taken, number 3 fails every comparison, the
                    ' names are built from 3, and Exit Select leaves all the loops at once.
                    Do While TableExists
                        For TableNumber As Integer = 1 To 999
                            TableExists = False
                            For TableIndex = 0 To ExistingTables.Length - 1
                                If String.Equals(ExistingTables(TableIndex), GetString(13800) & CStr(TableNumber)) Then
                                    TableExists = True
                                    Exit For
                                End If
                            Next
                            If Not TableExists Then
                                ' The new table name uses a different stored prefix from the one
                                ' searched for, followed by the number, a separator and the
                                ' current time in a stored format. So it is not the exact name
                                ' that was checked.
                                TableName = GetString(13830) & CStr(TableNumber) & GetString(13870) & DateTime.Now.ToString(GetString(13876))
                                SourceTableName = GetString(11806)
                                ' The type code is kept as a string because it goes straight into
                                ' a stage 3 parameter. The relation field name set here later
                                ' selects the branch at stage 9.
                                TableType = "0"
                                TableRecordIDName = GetString(13892) & CStr(TableNumber)
                                TableRelationFieldName = GetString(154)
                                Exit Select
                            End If
                        Next
                    Loop

                ' Same search as the Contact case, with the company prefixes and type code "1".
                Case RecordSource.Company
                    Stage = 1
                    Do While TableExists
                        For TableNumber As Integer = 1 To 999
                            TableExists = False
                            For TableIndex = 0 To ExistingTables.Length - 1
                                If String.Equals(ExistingTables(TableIndex), GetString(13926) & CStr(TableNumber)) Then
                                    TableExists = True
                                    Exit For
                                End If
                            Next
                            If Not TableExists Then
                                TableName = GetString(13958) & CStr(TableNumber) & GetString(13870) & DateTime.Now.ToString(GetString(13876))
                                SourceTableName = GetString(14000)
                                TableType = "1"
                                TableRecordIDName = GetString(14022) & CStr(TableNumber)
                                TableRelationFieldName = GetString(172)
                                Exit Select
                            End If
                        Next
                    Loop

                ' Same search with the group prefixes and type code "2".
                Case RecordSource.Group
                    Stage = 1
                    Do While TableExists
                        For TableNumber As Integer = 1 To 999
                            TableExists = False
                            For TableIndex = 0 To ExistingTables.Length - 1
                                If String.Equals(ExistingTables(TableIndex), GetString(14058) & CStr(TableNumber)) Then
                                    TableExists = True
                                    Exit For
                                End If
                            Next
                            If Not TableExists Then
                                TableName = GetString(14084) & CStr(TableNumber) & GetString(13870) & DateTime.Now.ToString(GetString(13876))
                                SourceTableName = GetString(14120)
                                TableType = "2"
                                TableRecordIDName = GetString(14138) & CStr(TableNumber)
                                TableRelationFieldName = GetString(190)
                                Exit Select
                            End If
                        Next
                    Loop

                ' Same search with the opportunity prefixes. The type code here is "4", not "3".
                Case RecordSource.Opportunity
                    Stage = 1
                    Do While TableExists
                        For TableNumber As Integer = 1 To 999
                            TableExists = False
                            For TableIndex = 0 To ExistingTables.Length - 1
                                If String.Equals(ExistingTables(TableIndex), GetString(14168) & CStr(TableNumber)) Then
                                    TableExists = True
                                    Exit For
                                End If
                            Next
                            If Not TableExists Then
                                TableName = GetString(14208) & CStr(TableNumber) & GetString(13870) & DateTime.Now.ToString(GetString(13876))
                                SourceTableName = GetString(14258)
                                TableType = "4"
                                TableRecordIDName = GetString(14288) & CStr(TableNumber)
                                TableRelationFieldName = GetString(12670)
                                Exit Select
                            End If
                        Next
                    Loop

            End Select

            Stage = 2
            ' Table names cannot be SQL parameters, so the new and source table names are
            ' concatenated into the command text.
            TableCheckQuery = GetString(14332) & TableName & GetString(13230) & TableName & GetString(14362) & SourceTableName & GetString(14458)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            Stage = 3
            ' The new ID, type code, table name, record ID name, current user login, current time
            ' and the constant 1 are passed as parameters.
            TableCheckQuery = GetString(14516)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15120), TableRecordID))
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15140), TableType))
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15172), TableName))
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15196), TableRecordIDName))
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15224), CurrentFramework.CurrentUser.UserLogin))
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15254), DateTime.Now))
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15280), CObj(1)))
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            Stage = 4
            TableCheckQuery = GetString(15300)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15120), TableRecordID))
            ' The ID parameter uses the same parameter name as in stage 3, linking this row to
            ' that one.
            r.Parameters.Add(New SqlClient.SqlParameter(GetString(15610), TableRelationFieldName))
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            Stage = 5
            TableCheckQuery = GetString(15636) & TableName & GetString(15678) & TableName & GetString(13870) & SourceTableName & GetString(15718) & SourceTableName & GetString(13242)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            Stage = 6
            TableCheckQuery = GetString(15780) & TableName & GetString(15862)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            ' Stages 7 and 8 have their own Try with an empty Catch, so a failure there does not
            ' stop the import.
            Try
                Stage = 7
                TableCheckQuery = GetString(15874)
                r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
                ' A Nothing or DBNull result makes CInt throw, which the inner handler catches, so
                ' stage 8 is skipped. Stage 8 runs only when the count is above zero.
                Dim TableNeedsUpdate As Integer = CInt(r.ExecuteScalar())
                r.Dispose()
                TableCheckQuery = ""

                Stage = 8
                If TableNeedsUpdate > 0 Then
                    Stage = 8
                    TableCheckQuery = GetString(15960)
                    r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
                    r.Parameters.Add(New SqlClient.SqlParameter(GetString(15120), TableRecordID))
                    r.ExecuteNonQuery()
                    r.Dispose()
                    TableCheckQuery = ""
                End If

            Catch ex As Exception
            End Try

            Stage = 9
            TableCheckQuery = GetString(16068)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            r = New SqlClient.SqlCommand(GetString(16118) & SourceTableName & GetString(16232) & TableRecordID.ToString() & GetString(5546), Connection)

            ' TableCheckQuery was cleared at stage 9, so this starts a new batch. The table name
            ' goes in with one stored piece replaced, and again with that piece removed.
            TableCheckQuery = TableCheckQuery & GetString(16270) & TableName.Replace(GetString(16320), GetString(16334)) & GetString(16346)
            TableCheckQuery = TableCheckQuery & GetString(16360) & TableName.Replace(GetString(16320), "") & GetString(16382)
            TableCheckQuery = TableCheckQuery & GetString(16402)

            TableCheckQuery = TableCheckQuery & GetString(16412) & TableRecordIDName & GetString(3904) & SourceTableName & GetString(16420)
            TableCheckQuery = TableCheckQuery & GetString(16466)
            TableCheckQuery = TableCheckQuery & GetString(16504)
            TableCheckQuery = TableCheckQuery & GetString(16516)
            TableCheckQuery = TableCheckQuery & GetString(16534)

            ' ExecuteScalar runs partway through building the batch, and its result is spliced
            ' into the text. If it returns Nothing, ToString throws, and the error is reported as
            ' stage 9.
            TableCheckQuery = TableCheckQuery & GetString(16602) & r.ExecuteScalar().ToString() & GetString(16724) & TableName.Replace(GetString(16320), "") & GetString(16760)
            TableCheckQuery = TableCheckQuery & GetString(16770)

            TableCheckQuery = TableCheckQuery & GetString(16792) & TableName & GetString(148) & SourceTableName & GetString(16864) & TableRecordIDName & GetString(3904) & SourceTableName & GetString(16906) & TableName & GetString(16760)

            ' The relation field name set in the matching case picks exactly one branch. For
            ' example, Contact set the value from GetString(154), so it takes the first branch.
            If TableRelationFieldName = GetString(154) Then
                TableCheckQuery = TableCheckQuery & GetString(16926) & TableName & GetString(148) & SourceTableName & GetString(17138)
            ElseIf TableRelationFieldName = GetString(190) Then

                TableCheckQuery = TableCheckQuery & GetString(17180) & TableName & GetString(148) & SourceTableName & GetString(17324)

            ElseIf TableRelationFieldName = GetString(172) Then

                TableCheckQuery = TableCheckQuery & GetString(17494) & TableName & GetString(148) & SourceTableName & GetString(5788)

            ElseIf TableRelationFieldName = GetString(12670) Then

                TableCheckQuery = TableCheckQuery & GetString(17650) & TableName & GetString(148) & SourceTableName & GetString(17830)

            End If
            TableCheckQuery = TableCheckQuery & GetString(18000)
            TableCheckQuery = TableCheckQuery & GetString(18022)

            ' The full batch text is appended to the error message, and the outer handler wraps it
            ' again with the stage number.
            Try
                r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
                r.ExecuteNonQuery()
                r.Dispose()

            Catch ex As Exception
                Throw New Exception(ex.Message & GetString(4936) & TableCheckQuery, ex)
            End Try

            TableCheckQuery = ""

            Stage = 10
            ' FieldDeclaration is built from a stored prefix and the record ID name, with one
            ' stored piece replaced by another. It is reused by all six commands below.
            FieldDeclaration = GetString(18040) & TableRecordIDName.Replace(GetString(3904), GetString(13870))

            TableCheckQuery = TableCheckQuery & GetString(18052) & FieldDeclaration & GetString(18094)
            TableCheckQuery = TableCheckQuery & GetString(16504)

            TableCheckQuery = TableCheckQuery & GetString(18104) & TableName.Replace(GetString(16320), "") & GetString(18152)

            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            ' Each command runs on its own, so an earlier one has already taken effect if a later
            ' one fails. The last three share the same suffix and differ only in their prefix.
            TableCheckQuery = TableCheckQuery & GetString(18164) & FieldDeclaration & GetString(18230)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            TableCheckQuery = TableCheckQuery & GetString(18276) & FieldDeclaration & GetString(18340)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            TableCheckQuery = TableCheckQuery & GetString(18380) & FieldDeclaration & GetString(18340)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            TableCheckQuery = TableCheckQuery & GetString(18444) & FieldDeclaration & GetString(18340)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

            TableCheckQuery = TableCheckQuery & GetString(18508) & FieldDeclaration & GetString(18340)
            r = New SqlClient.SqlCommand(TableCheckQuery, Connection)
            r.ExecuteNonQuery()
            r.Dispose()
            TableCheckQuery = ""

        Catch ex As Exception
            ' The message combines the stage number and the inner message, and the original
            ' exception is kept as the InnerException.
            Throw New Exception(GetString(18572) & CStr(Stage) & GetString(18604) & ex.Message, ex)
        Finally
            ' Close runs in the Finally, so the connection is released whether the stages succeed
            ' or fail.
            Connection.Close()
        End Try

    End Sub

#End Region

End Module
End Namespace
