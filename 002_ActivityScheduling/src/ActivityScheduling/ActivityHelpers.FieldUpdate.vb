Imports System.Data.SqlClient

Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Framework.Notes
Imports Act.Framework.Histories
Imports Act.Framework.MutableEntities


Namespace ActivityScheduling
Partial Module ActivityHelpers


#Region "WriteFieldValue"
    ''' <summary>
    ''' Writes value v into the field named s on record o. Special names for modification rows,
    ''' group references, the DeletedUser text, stages and substages are handled here and return
    ''' early. Any other name is resolved to a field descriptor and passed to UpdateFieldValue
    ''' together with ThrowOnError.
    ''' </summary>
    Public Sub WriteFieldValue(ByVal o As Object, ByVal s As Object, ByVal v As Object, Optional ByVal IgnoreNullFieldDescriptor As Boolean = False, Optional ByVal SuppressErrors As Boolean = False, Optional ByVal ThrowOnError As Boolean = False)
        Dim sAux As String = ""
        Try
            ' sAux holds the last step reached, and the outer handler puts it into the error
            ' message.
            sAux = "Verifico Serialization por referencia"


            Dim strO As String = s
            ' The lowercased type name after the last dot: for a record of type
            ' "Act.Framework.Contacts.Contact", strCN is "contact".
            Dim strCN As String = o.GetType.ToString.ToLower.Substring(o.GetType.ToString.LastIndexOf(".") + 1)

            'Try with the parameter
            Dim fd As Object = GetFieldDescriptor(strO, strCN, False, False)

            'Try without articles
            If fd Is Nothing Then
                ' When the first lookup fails, a leading "el-", "the" or "lo" is shortened and the
                ' lookup is retried with the third flag True. For example, "el-name" becomes
                ' "e-name" and "thename" becomes "tname".
                If Left(strO, 3) = "el-" Then
                    strO = "e-" & strO.Substring(3)
                    fd = GetFieldDescriptor(strO, strCN, True, False)
                ElseIf Left(strO, 3) = "the" Then
                    strO = "t" & strO.Substring(3)
                    fd = GetFieldDescriptor(strO, strCN, True, False)
                ElseIf Left(strO, 2) = "lo" Then
                    strO = "l" & strO.Substring(2)
                    fd = GetFieldDescriptor(strO, strCN, True, False)
                End If
            End If

            ' The last lookup keeps the possibly shortened strO but sets the fourth flag instead
            ' of the third.
            If fd Is Nothing Then fd = GetFieldDescriptor(strO, strCN, False, True)

            ' A blank s returns here, after the descriptor lookups but before any write.
            If Trim(CStr(s)) = "" Then Exit Sub


            sAux = "El campo secundario es " & s

            If CStr(s) = "Referenced Company" Then
                ' The value goes through XmlNodeToObject before SetReferecedField_Company receives
                ' it.
                SetReferecedField_Company(o, XmlNodeToObject(v))
                Exit Sub
            End If


            Dim ISQLC As SqlConnection

            If CStr(s) = "Modification" Then

                ' Each special SQL branch opens its own connection inside a Using block, so the
                ' connection is disposed even when a command throws. The failure still reaches the
                ' outer handler.
                ISQLC = New SqlConnection(GetConnectionString())
                Using ISQLC
                ISQLC.Open()
                ISQLC.ChangeDatabase(GetDatabaseName(CurrentFramework))


                Dim OT As String = o.GetType.ToString

                ' Only these four record types insert a row. Any other type opens the connection,
                ' closes it and returns without writing.
                If OT = GetType(Act.Framework.Contacts.Contact).ToString Then


                    Dim ISQLCommand As New SqlCommand("insert into actcontactsmodification(contactid,date,time) values(@id,@date,@time)", ISQLC)
                    ' v must convert to Date. A value at 14:05:09 is stored as its date part (time
                    ' at midnight) in @date and as the invariant string "14:05:09" in @time.
                    ISQLCommand.Parameters.AddRange({New SqlParameter("@id", o.ID.ToString), New SqlParameter("@date", CType(v, Date).Date), New SqlParameter("@time", CType(v, Date).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))})
                    ISQLCommand.ExecuteNonQuery()

                ElseIf OT = GetType(Act.Framework.Groups.Group).ToString Then


                    Dim ISQLCommand As New SqlCommand("insert into actgroupsmodification(groupid,date,time) values(@id,@date,@time)", ISQLC)
                    ISQLCommand.Parameters.AddRange({New SqlParameter("@id", o.ID.ToString), New SqlParameter("@date", CType(v, Date).Date), New SqlParameter("@time", CType(v, Date).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))})
                    ISQLCommand.ExecuteNonQuery()

                ElseIf OT = GetType(Act.Framework.Companies.Company).ToString Then


                    Dim ISQLCommand As New SqlCommand("insert into actcompaniesmodification(companyid,date,time) values(@id,@date,@time)", ISQLC)
                    ISQLCommand.Parameters.AddRange({New SqlParameter("@id", o.ID.ToString), New SqlParameter("@date", CType(v, Date).Date), New SqlParameter("@time", CType(v, Date).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))})
                    ISQLCommand.ExecuteNonQuery()

                ElseIf OT = GetType(Act.Framework.Opportunities.Opportunity).ToString Then


                    Dim ISQLCommand As New SqlCommand("insert into actopportunitiesmodification(opportunityid,date,time) values(@id,@date,@time)", ISQLC)
                    ISQLCommand.Parameters.AddRange({New SqlParameter("@id", o.ID.ToString), New SqlParameter("@date", CType(v, Date).Date), New SqlParameter("@time", CType(v, Date).ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))})
                    ISQLCommand.ExecuteNonQuery()

                End If


                ISQLC.Close()
                End Using

                Exit Sub

            ElseIf CStr(s) = "DeleteA" Then

                ISQLC = New SqlConnection(GetConnectionString())
                Using ISQLC
                ISQLC.Open()
                ISQLC.ChangeDatabase(GetDatabaseName(CurrentFramework))

                ' Single quotes in v are doubled before it is placed in the query text, so "a'b"
                ' is sent as 'a''b'.
                Dim dt As DataTable = DataAccess.Utilities.FillTableWithRetry(ISQLC, "select * from actgroups where referencedid='" & Replace(CStr(v), "'", "''") & "'")

                ' Only when some group references v does this branch run an update. Column 6 of
                ' the first row returned becomes the new referencedentitytype for every group that
                ' references o.ID.
                If dt.Rows.Count > 0 Then
                    Dim OT As String = o.GetType.ToString
                    If OT = GetType(Act.Framework.Contacts.Contact).ToString Then
                        Dim ISQLCommand As New SqlCommand("update actgroups set referencedid=null,referencedentitytype='" & Replace(dt.Rows(0)(6).ToString, "'", "''") & "' where referencedid='" & o.ID.ToString & "'", ISQLC)
                        ISQLCommand.ExecuteNonQuery()
                    ElseIf OT = GetType(Act.Framework.Groups.Group).ToString Then
                        Dim ISQLCommand As New SqlCommand("update actgroups set referencedid=null,referencedentitytype='" & Replace(dt.Rows(0)(6).ToString, "'", "''") & "' where referencedid='" & o.ID.ToString & "'", ISQLC)
                        ISQLCommand.ExecuteNonQuery()
                    ElseIf OT = GetType(Act.Framework.Companies.Company).ToString Then
                        Dim ISQLCommand As New SqlCommand("update actgroups set referencedid=null,referencedentitytype='" & Replace(dt.Rows(0)(6).ToString, "'", "''") & "' where referencedid='" & o.ID.ToString & "'", ISQLC)
                        ISQLCommand.ExecuteNonQuery()
                    ElseIf OT = GetType(Act.Framework.Opportunities.Opportunity).ToString Then
                        Dim ISQLCommand As New SqlCommand("update actgroups set referencedid=null,referencedentitytype='" & Replace(dt.Rows(0)(6).ToString, "'", "''") & "' where referencedid='" & o.ID.ToString & "'", ISQLC)
                        ISQLCommand.ExecuteNonQuery()
                    End If
                End If

                ISQLC.Close()
                End Using

                Exit Sub

            ElseIf CStr(s) = "Deleted" Then

                ' The implicit cast throws for a record that is not a Contact, and the outer
                ' handler reports the failure.
                Dim c As Act.Framework.Contacts.Contact = o

                ' a1 is the current user, a2 is the creation user and d is the DeletedUser text.
                ' s1, v1 and s2 are cut out of d around a1 and a2.
                Dim a1, a2, s1, s2, d, v1 As String

                a1 = CStr(o.CurrentUser)
                a2 = CStr(o.CreationUser)
                v1 = ""
                d = CStr(o.DeletedUser)
                s1 = ""
                s2 = ""

                If Len(a1) > 0 Then
                    Dim l As Integer
                    Try
                        ' Trace with d="p AA mid BB q", a1="AA" and a2="BB": InStr gives 3, l is
                        ' 5, s1 is "p" and d becomes "mid BB q". If a1 is absent, InStr gives 0,
                        ' so the first Len(a1) characters still move into s1.
                        l = InStr(d, a1, CompareMethod.Text) + Len(a1)
                        Try
                            s1 = Trim(Replace(Trim(Mid(d, 1, l)), a1, ""))
                        Catch ex As Exception
                        End Try
                        d = Mid(d, l + 1, Len(d))
                    Catch ex As Exception
                    End Try
                    d = Replace(d, a1, "")
                End If

                If Len(a2) > 0 Then
                    Try
                        ' Continuing the trace: s2 takes at most Len(a2) characters starting one
                        ' past the end of a2 ("q"), and d keeps the text before a2 ("mid "). If a2
                        ' is absent, Mid with length -1 throws, so d is left unchanged.
                        s2 = Trim(Mid(d, InStr(d, a2, CompareMethod.Text) + Len(a2) + 1, Len(a2)))
                        d = Mid(d, 1, InStr(d, a2, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    d = Replace(d, a2, "")
                End If

                v1 = Trim(d)

                Try
                    ' A leftover copy of a1 at the start of v1 is dropped, compared
                    ' case-insensitively.
                    If LCase(Mid(v1, 1, Len(a1))) = LCase(a1) Then
                        v1 = Mid(v1, Len(a1) + 1, Len(v1))
                    End If
                Catch ex As Exception
                End Try

                v1 = Trim(v1)

                Try
                    ' A trailing copy of a2 is dropped. When v1 is shorter than a2, the start
                    ' position falls below 1 and Mid throws, which leaves v1 unchanged.
                    If LCase(Mid(Trim(v1), Len(Trim(v1)) - Len(Trim(a2)) + 1, Len(Trim(a2)))) = LCase(Trim(a2)) Then
                        v1 = Mid(Trim(v1), 1, Len(Trim(v1)) - Len(Trim(a2)))
                    End If
                Catch ex As Exception
                End Try

                v1 = Trim(v1)

                Try

                    ' Continuing the trace, ux is "p," & Trim(v) & ",mid,BB,q". The new value v
                    ' takes the second slot and the creation user the fourth.
                    Dim ux As String = Replace(Replace(Replace(Replace(Trim(Trim(s1) & "," & Trim(CStr(v)) & "," & Trim(v1) & "," & Trim(a2) & "," & Trim(s2)), "", ","), "", ","), "", ","), "", ",")

                    c.Deleted = ux

                    UpdateContactName(c.Context, ux, Trim(CStr(v)), Trim(v1), Trim(a2))

                Catch ex As Exception
                End Try

                Exit Sub

            ElseIf CStr(s) = "DeletedA" Or CStr(s) = "" Then

                Dim c As Act.Framework.Contacts.Contact = o

                Dim a1, a2, s1, s2, d, v1 As String

                ' This branch parses the same way as "Deleted", but a1, a2 and d are trimmed
                ' first.
                a1 = Trim(CStr(o.CurrentUser))
                a2 = Trim(CStr(o.CreationUser))
                v1 = ""
                d = Trim(CStr(o.DeletedUser))
                s1 = ""
                s2 = ""

                If Len(a1) > 0 Then
                    Dim l As Integer
                    Try
                        l = InStr(d, a1, CompareMethod.Text) + Len(a1)
                        Try
                            s1 = Trim(Replace(Trim(Mid(d, 1, l)), a1, ""))
                        Catch ex As Exception
                        End Try
                        d = Mid(d, l + 1, Len(d))
                    Catch ex As Exception
                    End Try
                    d = Replace(d, a1, "")
                End If

                If Len(a2) > 0 Then
                    Try
                        s2 = Trim(Mid(d, InStr(d, a2, CompareMethod.Text) + Len(a2) + 1, Len(a2)))
                        d = Mid(d, 1, InStr(d, a2, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    d = Replace(d, a2, "")
                End If

                v1 = Trim(d)

                Try
                    If LCase(Mid(v1, 1, Len(a1))) = LCase(a1) Then
                        v1 = Mid(v1, Len(a1) + 1, Len(v1))
                    End If
                Catch ex As Exception
                End Try

                v1 = Trim(v1)

                Try
                    If LCase(Mid(Trim(v1), Len(Trim(v1)) - Len(Trim(a2)) + 1, Len(Trim(a2)))) = LCase(Trim(a2)) Then
                        v1 = Mid(Trim(v1), 1, Len(Trim(v1)) - Len(Trim(a2)))
                    End If
                Catch ex As Exception
                End Try

                v1 = Trim(v1)

                Try

                    ' Here a1 fills the second slot and v the fourth, so the trace above would
                    ' give "p,AA,mid," & Trim(v) & ",q".
                    Dim ux As String = Replace(Replace(Replace(Replace(Trim(Trim(s1) & "," & Trim(a1) & "," & Trim(v1) & "," & Trim(CStr(v)) & "," & Trim(s2)), "", ","), "", ","), "", ","), "", ",")

                    c.Deleted = ux

                    UpdateContactName(c.Context, ux, Trim(a1), Trim(v1), Trim(CStr(v)))

                Catch ex As Exception
                End Try

                Exit Sub

            ElseIf CStr(s) = "CreationDate" Then

                Dim c As Act.Framework.Contacts.Contact = o

                Dim a1, a2, s1, s2, d, v1 As String

                a1 = Trim(CStr(o.CurrentUser))
                a2 = Trim(CStr(o.CreationUser))
                v1 = ""
                d = Trim(CStr(o.DeletedUser))
                s1 = ""
                s2 = ""

                If Len(a1) > 0 Then
                    Dim l As Integer
                    Try
                        l = InStr(d, a1, CompareMethod.Text) + Len(a1)
                        Try
                            s1 = Trim(Replace(Trim(Mid(d, 1, l)), a1, ""))
                        Catch ex As Exception
                        End Try
                        d = Mid(d, l + 1, Len(d))
                    Catch ex As Exception
                    End Try
                    d = Replace(d, a1, "")
                End If

                If Len(a2) > 0 Then
                    Try
                        s2 = Trim(Mid(d, InStr(d, a2, CompareMethod.Text) + Len(a2) + 1, Len(a2)))
                        d = Mid(d, 1, InStr(d, a2, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    d = Replace(d, a2, "")
                End If

                ' v1 is read from v here, not from the text left over in DeletedUser.
                v1 = CStr(CallByName(v, "", CallType.Get))

                Try

                    ' The order is the same as in the "DeletedA" branch: s1, a1, v1, v, s2.
                    Dim ux As String = Replace(Replace(Replace(Replace(Trim(Trim(s1) & "," & Trim(a1) & "," & Trim(v1) & "," & Trim(CStr(v)) & "," & Trim(s2)), "", ","), "", ","), "", ","), "", ",")

                    c.Deleted = ux

                    UpdateContactName(c.Context, ux, Trim(a1), Trim(v1), Trim(CStr(v)))

                Catch ex As Exception
                End Try

                Exit Sub

            ElseIf CStr(s) = "t-linked-group" Then
                ' These three names edit DeletedUser directly. With DeletedUser "A" and v "B",
                ' this branch leaves "B", "CreationUser" leaves "A,B" and "LinkedGroup" leaves
                ' "B,A".
                o.DeletedUser = CStr(v)
                Exit Sub
            ElseIf CStr(s) = "CreationUser" Then
                o.DeletedUser = CStr(o.DeletedUser) & "," & CStr(v)
                Exit Sub
            ElseIf CStr(s) = "LinkedGroup" Then
                o.DeletedUser = CStr(v) & "," & CStr(o.DeletedUser)
                Exit Sub
            End If

            If CStr(s) = "Stage" And o.GetType.ToString.Contains("") Then

                Dim Stage As Act.Framework.Opportunities.Stage = Nothing
                ' The Stages entry whose ToString equals v is chosen, and element 0 of that entry,
                ' read as an array, is the stage. If no entry matches, Nothing is assigned.
                For n As Integer = 0 To CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList).Count - 1
                    If CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList)(n).ToString = CStr(v) Then
                        Stage = CType(CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList)(n), Array)(0)
                        Exit For
                    End If
                Next

                ' A framework version such as "12.0" has Major 12 and uses the property setter.
                ' Lower versions pass the current session along with the stage.
                If New System.Version(GetFrameworkVersion(CurrentFramework)).Major >= 12 Then o.Stage = Stage : Exit Sub

                o.Stage(Stage, Act.Framework.Sessions.GetCurrentSession())
                Exit Sub

            ElseIf CStr(s) = "SubStageName" And o.GetType.ToString.Contains("") Then

                Dim Stage As Act.Framework.Opportunities.Stage = Nothing

                Dim ss As String = ""

                Try
                    ' The stage list name comes from o.Name. If that is blank or fails, it comes
                    ' from the substages of the current stage.
                    ss = XmlNodeToObject(o.Name)
                Catch ex As Exception
                End Try

                If Len(Trim(ss)) = 0 Then
                    Try
                        ss = XmlNodeToObject(o.Stage.GetSubStages.Name)
                    Catch ex As Exception
                    End Try
                End If

                ' Exit For leaves only the inner loop, so a later entry whose name also equals ss
                ' can replace the stage found earlier.
                For n As Integer = 0 To CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList).Count - 1
                    If CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList)(n).ToString = ss Then
                        For i2 As Integer = 0 To CType(CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList)(n), Array).Length - 1
                            If CType(CType(CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList)(n), Array)(i2), Act.Framework.Opportunities.Stage).Name = CStr(v) Then
                                Stage = CType(CType(CType(Stages.Stages(Act.Framework.Sessions.GetCurrentSession), System.Collections.ArrayList)(n), Array)(i2), Act.Framework.Opportunities.Stage)
                                Exit For
                            End If
                        Next
                    End If
                Next

                If New System.Version(GetFrameworkVersion(CurrentFramework)).Major >= 12 Then o.Stage = Stage : Exit Sub

                o.Stage(Stage, Act.Framework.Sessions.GetCurrentSession())
                Exit Sub

            End If

            sAux = "Preparo el procedimiento"

            ' A database null is written as an empty string, which sends it down
            ' UpdateFieldValue's blank-value path.
            If v Is DBNull.Value Then v = ""

            sAux = "La OFD es " & strO

            Try

                ' The user is asked before writing through a descriptor of this exact type, and
                ' answering No stops the write. A null fd throws here, and the empty Catch skips
                ' the prompt.
                If fd.ToString = "Act.Framework.Contacts.ContactFieldDescriptor" And Not strO = "DeleteA" Then
                    If MsgBox(strO & "' does not exist. Do you want to create it as an User-Defined Field? (The field must be manually configured on the client thereafter).", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
                End If

            Catch

            End Try


            sAux = "La s es ahora " & s

            ' Each named case casts fd to a specific descriptor type. A descriptor of another type
            ' fails the cast and reaches the outer handler. A null fd is looked up again with both
            ' flags set.
            Select Case strCN
                Case "t-linked-group"

                    Dim contactFd As Act.Framework.Contacts.ContactFieldDescriptor = CType(fd, Act.Framework.Contacts.ContactFieldDescriptor)
                    If contactFd Is Nothing Then contactFd = CType(GetFieldDescriptor(strO, strCN, True, True), Act.Framework.Contacts.ContactFieldDescriptor)

                    UpdateFieldValue(o, contactFd, v, ThrowOnError)

                Case "e-linked-group"

                    Dim companyFd As Act.Framework.Companies.CompanyFieldDescriptor = CType(fd, Act.Framework.Companies.CompanyFieldDescriptor)
                    If companyFd Is Nothing Then companyFd = CType(GetFieldDescriptor(strO, strCN, True, True), Act.Framework.Companies.CompanyFieldDescriptor)

                    UpdateFieldValue(o, companyFd, v, ThrowOnError)

                Case "l-linked-group"

                    Dim groupFd As Act.Framework.Groups.GroupFieldDescriptor = CType(fd, Act.Framework.Groups.GroupFieldDescriptor)
                    If groupFd Is Nothing Then groupFd = CType(GetFieldDescriptor(strO, strCN, True, True), Act.Framework.Groups.GroupFieldDescriptor)

                    UpdateFieldValue(o, groupFd, v, ThrowOnError)

                Case "n-note"

                    Dim noteFd As Act.Framework.Notes.NoteFieldDescriptor = CType(fd, Act.Framework.Notes.NoteFieldDescriptor)
                    If noteFd Is Nothing Then noteFd = CType(GetFieldDescriptor(strO, strCN, True, True), Act.Framework.Notes.NoteFieldDescriptor)

                    UpdateFieldValue(o, noteFd, v, ThrowOnError)

                Case "h-history"

                    Dim historyFd As Act.Framework.Histories.HistoryFieldDescriptor = CType(fd, Act.Framework.Histories.HistoryFieldDescriptor)
                    If historyFd Is Nothing Then historyFd = CType(GetFieldDescriptor(strO, strCN, True, True), Act.Framework.Histories.HistoryFieldDescriptor)

                    UpdateFieldValue(o, historyFd, v, ThrowOnError)

                Case "e-created-with"

                    Dim entityFd As Act.Framework.MutableEntities.MutableEntityFieldDescriptor = CType(fd, Act.Framework.MutableEntities.MutableEntityFieldDescriptor)
                    If entityFd Is Nothing Then entityFd = CType(GetFieldDescriptor(strO, strCN, True, True), Act.Framework.MutableEntities.MutableEntityFieldDescriptor)

                    UpdateFieldValue(o, entityFd, v, ThrowOnError)

                Case "e-phone number", ""

                    Dim t As Object = Nothing

                    Try
                        t = fd
                    Catch ex As Exception
                    End Try

                    Try
                        ' Lookups are tried in order until one returns a descriptor: the original
                        ' s, then the shortened strO, then s with strO in the type-name position.
                        If t Is Nothing Then t = GetFieldDescriptor(s, strCN, True, True)
                    Catch ex As Exception
                    End Try

                    Try
                        If t Is Nothing Then t = GetFieldDescriptor(strO, strCN, True, True)
                    Catch ex As Exception
                    End Try

                    Try
                        If t Is Nothing Then t = GetFieldDescriptor(s, strO, True, True)
                    Catch ex As Exception
                    End Try

                    UpdateFieldValue(o, t, v, ThrowOnError)

                Case ""

                    Dim contactFd As Act.Framework.Contacts.ContactFieldDescriptor = CType(fd, Act.Framework.Contacts.ContactFieldDescriptor)
                    If contactFd Is Nothing Then contactFd = CType(GetFieldDescriptor(s, strO, True, True), Act.Framework.Contacts.ContactFieldDescriptor)

                    UpdateFieldValue(o, contactFd, v, ThrowOnError)

                Case Else

                    ' fd is passed on even when it is Nothing. In that case UpdateFieldValue
                    ' writes nothing.
                    UpdateFieldValue(o, fd, v, ThrowOnError)

            End Select

        Catch ex As Exception
            ' With SuppressErrors set, any failure is dropped silently. Otherwise the failure is
            ' wrapped with the step recorded in sAux and rethrown.
            If Not SuppressErrors Then Throw New Exception("Error at function ""ApplyXMLNode"" on " & sAux & ": " & Act.Framework.Serialization.GetMinimalStackTrace(ex) & ": " & ex.ToString)
        End Try


    End Sub

#End Region


End Module
End Namespace
