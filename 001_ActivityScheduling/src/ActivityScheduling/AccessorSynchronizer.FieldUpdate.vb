Imports System.Media
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports Act.Framework.Addresses
Imports Act.Framework.ApplicationIfc
Imports Act.Framework.CompanyNames
Imports Act.Framework.CommonTypes
Imports Act.Framework.CustomFields
Imports Act.Framework.Commands
Imports Act.Framework
Imports Act.Framework.Opportunities
Imports Act.Framework.Permissions
Imports Act.Framework.Portability
Imports Act.Framework.Projects
Imports Act.Framework.SystemObjects
Imports Act.Framework.Tables
Imports Act.Shared
Imports Act.Framework.Relations
Imports Act.Framework.Filters
Imports Act.Framework.Retrieval
Imports Act.Framework.Exporting
Imports Act.Framework.Importing
Imports Act.Framework.SystemAdministration
Imports System.Net.Mail
Imports Act.Framework.Containment
Imports Act.Integration
Imports Microsoft.Win32
Imports System.Web.UI.Design
Imports Act.Framework.EventPlanning
Imports Act.Framework.MutableEntities
Imports Act.Framework.Contacts
Imports Act.Framework.Users
Imports Act.Framework.LinkedWindows
Imports Act.Framework.History
Imports Act.Framework.Notes
Imports System.Text.RegularExpressions
Imports Act.Framework.Groups
Imports Act.Framework.Analysis
Imports PRIRALIN

Namespace ActivityScheduling
Partial Module AccessorSynchronizer

