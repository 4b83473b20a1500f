' Builds history records with file attachments and creates calendar activities, optionally on
' behalf of another user. RecordAttachmentHistory creates an attachment, creates the history
' around it, links any groups, companies and opportunities, and then saves once. The two
' scheduling functions share the cached user list to find the target user by name. They build an
' activity template from the call's values and save it. Failures are either written into a
' returned text report, shown in a message box, or swallowed, depending on the function.
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Histories
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users
Imports System.IO

Namespace ActivityScheduling
Partial Module ActivityHelpers

    ''' <summary>
    ''' Holds the array returned by GetAllUsers, typed as Object and cast back to User() on each
    ''' use. It is filled on the first scheduling call and reused afterwards by both scheduling
    ''' functions, so it holds the users that existed at that first call.
    ''' </summary>
    Private _cachedDelegates As Object

#Region "History"

    ' Attaches a file to a new history entry and returns a report of what was recorded
    Public Function RecordAttachmentHistory(ByVal contacts As Object, ByVal filePath As Object, ByVal startTime As DateTime, ByVal regarding As Object, ByVal details As Object, ByVal historyTypeName As Object, ByVal groupIds As Object, ByVal companyIds As Object, ByVal opportunityIds As Object, ByVal durationSeconds As Integer) As String
        Dim fileName As String
        Dim newAttachment As Attachment
        Dim newHistory As History
        ' The report text grows step by step but is returned only when an exception occurs, so it
        ' shows how far the work got before the failure.
        Dim ReturnString As String = LookupText(2046) & filePath & LookupText(2064)
        Try
            ' A history type that is not found is still passed on as Nothing to CreateHistory;
            ' only the report text differs.
            Dim historyKind As HistoryType = CurrentFramework.Histories.GetHistoryType(historyTypeName)

            If historyKind IsNot Nothing Then
                ReturnString = ReturnString & LookupText(2116) & historyKind.Name & LookupText(2064)
            Else
                ReturnString = ReturnString & LookupText(2072)
            End If

            fileName = F_GetTexOnlyFileName(filePath)
            ReturnString = ReturnString & LookupText(2140) & fileName & LookupText(2064)

            ' This must succeed before the history exists, because the attachment object is handed
            ' to CreateHistory below.
            newAttachment = CurrentFramework.SupplementalFileManager.CreateAttachment(AttachmentMate.History, filePath, fileName, False)
            ' The FileInfo cast requires filePath to hold a String; any other type throws here and
            ' ends in the error report.
            ReturnString = ReturnString & LookupText(2172) & Path.GetFileName(newAttachment.FileName) & LookupText(2206) & FormatFileSize(New FileInfo(DirectCast(filePath, String)).Length) & LookupText(2064)

            ' Without contacts the history goes to the current user's own record
            If contacts Is Nothing Then
                ' A null or empty contact collection both fall back to a one-item list holding the
                ' current user's own contact record.
                contacts = CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {CurrentFramework.CurrentUser.ContactID})
            ElseIf GetCount(contacts) = 0 Then
                contacts = CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {CurrentFramework.CurrentUser.ContactID})
            End If
            ReturnString = ReturnString & LookupText(2262) & CStrSafe(GetCount(contacts)) & LookupText(2064)

            If regarding Is Nothing Then regarding = ""
            If details Is Nothing Then details = ""

            ReturnString = ReturnString & LookupText(2300) & startTime.ToString() & LookupText(2064)

            ' The end time is the start plus durationSeconds; for example, a 10:00:00 start with
            ' 90 seconds ends at 10:01:30.
            newHistory = CurrentFramework.Histories.CreateHistory(contacts, Nothing, historyKind, False, startTime, startTime.AddSeconds(durationSeconds), regarding, details, newAttachment)

            ' Each link set is added only when it is non-null and non-empty, so callers may pass
            ' Nothing for any of them.
            If groupIds IsNot Nothing AndAlso GetCount(groupIds) > 0 Then
                AddHistoryGroups(newHistory, groupIds)
            End If
            If companyIds IsNot Nothing AndAlso GetCount(companyIds) > 0 Then
                AddHistoryCompanies(newHistory, companyIds)
            End If
            If opportunityIds IsNot Nothing AndAlso GetCount(opportunityIds) > 0 Then
                AddHistoryOpportunities(newHistory, opportunityIds)
            End If

            ' A single Update saves the history together with the links added above.
            newHistory.Update()
            ' On success the caller gets the new history's ID, not the report text.
            Return newHistory.ID.ToString()
        Catch Ex As Exception
            ' The outer exception's message and stack trace come first, then those of each nested
            ' inner exception, walking down until none is left.
            ReturnString = ReturnString & Ex.Message & LookupText(2064) & Ex.StackTrace
            Dim Inner As Exception = Ex
            While Inner.InnerException IsNot Nothing
                ReturnString = ReturnString & Inner.InnerException.Message & LookupText(2064) & Inner.InnerException.StackTrace & LookupText(2064)
                Inner = Inner.InnerException
                Threading.Thread.Sleep(50)
            End While
            Return ReturnString
        End Try
    End Function

#End Region

#Region "Activity"

    ' Creates an activity, scheduled on behalf of the named user when that user grants calendar access
    Public Function ScheduleActivityForUsers(ByVal contacts As Object, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal activityType As Object, ByVal details As Object, Optional ByVal isPrivate As Boolean = False, Optional ByVal isAllDay As Boolean = False, Optional ByVal durationDays As Integer = 0, Optional ByVal regarding As String = "", Optional ByVal scheduleForUser As String = "", Optional ByVal priorityText As String = "Medium", Optional ByVal colorArgb As Integer = &HFF000000) As Boolean
        Dim grantor As CalendarDelegateGrantor
        Dim allUsers() As User
        Dim Index As Integer
        Dim priorityKey As String
        Try
            Dim template As ActivityTemplate = Nothing
            Dim candidate As User = Nothing

            grantor = Nothing
            If _cachedDelegates Is Nothing Then
                _cachedDelegates = CurrentFramework.Users.GetAllUsers()
            End If
            allUsers = DirectCast(_cachedDelegates, User())

            Index = 0
            ' This is a linear, case-insensitive search on either the login name or the contact
            ' name, and the first match wins.
            While Index < allUsers.Length
                candidate = allUsers(Index)
                If UCase(candidate.Name) = UCase(scheduleForUser) Or UCase(candidate.ContactName) = UCase(scheduleForUser) Then
                    grantor = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(candidate.ID)
                    Exit While
                End If
                Index += 1
            End While

            ' With no matching user, or no grantor for that user, a default template is created.
            ' Otherwise the matched user's ID is passed so the activity is created for that user.
            If grantor Is Nothing Then
                template = CurrentFramework.Activities.CreateActivityTemplate()
            Else
                ' At this point candidate is still the matched user, because the loop exited
                ' immediately after finding a grantor.
                template = CurrentFramework.Activities.CreateActivityTemplate(activityType, startTime, endTime, candidate.ID)
            End If

            AddToContactList(template.Contacts, contacts)
            template.Details = CStrSafe(details)
            template.StartTime = startTime
            template.EndTime = endTime
            template.ActivityType = activityType
            template.IsPrivate = isPrivate

            ' DurationDays is applied only for all-day activities; otherwise the start and end
            ' times alone set the span.
            If isAllDay Then
                template.IsAllDay = True
                template.DurationDays = durationDays
            End If

            template.Regarding = regarding

            ' The upper-cased text is compared against three looked-up keys. Text that matches
            ' none of them leaves the template's priority as the template supplied it.
            priorityKey = UCase(priorityText)
            If priorityKey = LookupText(2328) Then
                template.ActivityPriority = CurrentFramework.Activities.GetActivityPriority(StandardActivityPriority.High)
            ElseIf priorityKey = LookupText(2338) Then
                template.ActivityPriority = CurrentFramework.Activities.GetActivityPriority(StandardActivityPriority.Medium)
            ElseIf priorityKey = LookupText(2354) Then
                template.ActivityPriority = CurrentFramework.Activities.GetActivityPriority(StandardActivityPriority.Low)
            End If

            ' The default &HFF000000 is opaque black: alpha FF with zero red, green and blue.
            template.Color = Color.FromArgb(colorArgb)

            template.Update()
            Return True
        Catch Ex As Exception
            ' Errors are shown to the user in a message box, and the function then falls through
            ' to return False.
            MsgBox(Ex.Message & LookupText(2366) & Ex.StackTrace, MsgBoxStyle.OkOnly, Nothing)
        End Try
        Return False
    End Function


    ' Creates an activity and returns its ID
    Public Function CreateActivity(
                                          ByVal contacts As Object,
                                          ByVal startTime As DateTime,
                                          ByVal endTime As DateTime,
                                          ByVal activityType As Object,
                                          ByVal details As Object,
                                          ByVal location As Object,
                                          Optional ByVal isPrivate As Boolean = False,
                                          Optional ByVal isAllDay As Boolean = False,
                                          Optional ByVal durationDays As Integer = 0,
                                          Optional ByVal regarding As String = "",
                                          Optional ByVal scheduleForUser As String = "",
                                          Optional ByVal recurSpec As ActivityRecurSpec = Nothing) As Guid
        Dim grantor As CalendarDelegateGrantor
        Dim allUsers() As User
        Dim Index As Integer
        Try
            Dim template As ActivityTemplate = Nothing
            Dim candidate As User = Nothing

            grantor = Nothing
            If _cachedDelegates Is Nothing Then
                _cachedDelegates = CurrentFramework.Users.GetAllUsers()
            End If
            allUsers = DirectCast(_cachedDelegates, User())

            Index = 0
            ' This lookup works the same way as in ScheduleActivityForUsers: the first user whose
            ' name or contact name matches, ignoring case, decides the grantor.
            While Index < allUsers.Length
                candidate = allUsers(Index)
                If UCase(candidate.Name) = UCase(scheduleForUser) Or UCase(candidate.ContactName) = UCase(scheduleForUser) Then
                    grantor = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(candidate.ID)
                    Exit While
                End If
                Index += 1
            End While

            If grantor Is Nothing Then
                template = CurrentFramework.Activities.CreateActivityTemplate()
            Else
                template = CurrentFramework.Activities.CreateActivityTemplate(activityType, startTime, endTime, candidate.ID)
            End If

            AddToContactList(template.Contacts, contacts)
            template.Details = CStrSafe(details)
            template.StartTime = startTime
            template.EndTime = endTime
            template.ActivityType = activityType
            template.IsPrivate = isPrivate
            ' Unlike ScheduleActivityForUsers, this function sets a location and can attach a
            ' recurrence.
            template.Location = CStrSafe(location)

            If isAllDay Then
                template.IsAllDay = True
                template.DurationDays = durationDays
            End If

            ' A blank or whitespace-only regarding value leaves the template's own value in place
            ' instead of overwriting it.
            If Len(Trim(regarding)) > 0 Then
                template.Regarding = regarding
            End If

            ' A recurrence is set only when one is supplied; otherwise the activity is a single
            ' occurrence.
            If recurSpec IsNot Nothing Then
                template.RecurSpec = recurSpec
            End If

            template.Update()
            ' The ID is read after Update so the caller receives the saved activity's identifier.
            Return template.ID
        Catch Ex As Exception
            ' No message is shown here. Nothing converts to the Guid type's default value, which
            ' is what callers receive on failure.
            Return Nothing
        End Try
    End Function

#End Region

End Module
End Namespace
