' Builds and saves a calendar activity from loose scheduling inputs by filling one framework
' activity template step by step. The steps are: attach a file, set times and type, resolve the
' user name and any extra attendee names, match owner and assignee against the user list,
' guarantee at least one contact, and create the activity. The created activity goes into the
' module field _lastCreatedActivity, and the function reports success as a Boolean. The user list
' is cached in _cachedDelegates on first use and reused by later calls. CreateActivityWithSummary
' is a separate entry point that hands the same arguments to CreateActivityFromTemplate unless
' only a summary is wanted.
Imports System.IO

Namespace ActivityScheduling
Partial Module AccessorSynchronizer

    ''' <summary>
    ''' Late-bound helper whose CreateItem and ReadItem members are resolved at run time; it is only
    ''' reached when an attachment path is not an existing file.
    ''' </summary>
    Private _lateBindingHelper As Object

    Public Function TryCreateActivity(ByVal contacts As Object, ByVal groups As Object, ByVal companies As Object, _
                                      ByVal startDate As Date, ByVal endDate As Date, _
                                      ByVal activityType As Object, ByVal tableID As Object, _
                                      Optional ByVal recurring As Boolean = False, _
                                      Optional ByVal isPreCompletedMultiDayActivity As Boolean = False, Optional ByVal breakIntoHours As Integer = 0, _
                                      Optional ByVal regarding As String = "", Optional ByVal ownerName As String = "", _
                                      Optional ByVal userName As String = "", Optional ByVal reminderEnabled As Boolean = False, _
                                      Optional ByVal location As String = "", Optional ByVal priority As String = "Low", _
                                      Optional ByVal currentUser As Act.Framework.Users.User = Nothing, _
                                      Optional ByVal assignedUser As Act.Framework.Users.User = Nothing, _
                                      Optional ByVal opportunities As Act.Framework.Opportunities.OpportunityList = Nothing, _
                                      Optional ByVal attachmentPath As String = "") As Boolean

        Dim template As Act.Framework.Activities.ActivityTemplate = CurrentFramework.Activities.CreateActivityTemplate()

        Try

            Dim attachment As Act.Framework.SupplementalFiles.Attachment = Nothing
            Dim attachmentFile As String = ""

            ' Len of Nothing is 0, so a Nothing path is treated the same as no attachment.
            If Len(attachmentPath) > 0 Then
                'A file on disk is attached directly, anything else is treated as a mail item
                If File.Exists(attachmentPath) Then
                    ' An existing file is attached under its own file name, without the directory.
                    attachment = CurrentFramework.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.Activity, attachmentPath, Path.GetFileName(attachmentPath), False)
                Else
                    ' Otherwise the path is treated as a stored item: a copy is built in the temp
                    ' folder, named after the source without its extension, and that saved copy is
                    ' what gets attached.
                    Dim outlookItem As Object = Nothing
                    'get the file path where the item will be persisted
                    attachmentFile = Path.GetTempPath() & "" & Replace(Path.GetFileName(attachmentPath), Path.GetExtension(attachmentPath), "")
                    attachmentFile = Replace(attachmentFile, "", "")
                    If Mid(attachmentFile, 1, 1) = "" Then
                        attachmentFile = "" & attachmentFile
                    End If

                    outlookItem = _lateBindingHelper.CreateItem(attachmentFile)
                    outlookItem.Content = _lateBindingHelper.ReadItem(attachmentPath)
                    outlookItem.Header = _lateBindingHelper.ReadItem(Path.GetFileNameWithoutExtension(attachmentPath))
                    outlookItem.Format = 4
                    outlookItem.Save()

                    attachment = CurrentFramework.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.Activity, attachmentFile, Path.GetFileName(attachmentFile), False)
                End If

                If attachment IsNot Nothing Then
                    template.AddAttachment(attachment)
                End If
            End If

            template.TableID = tableID
            template.StartTime = startDate
            template.EndTime = endDate

            ' A Nothing activity type falls back to the standard Meeting type.
            template.ActivityType = activityType

            If template.ActivityType Is Nothing Then
                template.ActivityType = CurrentFramework.Activities.GetActivityType(Act.Framework.Activities.StandardActivityType.Meeting)
            End If
            template.Recurring = recurring

            ' breakIntoHours and the completed flag are applied only together; when the flag is
            ' False, breakIntoHours is ignored.
            If isPreCompletedMultiDayActivity = True Then
                template.Completed = True
                template.BreakIntoHours = breakIntoHours
            End If

            Dim delegateCurrentUser As Act.Framework.CalendarDelegates.CalendarDelegateGrantor = Nothing
            Dim delegateAssignedUser As Act.Framework.CalendarDelegates.CalendarDelegateGrantor = Nothing
            Dim userNameTemp As String = ""

            ' A userName string is resolved only when no currentUser object is given. A supplied
            ' currentUser skips all name parsing and extra-contact lookup.
            If currentUser Is Nothing Then

                Try
                    ' An unknown name or a lookup error is swallowed here, leaving userNameTemp
                    ' empty so the split-and-retry path below runs.
                    userNameTemp = CurrentFramework.Users.GetUser(userName).Name
                Catch ex As Exception

                End Try

                Dim strNameArray() As String = Nothing

                If Len(userNameTemp) < 1 Then
                    ' Semicolon takes precedence over comma. "Ann;Bob,Cy" splits into "Ann" and
                    ' "Bob,Cy", and "Bob,Cy" is then matched as one name.
                    If userName.Contains(";") Then
                        strNameArray = userName.Split(New Char() {";"c})
                        userNameTemp = strNameArray(0)
                    ElseIf userName.Contains(",") Then
                        strNameArray = userName.Split(New Char() {","c})
                        userNameTemp = strNameArray(0)
                    Else
                        userNameTemp = userName
                    End If

                    ' Fallback chain for the first piece: GetUser on the piece, then GetUserByName
                    ' on the piece, then GetUser on the whole original string, then the logged-in
                    ' user's name. The result is a real user name unless the last step fails too.
                    Try
                        userNameTemp = CurrentFramework.Users.GetUser(userNameTemp).Name
                    Catch ex1 As Exception
                        Try
                            userNameTemp = GetUserByName(userNameTemp).Name
                        Catch ex2 As Exception
                            Try
                                userNameTemp = CurrentFramework.Users.GetUser(userName).Name
                            Catch ex3 As Exception
                                userNameTemp = CurrentFramework.CurrentUser.Name
                            End Try
                        End Try
                    End Try
                End If
                userName = userNameTemp

                ' Extra contacts are gathered only when the split produced at least two pieces.
                ' For "Ann;Bob;Cy", Ann becomes the user and Bob and Cy are looked up as contacts.
                If strNameArray IsNot Nothing AndAlso strNameArray.Length > 1 Then
                    Dim extraContacts As New List(Of Act.Framework.Contacts.Contact)
                    Dim contactIDs As List(Of Guid)
                    For intCount As Integer = 1 To strNameArray.Length - 1
                        Dim bFound As Boolean = False
                        ' Each piece is compared, trimmed and case-insensitive, to each user's
                        ' contact name, user ID text and linked contact's full name; the first
                        ' user that matches wins.
                        For i As Integer = 0 To CurrentFramework.Users.GetUsers().Length - 1
                            Dim contact As Act.Framework.Contacts.Contact = CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {CurrentFramework.Users.GetUsers()(i).ContactID})(0)
                            If UCase(Trim(CurrentFramework.Users.GetUsers()(i).ContactName)) = UCase(Trim(strNameArray(intCount))) _
                            Or UCase(Trim(CurrentFramework.Users.GetUsers()(i).ID.ToString())) = UCase(Trim(strNameArray(intCount))) _
                            Or UCase(Trim(contact.FullName)) = UCase(Trim(strNameArray(intCount))) Then
                                extraContacts.Add(contact)
                                bFound = True
                                Exit For
                            End If
                        Next
                        If bFound = False Then
                            ' Pieces matching no user are tried as a contact full name, then as a
                            ' contact GUID.
                            Dim foundContact As Act.Framework.Contacts.Contact = FindContact("fullname", Trim(strNameArray(intCount)), Act.Framework.Lookups.OperatorEnum.EqualTo)
                            If foundContact Is Nothing Then
                                Try
                                    ' New Guid throws on text that is not a GUID. The catch then
                                    ' drops that piece without adding anything.
                                    foundContact = CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {New Guid(strNameArray(intCount))})(0)
                                Catch ex4 As Exception
                                    foundContact = Nothing
                                End Try
                            End If
                            If foundContact IsNot Nothing Then
                                extraContacts.Add(foundContact)
                            End If
                        End If
                    Next
                    ' The caller's contacts and the extra contacts are merged by ID and reloaded,
                    ' so contacts is replaced by the list GetContactsByID returns.
                    contactIDs = New List(Of Guid)
                    If contacts IsNot Nothing Then
                        For i As Integer = 0 To contacts.Count - 1
                            contactIDs.Add(contacts(i).ID)
                        Next
                    End If
                    For i As Integer = 0 To extraContacts.Count - 1
                        contactIDs.Add(extraContacts(i).ID)
                    Next
                    contacts = CurrentFramework.Contacts.GetContactsByID(Nothing, contactIDs.ToArray())
                End If
            Else
                userNameTemp = currentUser.Name
            End If

            If contacts IsNot Nothing Then
                For i As Integer = 0 To contacts.Count - 1
                    template.Contacts.Add(contacts(i))
                Next
            End If

            Dim activityPriority As Act.Framework.Activities.ActivityPriority = CurrentFramework.Activities.GetActivityPriority(priority)
            Dim owningUserID As Guid = Nothing

            ' Filled once and then reused by every later call; it is not refreshed here.
            If _cachedDelegates Is Nothing Then
                _cachedDelegates = CurrentFramework.Users.GetUsers()
            End If

            If assignedUser Is Nothing Then
                For i As Integer = 0 To DirectCast(_cachedDelegates, Array).Length - 1
                    If UCase(Trim(DirectCast(_cachedDelegates, Object())(i).Name)) = UCase(Trim(ownerName)) _
                    Or UCase(Trim(DirectCast(_cachedDelegates, Object())(i).ContactName)) = UCase(Trim(ownerName)) Then
                        delegateCurrentUser = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(DirectCast(_cachedDelegates, Object())(i).ID)
                        owningUserID = DirectCast(_cachedDelegates, Object())(i).ID
                        Exit For
                    End If
                Next

                ' The assignee is matched the same way, using the name resolved above rather than
                ' the raw userName argument.
                For i As Integer = 0 To DirectCast(_cachedDelegates, Array).Length - 1
                    If UCase(Trim(DirectCast(_cachedDelegates, Object())(i).Name)) = UCase(Trim(userNameTemp)) _
                    Or UCase(Trim(DirectCast(_cachedDelegates, Object())(i).ContactName)) = UCase(Trim(userNameTemp)) Then
                        delegateAssignedUser = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(DirectCast(_cachedDelegates, Object())(i).ID)
                        Exit For
                    End If
                Next
            Else
                owningUserID = assignedUser.ID
                delegateAssignedUser = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(assignedUser.ID)
            End If

            If delegateAssignedUser IsNot Nothing Then
                template.AssignmentUser = delegateAssignedUser
            End If

            If delegateCurrentUser IsNot Nothing Then
                Try
                    ' If switching the owning user fails, the error is ignored and the template
                    ' keeps its default current user.
                    template.SetCurrentUser(owningUserID)
                Catch ex As Exception

                End Try
            End If

            If activityPriority IsNot Nothing Then
                template.Priority = activityPriority
            End If

            template.Location = location

            template.ReminderEnabled = reminderEnabled

            ' Companies and groups replace the template's values only when supplied.
            If companies IsNot Nothing Then
                template.Companies = companies
            End If
            If groups IsNot Nothing Then
                template.Groups = groups
            End If

            Try
                If opportunities IsNot Nothing Then
                    ' The call is made through Object, so it binds at run time. Any failure,
                    ' including a missing member, is ignored and the opportunities are simply not
                    ' linked.
                    CObj(template).AddOpportunities(opportunities)
                End If
            Catch ex As Exception
            End Try

            template.Regarding = regarding

            ' An activity always gets at least one contact: the assignee's own contact when an
            ' assignee was resolved, otherwise the logged-in user's contact.
            If template.Contacts.Count = 0 Then
                If delegateAssignedUser IsNot Nothing Then
                    template.Contacts.Add(CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {delegateAssignedUser.ContactID})(0))
                Else
                    template.Contacts.Add(CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {CurrentFramework.CurrentUser.ContactID})(0))
                End If
            End If

            ' The created activity is stored at module level rather than returned, so callers read
            ' _lastCreatedActivity after a True result.
            _lastCreatedActivity = template.Create()
            TryCreateActivity = True

        Catch ex As Exception
            ' The message includes the stack trace; the partly filled template is abandoned and
            ' nothing is stored.
            MsgBox("Error Creating Activity: " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)

            TryCreateActivity = False
        End Try

    End Function

    ''' <summary>
    ''' Returns the activity from CreateActivityFromTemplate, passing every argument except
    ''' summaryOnly through in the same order, or Nothing when summaryOnly is True.
    ''' </summary>
    Public Function CreateActivityWithSummary(ByVal contacts As Object, ByVal groups As Object, ByVal companies As Object, _
                                              ByVal startDate As Date, ByVal endDate As Date, _
                                              ByVal activityType As Object, ByVal tableID As Object, ByVal summaryOnly As Boolean, _
                                              Optional ByVal recurring As Boolean = False, _
                                              Optional ByVal isPreCompletedMultiDayActivity As Boolean = False, Optional ByVal breakIntoHours As Integer = 0, _
                                              Optional ByVal regarding As String = "", Optional ByVal ownerName As String = "", _
                                              Optional ByVal userName As String = "", Optional ByVal reminderEnabled As Boolean = False, _
                                              Optional ByVal location As String = "", Optional ByVal priority As String = "Low", _
                                              Optional ByVal currentUser As Act.Framework.Users.User = Nothing, _
                                              Optional ByVal assignedUser As Act.Framework.Users.User = Nothing, _
                                              Optional ByVal opportunities As Act.Framework.Opportunities.OpportunityList = Nothing, _
                                              Optional ByVal attachmentPath As String = "") As Act.Framework.Activities.Activity

        Dim activity As Act.Framework.Activities.Activity = Nothing

        ' With summaryOnly True no creation call is made, and activity stays Nothing.
        If Not summaryOnly Then
            activity = CreateActivityFromTemplate(contacts, groups, companies, startDate, endDate, activityType, tableID, recurring, _
                                      isPreCompletedMultiDayActivity, breakIntoHours, regarding, ownerName, userName, reminderEnabled, _
                                      location, priority, currentUser, assignedUser, opportunities, attachmentPath)
        End If

        Return activity

    End Function

End Module
End Namespace
