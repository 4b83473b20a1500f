' Registers phone templates with the framework and writes the database rows behind a new include
' entry for a contact, company, group or opportunity record kind. AddPhoneTemplate trims or
' rejects a name by its trailing marker, then registers it while the framework database is locked.
' WriteTemplateRecords reads the existing names once and picks the first free index counting up
' from 1. It then runs a numbered sequence of SQL statements on one non-pooled connection, which
' its Finally closes. The chosen names and one generated Guid feed the later statements, so the
' steps depend on running in order.
Option Strict Off
Imports System.Data.SqlClient
Imports Act.Framework.Database
Imports Act.Framework
Imports Act.Shared.Collections
Namespace ActivityScheduling
    Partial Module ActivityHelpers

        ''' <summary>
        ''' Returns the text with one trailing marker removed, or an empty string for the other
        ''' marker, which then registers no template. Otherwise it registers the text as a phone
        ''' template for the record kind of context.
        ''' </summary>
        Public Function AddPhoneTemplate(ByVal templateName As Object, ByVal context As ProcessContext) As String

            Dim recType As RecordType
            Dim template As PhoneTemplate

            ' The record kind comes from context alone, so it is resolved before the name is
            ' inspected or trimmed.
            recType = GetRecordType(context)

            Try

                ' Compares the last six characters, for example "Follow up 11380" (length 15) is
                ' read from position 10 for six characters. Text shorter than six characters, or
                ' no text at all, makes Mid raise on a start below 1, and the Catch keeps the name
                ' unchanged.
                If (Mid(templateName, Len(templateName) - 5, 6) = " 11380") Then
                    ' Keeps the first Len - 5 characters, which still include the separating
                    ' space, and Trim then drops it, so "Follow up 11380" becomes "Follow up".
                    templateName = Trim(Mid(templateName, 1, Len(templateName) - 5))
                End If

            Catch ex As Exception

            End Try

            Try

                ' Same pattern with an eleven-character marker. Text shorter than eleven
                ' characters raises inside Mid and falls through to registration.
                If (Mid(templateName, Len(templateName) - 10, 11) = " 1111111380") Then
                    ' Returns before any template is built, so the database is neither locked nor
                    ' changed for this marker.
                    Return ""
                End If

            Catch ex As Exception

            End Try

            ' The Object argument is converted only here, after any trimming, so the template
            ' receives the shortened name.
            template = New PhoneTemplate(CStr(templateName), recType)

            ' Registration happens only while the framework database is locked with this reason
            ' code.
            CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

            Try
                ' Any failure from Add is swallowed, so a duplicate or rejected template still
                ' returns its name to the caller.
                CurrentFramework.Templates.Add(template)
            Catch ex As Exception

            End Try

            ' Because the Catch above absorbs every exception from Add, this unlock is reached
            ' whenever the lock call itself succeeded.
            CurrentFramework.Database.UnlockDatabase()

            Return CStr(templateName)
        End Function

        ''' <summary>
        ''' Finds an unused include index for the record kind of context, then writes the related
        ''' rows in numbered steps. Any failure is rethrown with the step it happened in.
        ''' </summary>
        Private Sub WriteTemplateRecords(ByVal context As ProcessContext)

            Dim conn As SqlConnection
            Dim includeName As String
            Dim fieldName As String
            Dim existingNames As String()
            Dim found As Boolean
            Dim generatedId As Guid
            Dim kindCode As String
            Dim comboListName As String
            Dim category As String
            Dim stepNumber As Integer

            ' The connection comes from the helper outside the pool and is closed by the Finally
            ' at the end.
            conn = ConnectionHelper.DbPoolAccess.GetTemporaryNonPooledConnection(CurrentFramework.ConnectionString, 30)
            ' Every statement below runs against CurrentFramework.DatabaseName, not against the database the
            ' connection string opens by default.
            conn.ChangeDatabase(CurrentFramework.DatabaseName)
            Dim command As SqlCommand = Nothing
            includeName = ""
            fieldName = ""
            Dim sql As String = ""
            ' The existing names are read once, and every candidate index is checked against this
            ' snapshot only, not against the database again.
            existingNames = DataAccess.SqlScripts.FetchFirstColumnWithOptions(conn, False)
            Dim i As Integer = 0
            ' found starts True so that the While body runs at least once.
            found = True
            ' One Guid per call ties together the rows written in steps 3, 4 and 8 and the lookup
            ' built before step 9's statement.
            generatedId = Guid.NewGuid()
            kindCode = ""
            comboListName = ""
            category = ""
            ' stepNumber records progress for the error message raised by the outer handler.
            stepNumber = 0

            Try

                stepNumber = 1
                Dim include_Index As Integer
                Dim listKey As String

                Select Case context

                    Case ProcessContext.Contact
                        stepNumber = 1

                        While (found)

                            include_Index = 1

                            ' Tries indexes 1 to 999 in order and stops at the first one whose
                            ' candidate name is missing from the snapshot.
                            Do
                                found = False

                                ' A linear scan of the snapshot, which must be a non-null array
                                ' for Length to be read.
                                For i = 0 To existingNames.Length - 1
                                    If (existingNames(i) = "IncludeAvailable" & include_Index) Then
                                        found = True
                                        Exit For
                                    End If
                                Next

                                If (found = False) Then
                                    ' Now.Ticks has far more than ten digits, so the format
                                    ' pattern only pads shorter values and the suffix is the full
                                    ' tick count, for example index 3 gives "IncludeName3_"
                                    ' followed by the ticks.
                                    includeName = "IncludeName" & include_Index & "_" & Now.Ticks.ToString("0000000000")
                                    fieldName = ""
                                    ' Each record kind branch stores a different kind code, 0
                                    ' here, later bound as a parameter in step 3.
                                    kindCode = CStr(0)
                                    comboListName = "ComboIncludeList" & include_Index
                                    category = ""
                                    ' Exit While leaves both the inner Do loop and the outer While
                                    ' with the names for this index.
                                    Exit While
                                End If

                                include_Index = include_Index + 1
                            Loop While (include_Index <= 999)
                        End While

                    ' Same search as the contact branch, with its own candidate strings and kind
                    ' code 1.
                    Case ProcessContext.Company
                        stepNumber = 1

                        While (found)

                            include_Index = 1

                            Do
                                found = False

                                For i = 0 To existingNames.Length - 1
                                    If (existingNames(i) = "" & include_Index) Then
                                        found = True
                                        Exit For
                                    End If
                                Next

                                If (found = False) Then
                                    includeName = "" & include_Index & "_" & Now.Ticks.ToString("0000000000")
                                    fieldName = ""
                                    kindCode = CStr(1)
                                    comboListName = "" & include_Index
                                    category = ""
                                    Exit While
                                End If

                                include_Index = include_Index + 1
                            Loop While (include_Index <= 999)
                        End While

                    ' Same search again, with kind code 2.
                    Case ProcessContext.Group
                        stepNumber = 1

                        While (found)

                            include_Index = 1

                            Do
                                found = False

                                For i = 0 To existingNames.Length - 1
                                    If (existingNames(i) = "" & include_Index) Then
                                        found = True
                                        Exit For
                                    End If
                                Next

                                If (found = False) Then
                                    includeName = "" & include_Index & "_" & Now.Ticks.ToString("0000000000")
                                    fieldName = ""
                                    kindCode = CStr(2)
                                    comboListName = "" & include_Index
                                    category = ""
                                    Exit While
                                End If

                                include_Index = include_Index + 1
                            Loop While (include_Index <= 999)
                        End While

                    ' Same search again, with kind code 4.
                    Case ProcessContext.Opportunity
                        stepNumber = 1

                        While (found)

                            include_Index = 1

                            Do
                                found = False

                                For i = 0 To existingNames.Length - 1
                                    If (existingNames(i) = "" & include_Index) Then
                                        found = True
                                        Exit For
                                    End If
                                Next

                                If (found = False) Then
                                    includeName = "" & include_Index & "_" & Now.Ticks.ToString("0000000000")
                                    fieldName = ""
                                    kindCode = CStr(4)
                                    comboListName = "" & include_Index
                                    category = ""
                                    Exit While
                                End If

                                include_Index = include_Index + 1
                            Loop While (include_Index <= 999)
                        End While

                End Select

                stepNumber = 2

                ' Step 2 builds its statement text directly from the chosen names rather than from
                ' parameters.
                sql = "" & includeName & "" & includeName & "" & fieldName & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                stepNumber = 3

                sql = ""

                command = New SqlCommand(sql, conn)
                ' Step 3 binds the generated Guid, the kind code, both chosen names, the current
                ' user name and a tick count as parameters.
                command.Parameters.Add(New SqlParameter("@GeneratedID", generatedId))
                command.Parameters.Add(New SqlParameter("@UnqualifiedName", kindCode))
                command.Parameters.Add(New SqlParameter("@DisplayType", includeName))
                command.Parameters.Add(New SqlParameter("@ForceDisplay", comboListName))
                command.Parameters.Add(New SqlParameter("@FrameworkAction", CurrentFramework.CurrentUser.UserName))
                ' Now is read again here, so this tick count can differ from the one in
                ' includeName's suffix.
                command.Parameters.Add(New SqlParameter("@DBEventsTrapped", Now.Ticks))
                command.Parameters.Add(New SqlParameter("@DBActionMask", 1))
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                stepNumber = 4

                sql = ""

                command = New SqlCommand(sql, conn)
                command.Parameters.Add(New SqlParameter("@GeneratedID", generatedId))
                ' Step 4 writes against the same generated Guid, binding the category value.
                command.Parameters.Add(New SqlParameter("", category))
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                stepNumber = 5

                ' Step 5 splices includeName and fieldName into the statement text.
                sql = "" & includeName & "" & includeName & "_" & fieldName & "" & fieldName & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                stepNumber = 6

                sql = "" & includeName & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                ' Steps 7 and 8 have their own Try, so any failure there is swallowed and
                ' execution continues with step 9.
                Try

                    stepNumber = 7

                    sql = ""

                    command = New SqlCommand(sql, conn)
                    ' CInt turns a Nothing scalar into 0, which skips step 8.
                    Dim count As Integer = CInt(command.ExecuteScalar())
                    command.Dispose()

                    sql = ""

                    stepNumber = 8

                    ' The step 8 statement runs only when the count from step 7 is positive.
                    If (count > 0) Then

                        stepNumber = 8

                        sql = ""

                        command = New SqlCommand(sql, conn)
                        command.Parameters.Add(New SqlParameter("@GeneratedID", generatedId))
                        command.ExecuteNonQuery()
                        command.Dispose()

                        sql = ""

                    End If

                Catch ex As Exception

                End Try

                stepNumber = 9

                sql = ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                ' This command is keyed by the generated Guid, and its scalar result is spliced
                ' into the statement text on the later line that calls ExecuteScalar.
                command = New SqlCommand("" & fieldName & "" & generatedId.ToString() & "", conn)

                sql = sql & "" & Replace(includeName, "", "") & ""
                sql = sql & "" & Replace(includeName, "", "") & ""
                sql = sql & ""
                sql = sql & "" & comboListName & "" & fieldName & ""
                sql = sql & ""
                sql = sql & ""
                sql = sql & ""
                sql = sql & ""
                ' If the lookup returns Nothing, ToString raises, and the outer handler reports
                ' the failure as step 9.
                sql = sql & "" & command.ExecuteScalar().ToString() & "" & Replace(includeName, "", "") & ""
                sql = sql & ""
                sql = sql & "" & includeName & "" & fieldName & "" & comboListName & "" & fieldName & "" & includeName & ""

                If (category = "") Then
                    sql = sql & "" & includeName & "" & fieldName & ""
                ElseIf (category = "") Then
                    sql = sql & "" & includeName & "" & fieldName & ""
                ElseIf (category = "") Then
                    sql = sql & "" & includeName & "" & fieldName & ""
                ElseIf (category = "") Then
                    sql = sql & "" & includeName & "" & fieldName & ""
                End If

                sql = sql & ""
                sql = sql & ""

                ' A failure of the assembled statement is rethrown with the full SQL text
                ' appended, then wrapped again by the outer handler with the step number.
                Try

                    command = New SqlCommand(sql, conn)
                    command.ExecuteNonQuery()
                    command.Dispose()

                Catch ex As Exception
                    Throw New Exception(ex.Message & "" & sql, ex)
                End Try

                sql = ""

                stepNumber = 10

                ' listKey is derived from comboListName once and reused by the six statements that
                ' follow.
                listKey = "" & Replace(comboListName, "", "_")

                ' Each of the following statements runs on its own command and is disposed after
                ' it executes.
                sql = sql & "" & listKey & ""
                sql = sql & ""
                sql = sql & "" & Replace(includeName, "", "") & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                sql = sql & "" & listKey & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                sql = sql & "" & listKey & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                sql = sql & "" & listKey & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                sql = sql & "" & listKey & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

                sql = sql & "" & listKey & ""

                command = New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
                command.Dispose()

                sql = ""

            Catch ex As Exception
                ' The new message puts the last step number reached before the original message,
                ' and the original exception is kept as the inner exception. For example, a
                ' failure in step 5's statement reports 5.
                Throw New Exception("" & CStr(stepNumber) & "" & ex.Message, ex)
            Finally
                ' Closing here covers both success and any rethrown failure raised after the Try
                ' was entered.
                conn.Close()
            End Try
        End Sub
    End Module
End Namespace