#Region "Set fields"
    ''' <summary>
    ''' Writes value s into field o of record e. It first resolves a field descriptor through
    ''' GetBuaField with several fallbacks. It then dispatches on the lower-cased field name to
    ''' special handlers: user assignment, two direct SQL updates, name-part rebuilding, name append
    ''' and prepend, and opportunity process and stage. Any other field is written through
    ''' UpdateRecordField according to the record's type. Failures are rethrown with the step
    ''' description unless suppressErrors is set.
    ''' </summary>
    Public Sub ApplyFieldUpdate(ByVal e As Object, ByVal o As Object, ByVal s As Object, Optional ByVal dayFirstMonthSecond As Boolean = False, Optional ByVal suppressErrors As Boolean = False, Optional ByVal throwOnError As Boolean = False)

        ' The current step description is copied into the rethrown exception message, so it is
        ' updated before each risky stage.
        Dim source As String = ""

        Try

            source = GetString(18968)
            ' DirectCast requires o to be a String or Nothing; any other type throws and reaches
            ' the outer handler.
            Dim fieldname As String = DirectCast(o, String)
            ' The lower-cased runtime type name of the record selects both the descriptor lookup
            ' and the final Select Case.
            Dim fieldtype As String = LCase(e.GetType.Name)

            ' The first lookup passes both flags as False. The alias and last-resort lookups below
            ' run only when it finds nothing.
            Dim fd As Object = GetBuaField(fieldname, fieldtype, False, False)

            If fd Is Nothing Then
                ' The field name is compared upper-cased. Each alias maps to another name and
                ' retries with the third flag True, and only the first matching alias is tried.
                If UCase(fieldname) = GetString(19018) Then
                    fieldname = GetString(19028)
                    fd = GetBuaField(fieldname, fieldtype, True, False)
                ElseIf UCase(fieldname) = GetString(19048) Then
                    fieldname = GetString(3822)
                    fd = GetBuaField(fieldname, fieldtype, True, False)
                ElseIf UCase(fieldname) = GetString(19068) Then
                    fieldname = GetString(19094)
                    fd = GetBuaField(fieldname, fieldtype, True, False)
                End If
            End If

            If fd Is Nothing Then
                ' The last resort sets the fourth flag instead. fd can still be Nothing here, and
                ' the type branches below retry on their own.
                fd = GetBuaField(fieldname, fieldtype, False, True)
            End If


            ' The descriptor lookups above run even for a blank field name; a blank name then ends
            ' the call without writing anything.
            If Trim(o) = "" Then
                Exit Sub
            End If

            source = GetString(19110) & CStr(o)
            If LCase(o) = GetString(19196) Then
                ' The user is found by the value's text and assigned directly; no descriptor is
                ' used and nothing else runs for this field.
                AssignUserToEntity(e, FindUser(GetUserManager(CurrentFramework), CStr(s)))
                Exit Sub
            End If

            Dim conn As SqlClient.SqlConnection
            ' One of four update statements is chosen by the record's exact runtime type name;
            ' other types open the connection but run no command. CDate parses s with the current
            ' culture. The invariant formats then give an eight-digit year-month-day and a 24-hour
            ' time, whatever the machine settings.
            If LCase(o) = GetString(19228) Then

                conn = New SqlClient.SqlConnection(GetConnectionString())
                ' Using disposes the connection even when a command throws, and the exception
                ' still reaches the outer handler.
                Using conn
                conn.Open()

                ' The database is switched to the framework's own before any command runs on this
                ' connection.
                conn.ChangeDatabase(GetDatabaseName(CurrentFramework))

                Dim tab As String = e.GetType.ToString
                If tab = GetType(Act.Framework.Contacts.Contact).ToString Then
                    Dim command As New SqlClient.SqlCommand(GetString(19254) & CDate(s).ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & GetString(3904) & CDate(s).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & GetString(19332) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                    command.ExecuteNonQuery()
                    command.Dispose()

                ElseIf tab = GetType(Act.Framework.Groups.Group).ToString Then
                    Dim command As New SqlClient.SqlCommand(GetString(19386) & CDate(s).ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & GetString(3904) & CDate(s).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & GetString(19460) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                    command.ExecuteNonQuery()
                    command.Dispose()

                ElseIf tab = GetType(Act.Framework.Companies.Company).ToString Then
                    Dim command As New SqlClient.SqlCommand(GetString(19502) & CDate(s).ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & GetString(3904) & CDate(s).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & GetString(19580) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                    command.ExecuteNonQuery()
                    command.Dispose()

                ElseIf tab = GetType(Act.Framework.Opportunities.Opportunity).ToString Then
                    Dim command As New SqlClient.SqlCommand(GetString(19626) & CDate(s).ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & GetString(3904) & CDate(s).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & GetString(19712) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                    command.ExecuteNonQuery()
                    command.Dispose()
                End If

                conn.Close()
                End Using

            ElseIf LCase(o) = GetString(19766) Then

                conn = New SqlClient.SqlConnection(GetConnectionString())
                Using conn
                conn.Open()

                conn.ChangeDatabase(GetDatabaseName(CurrentFramework))

                ' The value is passed through Replace before being embedded in the lookup. Only
                ' the first returned row is used, and an empty result updates nothing.
                Dim dt As DataTable = Global.Reporting.DiagnosticReport.FillDataTable(conn, GetString(19798) & Replace(Convert.ToString(s), GetString(5546), GetString(13430)) & GetString(19892))

                If dt.Rows.Count > 0 Then
                    Dim tab As String = e.GetType.ToString
                    If tab = GetType(Act.Framework.Contacts.Contact).ToString Then
                        ' The looked-up column value is upper-cased before it is written against
                        ' the record's identifier property.
                        Dim command As New SqlClient.SqlCommand(GetString(19900) & UCase(dt.Rows(0)(GetString(19982)).ToString) & GetString(19332) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                        command.ExecuteNonQuery()
                        command.Dispose()

                    ElseIf tab = GetType(Act.Framework.Groups.Group).ToString Then
                        Dim command As New SqlClient.SqlCommand(GetString(20006) & UCase(dt.Rows(0)(GetString(19982)).ToString) & GetString(19460) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                        command.ExecuteNonQuery()
                        command.Dispose()

                    ElseIf tab = GetType(Act.Framework.Companies.Company).ToString Then
                        Dim command As New SqlClient.SqlCommand(GetString(20084) & UCase(dt.Rows(0)(GetString(19982)).ToString) & GetString(19580) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                        command.ExecuteNonQuery()
                        command.Dispose()

                    ElseIf tab = GetType(Act.Framework.Opportunities.Opportunity).ToString Then
                        Dim command As New SqlClient.SqlCommand(GetString(20166) & UCase(dt.Rows(0)(GetString(19982)).ToString) & GetString(19712) & CallByName(e, GetString(19378), CallType.Get).ToString & GetString(5546), conn)
                        command.ExecuteNonQuery()
                        command.Dispose()
                    End If
                End If

                conn.Close()
                End Using

            ElseIf LCase(o) = GetString(20256) Then
                ' CType to Contact throws for any other record type, so this handler and the two
                ' that follow only work on contacts.
                Dim itm As Contact = CType(e, Contact)

                Dim str As String = Convert.ToString(CallByName(e, GetString(20280), CallType.Get))
                Dim middlename As String = Convert.ToString(CallByName(e, GetString(20302), CallType.Get))
                Dim surname As String = ""
                Dim name As String = Convert.ToString(CallByName(e, GetString(20322), CallType.Get))

                Dim title As String = ""
                Dim middle As String = ""

                Dim pos As Integer

                If Len(str) > 0 Then
                    Try

                        ' pos is the last character of the first case-insensitive match of str.
                        ' For name "X AB CD" and str "AB", InStr gives 3 and pos 5. The title
                        ' becomes "X" and the rest becomes " CD". If str is absent, InStr is 0 and
                        ' pos equals Len(str).
                        pos = InStr(name, str, CompareMethod.Text) + Len(str)
                        Try
                            title = Trim(Replace(Trim(Mid(name, 1, pos)), str, ""))
                        Catch ex As Exception
                        End Try
                        name = Mid(name, pos + 1, Len(name))
                    Catch ex As Exception
                    End Try

                    ' Replace is case-sensitive here, so only exact-case copies of str left in the
                    ' remainder are removed.
                    name = Replace(name, str, "")

                End If

                If Len(middlename) > 0 Then
                    Try
                        ' middle takes up to Len(middlename) characters just after the match, and
                        ' name is cut before it. If middlename is absent, InStr returns 0 and the
                        ' Mid length of -1 throws, so name is left unchanged by this line.
                        middle = Trim(Mid(name, InStr(name, middlename, CompareMethod.Text) + Len(middlename) + 1, Len(middlename)))
                        name = Mid(name, 1, InStr(name, middlename, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try

                    name = Replace(name, middlename, "")
                End If

                surname = Trim(name)
                Try

                    ' This strips a leading copy of str compared case-insensitively; when str is
                    ' empty the zero-length comparison leaves surname unchanged.
                    If UCase(Mid(surname, 1, Len(str))) = UCase(str) Then
                        surname = Mid(surname, Len(str) + 1, Len(surname))
                    End If

                Catch ex As Exception
                End Try

                surname = Trim(surname)

                Try

                    ' This strips a trailing copy of middlename. For surname "CD EF" and
                    ' middlename "EF", the start is 5-2+1=4, Mid gives "EF" and surname becomes
                    ' "CD". When surname is shorter, the start drops below 1, Mid throws and
                    ' nothing is stripped.
                    If UCase(Mid(Trim(surname), Len(Trim(surname)) - Len(Trim(middlename)) + 1, Len(Trim(middlename)))) = UCase(Trim(middlename)) Then
                        surname = Mid(Trim(surname), 1, Len(Trim(surname)) - Len(Trim(middlename)))
                    End If

                Catch ex As Exception
                End Try

                surname = Trim(surname)

                Try
                    ' The parts are joined in the order title, new value, surname, middlename,
                    ' middle. The same replacement is applied four times so occurrences formed by
                    ' an earlier pass are also replaced.
                    Dim result As String = Replace(Replace(Replace(Replace(Trim(Trim(title) & GetString(3904) & Trim(Convert.ToString(s)) & GetString(3904) & Trim(surname) & GetString(3904) & Trim(middlename) & GetString(3904) & Trim(middle)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904))

                    ' The full name is set before the parts are updated from it. A failure in
                    ' either is swallowed and never reaches the outer handler.
                    SetFullName(itm, result)

                    UpdateNameParts(GetNameParts(itm), result, Trim(Convert.ToString(s)), Trim(surname), Trim(middlename))
                Catch ex As Exception
                End Try

            ElseIf LCase(o) = GetString(20350) Or LCase(o) = GetString(20372) Then
                ' These two field names share one handler. It reads the same three properties but
                ' treats the second as surname, and the new value goes between the middle part and
                ' firstname.
                Dim itm As Contact = CType(e, Contact)

                Dim str As String = Trim(Convert.ToString(CallByName(e, GetString(20280), CallType.Get)))
                Dim surname As String = Trim(Convert.ToString(CallByName(e, GetString(20302), CallType.Get)))
                Dim middlename As String = ""
                Dim name As String = Trim(Convert.ToString(CallByName(e, GetString(20322), CallType.Get)))

                Dim title As String = ""
                Dim firstname As String = ""

                Dim pos As Integer

                If Len(str) > 0 Then
                    Try

                        pos = InStr(name, str, CompareMethod.Text) + Len(str)
                        Try
                            title = Trim(Replace(Trim(Mid(name, 1, pos)), str, ""))
                        Catch ex As Exception
                        End Try
                        name = Mid(name, pos + 1, Len(name))
                    Catch ex As Exception
                    End Try

                    name = Replace(name, str, "")

                End If

                If Len(surname) > 0 Then
                    Try
                        ' As in the first name handler, firstname takes up to Len(surname)
                        ' characters after the surname match; an absent surname makes the next Mid
                        ' throw and leaves name as is.
                        firstname = Trim(Mid(name, InStr(name, surname, CompareMethod.Text) + Len(surname) + 1, Len(surname)))
                        name = Mid(name, 1, InStr(name, surname, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try

                    name = Replace(name, surname, "")
                End If

                middlename = Trim(name)
                Try

                    If UCase(Mid(middlename, 1, Len(str))) = UCase(str) Then
                        middlename = Mid(middlename, Len(str) + 1, Len(middlename))
                    End If

                Catch ex As Exception
                End Try

                middlename = Trim(middlename)

                Try

                    ' A trailing copy of surname is removed from the middle part, with the same
                    ' Mid arithmetic and the same failure-on-short-text behaviour as the first
                    ' handler.
                    If UCase(Mid(Trim(middlename), Len(Trim(middlename)) - Len(Trim(surname)) + 1, Len(Trim(surname)))) = UCase(Trim(surname)) Then
                        middlename = Mid(Trim(middlename), 1, Len(Trim(middlename)) - Len(Trim(surname)))
                    End If

                Catch ex As Exception
                End Try

                middlename = Trim(middlename)

                Try
                    ' The parts are joined as title, str, middlename, new value, firstname, with
                    ' the same four replacement passes as the first handler.
                    Dim result As String = Replace(Replace(Replace(Replace(Trim(Trim(title) & GetString(3904) & Trim(str) & GetString(3904) & Trim(middlename) & GetString(3904) & Trim(Convert.ToString(s)) & GetString(3904) & Trim(firstname)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904))

                    SetFullName(itm, result)

                    UpdateNameParts(GetNameParts(itm), result, Trim(str), Trim(middlename), Trim(Convert.ToString(s)))
                Catch ex As Exception
                End Try

            ElseIf LCase(o) = GetString(20390) Then
                Dim itm As Contact = CType(e, Contact)

                Dim str As String = Trim(Convert.ToString(CallByName(e, GetString(20280), CallType.Get)))
                Dim surname As String = Trim(Convert.ToString(CallByName(e, GetString(20302), CallType.Get)))
                Dim middlename As String = ""
                Dim name As String = Trim(Convert.ToString(CallByName(e, GetString(20322), CallType.Get)))

                Dim title As String = ""
                Dim firstname As String = ""

                Dim pos As Integer

                If Len(str) > 0 Then
                    Try

                        pos = InStr(name, str, CompareMethod.Text) + Len(str)
                        Try
                            title = Trim(Replace(Trim(Mid(name, 1, pos)), str, ""))
                        Catch ex As Exception
                        End Try

                        name = Mid(name, pos + 1, Len(name))
                    Catch ex As Exception
                    End Try

                    name = Replace(name, str, "")

                End If

                If Len(surname) > 0 Then
                    Try
                        firstname = Trim(Mid(name, InStr(name, surname, CompareMethod.Text) + Len(surname) + 1, Len(surname)))
                        name = Mid(name, 1, InStr(name, surname, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try

                    name = Replace(name, surname, "")
                End If

                ' Unlike the other name handlers, the middle part is read from a property of the
                ' value s itself; this throws if s lacks it, and the outer handler catches that.
                middlename = Convert.ToString(CallByName(s, GetString(20416), CallType.Get))

                Try
                    Dim result As String = Replace(Replace(Replace(Replace(Trim(Trim(title) & GetString(3904) & Trim(str) & GetString(3904) & Trim(middlename) & GetString(3904) & Trim(Convert.ToString(s)) & GetString(3904) & Trim(firstname)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904)), GetString(20342), GetString(3904))

                    SetFullName(itm, result)

                    UpdateNameParts(GetNameParts(itm), result, Trim(str), Trim(middlename), Trim(Convert.ToString(s)))
                Catch ex As Exception
                End Try

            ElseIf LCase(o) = GetString(154) Then
                ' The three single-property cases replace, append or prepend the value. Append and
                ' prepend join it with the same separator, and a Nothing current value converts to
                ' an empty string.
                CallByName(e, GetString(20322), CallType.Set, Convert.ToString(s))
            ElseIf LCase(o) = GetString(20428) Then
                CallByName(e, GetString(20322), CallType.Set, Convert.ToString(CallByName(e, GetString(20322), CallType.Get)) & GetString(3904) & Convert.ToString(s))
            ElseIf LCase(o) = GetString(20454) Then
                CallByName(e, GetString(20322), CallType.Set, Convert.ToString(s) & GetString(3904) & Convert.ToString(CallByName(e, GetString(20322), CallType.Get)))

            ElseIf LCase(o) = GetString(20480) And e.GetType.ToString.Contains(GetString(20498)) Then

                ' Ws stays Nothing when no process name matches, and it is still passed on below.
                Dim Ws As Act.Framework.Opportunities.Stage = Nothing

                ' GetProcesses is called again on every iteration and comparison. The first
                ' process whose upper-cased name matches the value supplies its first stage.
                For n As Integer = 0 To GetProcesses(GetOpportunityManager(CurrentFramework)).Length - 1
                    If UCase(GetProcessName(GetProcesses(GetOpportunityManager(CurrentFramework))(n))) = UCase(Convert.ToString(s)) Then

                        Ws = CType(GetProcessStages(GetProcesses(GetOpportunityManager(CurrentFramework))(n))(0), Act.Framework.Opportunities.Stage)
                        Exit For
                    End If
                Next

                ' The framework version string must parse as a System.Version. Major 12 and above
                ' uses the one-argument method; older versions use a different method that also
                ' takes the current user.
                If New System.Version(GetFrameworkVersion(CurrentFramework)).Major >= 12 Then
                    CallByName(e, GetString(8872), CallType.Method, Ws)
                Else
                    CallByName(e, GetString(20522), CallType.Method, Ws, GetCurrentUser(CurrentFramework))
                End If

            ElseIf LCase(o) = GetString(20562) And e.GetType.ToString.Contains(GetString(20498)) Then

                Dim Ws As Act.Framework.Opportunities.Stage = Nothing
                Dim str As String = ""
                Try
                    ' The process name comes from a property of the record. If that is blank or
                    ' throws, it comes from a chain of three properties starting at the stage
                    ' property.
                    str = CStr(CallByName(e, GetString(20576), CallType.Get))
                Catch ex As Exception
                End Try
                If Len(Trim(str)) = 0 Then
                    Try
                        str = CStr(CallByName(CallByName(CallByName(e, GetString(8872), CallType.Get), GetString(20602), CallType.Get), GetString(2032), CallType.Get))
                    Catch ex As Exception
                    End Try
                End If

                For n As Integer = 0 To GetProcesses(GetOpportunityManager(CurrentFramework)).Length - 1
                    If UCase(GetProcessName(GetProcesses(GetOpportunityManager(CurrentFramework))(n))) = UCase(str) Then

                        ' Exit For only leaves the stage loop, so the process loop keeps going. If
                        ' several processes share the name, a stage from the last one that
                        ' contains a match wins.
                        For n1 As Integer = 0 To GetProcessStages(GetProcesses(GetOpportunityManager(CurrentFramework))(n)).Length - 1

                            If UCase(GetStageName(GetProcessStages(GetProcesses(GetOpportunityManager(CurrentFramework))(n))(n1))) = UCase(Convert.ToString(s)) Then

                                Ws = CType(GetProcessStages(GetProcesses(GetOpportunityManager(CurrentFramework))(n))(n1), Act.Framework.Opportunities.Stage)
                                Exit For
                            End If
                        Next

                    End If
                Next

                If New System.Version(GetFrameworkVersion(CurrentFramework)).Major >= 12 Then
                    CallByName(e, GetString(8872), CallType.Method, Ws)
                Else
                    CallByName(e, GetString(20522), CallType.Method, Ws, GetCurrentUser(CurrentFramework))
                End If

            Else

                source = GetString(20620)
                ' DBNull is turned into an empty string so the generic writers never receive
                ' DBNull.
                If TypeOf s Is DBNull Then
                    s = ""
                End If

                source = GetString(20668) & fieldname & GetString(20744)

                Try

                    ' A descriptor property that matches triggers a Yes/No prompt, and No aborts
                    ' without writing. The Try means a Nothing descriptor skips the prompt instead
                    ' of failing.
                    If CallByName(fd, GetString(3228), CallType.Get).ToString = GetString(20752) And LCase(fieldname) <> GetString(19766) Then

                        If MsgBox(fieldname & GetString(20784), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Exit Sub
                        End If

                    End If
                Catch ex As Exception
                End Try

                source = GetString(20914)

                ' Each listed type casts fd to its own descriptor class; a descriptor of a
                ' different class makes CType throw into the outer handler. A Nothing descriptor
                ' is looked up again with both flags True before writing.
                Select Case fieldtype

                    Case GetString(154)
                        Dim con As Act.Framework.Contacts.ContactFieldDescriptor = CType(fd, Act.Framework.Contacts.ContactFieldDescriptor)
                        If con Is Nothing Then
                            con = CType(GetBuaField(fieldname, fieldtype, True, True), Act.Framework.Contacts.ContactFieldDescriptor)
                        End If
                        UpdateRecordField(e, con, s, throwOnError)

                    Case GetString(172)
                        'company

                        Dim cf As Act.Framework.Companies.CompanyFieldDescriptor = CType(fd, Act.Framework.Companies.CompanyFieldDescriptor)
                        If cf Is Nothing Then
                            cf = CType(GetBuaField(fieldname, fieldtype, True, True), Act.Framework.Companies.CompanyFieldDescriptor)
                        End If
                        UpdateRecordField(e, cf, s, throwOnError)

                    Case GetString(190)
                        'Group 

                        Dim gf As Act.Framework.Groups.GroupFieldDescriptor = CType(fd, Act.Framework.Groups.GroupFieldDescriptor)
                        If gf Is Nothing Then
                            gf = CType(GetBuaField(fieldname, fieldtype, True, True), Act.Framework.Groups.GroupFieldDescriptor)
                        End If
                        UpdateRecordField(e, gf, s, throwOnError)

                    Case GetString(18652)
                        'Note

                        Dim note As Act.Framework.Notes.NoteFieldDescriptor = CType(fd, Act.Framework.Notes.NoteFieldDescriptor)
                        If note Is Nothing Then
                            note = CType(GetBuaField(fieldname, fieldtype, True, True), Act.Framework.Notes.NoteFieldDescriptor)
                        End If
                        UpdateRecordField(e, note, s, throwOnError)

                    Case GetString(18634)
                        'History
                        Dim history As Act.Framework.Histories.HistoryFieldDescriptor = CType(fd, Act.Framework.Histories.HistoryFieldDescriptor)
                        If history Is Nothing Then
                            history = CType(GetBuaField(fieldname, fieldtype, True, True), Act.Framework.Histories.HistoryFieldDescriptor)
                        End If
                        UpdateRecordField(e, history, s, throwOnError)

                    Case GetString(12670)
                        'All entities
                        Dim note As Act.Framework.MutableEntities.MutableEntityFieldDescriptor = CType(fd, Act.Framework.MutableEntities.MutableEntityFieldDescriptor)
                        If note Is Nothing Then
                            note = CType(GetBuaField(fieldname, fieldtype, True, True), Act.Framework.MutableEntities.MutableEntityFieldDescriptor)
                        End If
                        UpdateRecordField(e, note, s, throwOnError)

                    ' For these two types, up to three more lookups with different argument pairs
                    ' are tried in order. Each is in its own Try and the first non-Nothing result
                    ' is kept, so fd2 can still be Nothing when written.
                    Case GetString(18664), GetString(18682)

                        Dim fd2 As Object = Nothing

                        Try
                            fd2 = fd
                        Catch ex As Exception
                        End Try

                        Try
                            If fd2 Is Nothing Then
                                fd2 = GetBuaField(o, fieldtype, True, True)
                            End If
                        Catch ex As Exception
                        End Try


                        Try
                            If fd2 Is Nothing Then
                                fd2 = GetBuaField(fieldname, fieldtype, True, True)
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If fd2 Is Nothing Then
                                fd2 = GetBuaField(o, fieldname, True, True)
                            End If
                        Catch ex As Exception
                        End Try

                        UpdateRecordField(e, fd2, s, throwOnError)

                    Case GetString(21030)
                        Dim afd As Act.Framework.Contacts.ContactFieldDescriptor = CType(fd, Act.Framework.Contacts.ContactFieldDescriptor)
                        If afd Is Nothing Then
                            afd = CType(GetBuaField(o, fieldname, True, True), Act.Framework.Contacts.ContactFieldDescriptor)
                        End If
                        UpdateRecordField(e, afd, s, throwOnError)

                    Case Else
                        ' Other types write with the descriptor found at the start, unchanged and
                        ' possibly Nothing.
                        UpdateRecordField(e, fd, s, throwOnError)

                End Select

            End If

        Catch ex As Exception
            If Not suppressErrors Then
                ' The new exception carries the step description, the original message and its
                ' stack trace as text, but not the original as InnerException; suppressErrors
                ' swallows even failures that UpdateRecordField raised because throwOnError was
                ' set.
                Throw New Exception(GetString(21066) & source & GetString(4634) & ex.Message & GetString(4936) & ex.StackTrace)
            End If
        End Try

    End Sub
#End Region


End Module
End Namespace
