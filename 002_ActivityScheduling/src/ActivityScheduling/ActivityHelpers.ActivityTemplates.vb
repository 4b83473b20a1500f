' Builds and saves a single activity in the ACT! framework from loosely typed inputs. SaveActivity
' fills an ActivityTemplate step by step: attachment, basic fields, the owner (resolved from a
' user object or a name string, which may also carry extra attendees), contacts, calendar delegate
' grantor, priority, links and details. It then calls Create and keeps the result in
' _lastCreatedActivity. CreateActivity either only concatenates the IDs of the linked records or
' hands every argument on to CreateActivityFromTemplate. The module-level _cachedDelegates user
' array is filled once and reused by later calls.
Imports System.IO
Imports System.Text
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users


Namespace ActivityScheduling
Partial Module ActivityHelpers

    ''' <summary>
    ''' Target object for the late-bound CallByName calls made when the attachment path does not
    ''' point to an existing file.
    ''' </summary>
    Private _lateBindingTarget As Object

    ''' <summary>
    ''' Returns True once the activity has been created, and False after any exception reaches the
    ''' outer handler. Many inner lookups swallow their own exceptions and fall back instead, so a
    ''' True result can still mean some optional links were dropped.
    ''' </summary>
    Public Function SaveActivity(
                                    ByVal contacts As Object,
                                    ByVal groups As Object,
                                    ByVal companies As Object,
                                    ByVal startTime As Date,
                                    ByVal endTime As Date,
                                    ByVal activityType As Object,
                                    ByVal regarding As Object,
                                    Optional ByVal isPrivate As Boolean = False,
                                    Optional ByVal isMultiDay As Boolean = False,
                                    Optional ByVal multiDayItems As Integer = 0,
                                    Optional ByVal details As String = "",
                                    Optional ByVal calendarOwnerName As String = "",
                                    Optional ByVal ownerName As String = "",
                                    Optional ByVal isTimeless As Boolean = False,
                                    Optional ByVal location As String = "",
                                    Optional ByVal priority As String = "Low",
                                    Optional ByVal ownerUser As User = Nothing,
                                    Optional ByVal calendarOwner As User = Nothing,
                                    Optional ByVal opportunities As OpportunityList = Nothing,
                                    Optional ByVal attachmentPath As String = ""
                                ) As Boolean

        ' The template is created outside the Try, so a failure here goes to the caller instead of
        ' the message box below.
        Dim icActivity As ActivityTemplate = CurrentFramework.Activities.CreateActivityTemplate()

        Try
            '//////////////////////////////////////////////////////
            'Establishes whether an attachment is part of the new activity.  If so, it is added at the time of creation.
            '//////////////////////////////////////////////////////
            Dim ic_msgBody As Attachment = Nothing
            Dim my_str As String = ""

            ' An empty attachmentPath skips attachment handling entirely. An existing file is
            ' attached under its own file name.
            If Len(attachmentPath) > 0 Then
                If File.Exists(attachmentPath) Then
                    ic_msgBody = CurrentFramework.SupplementalFileManager.CreateAttachment(AttachmentMate.Activity, attachmentPath, Path.GetFileName(attachmentPath), False)
                Else
                    ' When the file is missing, a name under the system temp folder is built from
                    ' the file name without its extension. After the late-bound calls, the
                    ' attachment is created from that temp path instead of the original one.
                    Dim paramsList As Object = Nothing
                    my_str = Path.GetTempPath() & "<" & Replace(Path.GetFileName(attachmentPath), Path.GetExtension(attachmentPath), "")
                    my_str = Replace(my_str, "", "<")
                    If Mid(my_str, 1, 1) = "<" Then
                        my_str = "<" & my_str
                    End If
                    paramsList = CallByName(_lateBindingTarget, "", CallType.Get, my_str)
                    CallByName(paramsList, "", CallType.Let, CallByName(_lateBindingTarget, "", CallType.Get, attachmentPath))
                    CallByName(paramsList, "", CallType.Let, CallByName(_lateBindingTarget, "", CallType.Get, Path.GetFileNameWithoutExtension(attachmentPath)))
                    CallByName(paramsList, "", CallType.Let, 4)
                    CallByName(paramsList, "", CallType.Method)
                    ic_msgBody = CurrentFramework.SupplementalFileManager.CreateAttachment(AttachmentMate.Activity, my_str, Path.GetFileName(my_str), False)
                End If
                ' The attachment is set only when one was produced, so a null result leaves the
                ' template without an attachment and no error is raised.
                If ic_msgBody IsNot Nothing Then
                    icActivity.Attachment = ic_msgBody
                End If
            End If
            '//////////////////////////////////////////////////////

            icActivity.Regarding = CStr(regarding)
            icActivity.StartTime = startTime
            icActivity.EndTime = endTime
            icActivity.ActivityType = activityType

            ' A null activityType passed in leaves the template's type null, so a Meeting is used
            ' as the default.
            If icActivity.ActivityType Is Nothing Then
                icActivity.ActivityType = CurrentFramework.Activities.GetActivityType(StandardActivityType.Meeting)
            End If

            icActivity.IsPrivate = isPrivate

            ' multiDayItems is ignored unless isMultiDay is True.
            If isMultiDay Then
                'multi-day
                icActivity.IsMultiDay = True
                icActivity.MultiDayItems = multiDayItems
            End If

            Dim icCalendarDelegateGrantorViaSourceActivity As CalendarDelegateGrantor = Nothing
            Dim icCalendarDelegateGrantor As CalendarDelegateGrantor = Nothing
            Dim icUserOwnerID As String = ""
            ' ownerUser, when supplied, wins outright and ownerName is not examined. Otherwise
            ' ownerName is first tried as a whole user name, and any lookup exception is
            ' swallowed.
            If ownerUser Is Nothing Then
                Try
                    icUserOwnerID = CurrentFramework.Users.GetUser(ownerName).UserName
                Catch ex As Exception
                End Try
                Dim sSplit As String() = Nothing
                If Len(icUserOwnerID) < 1 Then
                    If ownerName.Contains(";") Then
                        sSplit = ownerName.Split(";"c)
                        icUserOwnerID = sSplit(0)
                    Else
                        If ownerName.Contains(",") Then
                            sSplit = ownerName.Split(","c)
                            icUserOwnerID = sSplit(0)
                        Else
                            icUserOwnerID = ownerName
                        End If
                    End If
                    ' The fallback chain tries the first token as a user name, then via
                    ' FindUserByName, then the full ownerName again. If all of these throw, it
                    ' ends with the current user's name, so an owner ID is always produced.
                    Try
                        icUserOwnerID = CurrentFramework.Users.GetUser(icUserOwnerID).UserName
                    Catch ex As Exception
                        Try
                            icUserOwnerID = FindUserByName(icUserOwnerID).UserName
                        Catch ex2 As Exception
                            Try
                                icUserOwnerID = CurrentFramework.Users.GetUser(ownerName).UserName
                            Catch ex3 As Exception
                                Dim act_local As User = CurrentFramework.CurrentUser
                                icUserOwnerID = CurrentFramework.CurrentUser.UserName
                            End Try
                        End Try
                    End Try
                End If
                ownerName = icUserOwnerID

                ' Extra tokens are only processed on the split path. If the first whole-name
                ' lookup succeeded, sSplit stays Nothing and nothing after a separator is added.
                If sSplit IsNot Nothing AndAlso sSplit.Length > 1 Then

                    Dim new_contacts As List(Of Contact) = New List(Of Contact)()
                    Dim contacts_arr As List(Of Guid)
                    ' Each extra token is matched case-insensitively against every user's display
                    ' name, ID text or linked contact's full name. The first match adds that
                    ' user's contact.
                    For i As Integer = 1 To sSplit.Length - 1
                        Dim contact_found As Boolean = False
                        For j As Integer = 0 To CurrentFramework.Users.GetUsers().Length - 1
                            Dim contact As Contact = CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {CurrentFramework.Users.GetUsers()(j).ContactID})(0)

                            If Trim(LCase(CurrentFramework.Users.GetUsers()(j).DisplayName)) = Trim(LCase(sSplit(i))) Or Trim(CurrentFramework.Users.GetUsers()(j).ID.ToString()) = Trim(LCase(sSplit(i))) Or Trim(LCase(contact.FullName)) = Trim(LCase(sSplit(i))) Then
                                new_contacts.Add(contact)
                                contact_found = True
                                Exit For
                            End If
                        Next
                        ' Unmatched tokens are next looked up as an email address in the contact
                        ' field shown. Failing that, they are parsed as a contact Guid. A token
                        ' that is neither is silently skipped.
                        If Not contact_found Then
                            Dim contact As Contact = FindContactByField("[User_NEW_EMAIL_ADDRESS]", LCase(Trim(sSplit(i))), OperatorEnum.Equal)
                            If contact Is Nothing Then
                                Try
                                    contact = CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {New Guid(sSplit(i))})(0)
                                Catch ex As Exception
                                    contact = Nothing
                                End Try
                            End If
                            If contact IsNot Nothing Then
                                new_contacts.Add(contact)
                            End If
                        End If
                    Next

                    ' The existing contacts, which must be a ContactList here, are merged with the
                    ' newly found ones. The merged list is re-fetched by ID and replaces the
                    ' contacts argument.
                    contacts_arr = New List(Of Guid)()
                    If contacts IsNot Nothing Then
                        For i As Integer = 0 To CType(contacts, ICollection).Count - 1
                            contacts_arr.Add(CType(contacts, ContactList)(i).ID)
                        Next
                    End If

                    For i As Integer = 0 To new_contacts.Count - 1
                        contacts_arr.Add(new_contacts(i).ID)
                    Next
                    contacts = CurrentFramework.Contacts.GetContactsByID(Nothing, contacts_arr.ToArray())
                End If
            Else
                icUserOwnerID = ownerUser.UserName
            End If
            ' contacts is cast to ContactList, so any other collection type throws and ends in the
            ' outer handler.
            If contacts IsNot Nothing Then
                For i As Integer = 0 To CType(contacts, ICollection).Count - 1
                    icActivity.Contacts.Add(CType(contacts, ContactList)(i))
                Next
            End If

            ' The priority text defaults to "Low". An unknown name yields a null priority, which
            ' is simply not applied further down.
            Dim icPriority As ActivityPriority = CurrentFramework.Activities.GetActivityPriority(priority)
            Dim icCalendarOwnerID As Guid = Nothing
            ' The user list is fetched once and cached in module state. Users added after the
            ' first call are not seen by later calls.
            If _cachedDelegates Is Nothing Then
                _cachedDelegates = CurrentFramework.Users.GetUsers()
            End If
            ' Without a calendarOwner object, the first loop matches calendarOwnerName by user
            ' name or display name, trimmed and case-insensitive. The second loop finds the
            ' grantor for the resolved owner.
            If calendarOwner Is Nothing Then
                For i As Integer = 0 To CType(_cachedDelegates, Array).Length - 1
                    If Trim(LCase(DirectCast(_cachedDelegates, User())(i).UserName)) = Trim(LCase(calendarOwnerName)) Or Trim(LCase(DirectCast(_cachedDelegates, User())(i).DisplayName)) = Trim(LCase(calendarOwnerName)) Then
                        icCalendarDelegateGrantorViaSourceActivity = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(DirectCast(_cachedDelegates, User())(i).ID)
                        icCalendarOwnerID = DirectCast(_cachedDelegates, User())(i).ID
                        Exit For
                    End If
                Next

                For i As Integer = 0 To CType(_cachedDelegates, Array).Length - 1
                    If Trim(LCase(DirectCast(_cachedDelegates, User())(i).UserName)) = Trim(LCase(icUserOwnerID)) Or Trim(LCase(DirectCast(_cachedDelegates, User())(i).DisplayName)) = Trim(LCase(icUserOwnerID)) Then
                        icCalendarDelegateGrantor = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(DirectCast(_cachedDelegates, User())(i).ID)
                        Exit For
                    End If
                Next

            Else
                ' With a calendarOwner object, only the grantor is taken from it. The
                ' ViaSourceActivity grantor stays Nothing, so CalendarOwnerID is not assigned
                ' below.
                icCalendarOwnerID = calendarOwner.ID
                icCalendarDelegateGrantor = CurrentFramework.CalendarDelegates.GetCalendarDelegateGrantor(calendarOwner.ID)

            End If

            If icCalendarDelegateGrantor IsNot Nothing Then
                icActivity.CalendarDelegateGrantor = icCalendarDelegateGrantor
            End If
            ' CalendarOwnerID is set only when calendarOwnerName matched a user, and a failure to
            ' set it is ignored.
            If icCalendarDelegateGrantorViaSourceActivity IsNot Nothing Then
                Try
                    icActivity.CalendarOwnerID = icCalendarOwnerID
                Catch ex As Exception
                End Try
            End If

            If icPriority IsNot Nothing Then
                icActivity.Priority = icPriority
            End If

            icActivity.Location = location
            icActivity.IsTimeless = isTimeless

            If companies IsNot Nothing Then
                icActivity.Companies = companies
            End If

            If groups IsNot Nothing Then
                icActivity.Groups = groups
            End If

            ' SetOpportunities is called late-bound, and any exception is swallowed, so
            ' opportunities can be silently left off.
            Try
                If opportunities IsNot Nothing Then
                    CObj(icActivity).SetOpportunities(opportunities)
                End If
            Catch ex As Exception
            End Try
            icActivity.Details = details
            Try
                Dim companyCount As Integer = CType(companies, ICollection).Count
            Catch ex As Exception
            End Try
            Try
                Dim groupCount As Integer = CType(groups, ICollection).Count
            Catch ex As Exception
            End Try

            ' An activity with no contacts gets one: the contact of the owner's calendar delegate
            ' grantor if one was found, otherwise the current user's contact.
            If icActivity.Contacts.Count = 0 Then 'Use the calendar delegate grantor as the contact, else the current user.
                If icCalendarDelegateGrantor IsNot Nothing Then
                    icActivity.Contacts.Add(CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {icCalendarDelegateGrantor.ContactID})(0))
                Else
                    icActivity.Contacts.Add(CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {CurrentFramework.CurrentUser.ContactID})(0))
                End If
            End If

            ' The created activity is stored module-wide for callers to read after a True return.
            _lastCreatedActivity = icActivity.Create()
            Return True
        Catch ex As Exception
            ' Every exception that escapes the steps above is shown to the user in a modal box,
            ' together with its stack trace.
            MsgBox("PRIRALIN - 011 - Error in module CreateActivity_v5, line " & ex.Message & "error: " & ex.StackTrace, MsgBoxStyle.OkOnly)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when buildIdListOnly is True. Otherwise it returns whatever
    ''' CreateActivityFromTemplate returns for the same arguments.
    ''' </summary>
    Public Function CreateActivity(
                                    ByVal contacts As Object,
                                    ByVal groups As Object,
                                    ByVal companies As Object,
                                    ByVal startTime As Date,
                                    ByVal endTime As Date,
                                    ByVal activityType As Object,
                                    ByVal regarding As Object,
                                    ByVal buildIdListOnly As Boolean,
                                    Optional ByVal isPrivate As Boolean = False,
                                    Optional ByVal isMultiDay As Boolean = False,
                                    Optional ByVal multiDayItems As Integer = 0,
                                    Optional ByVal details As String = "",
                                    Optional ByVal calendarOwnerName As String = "",
                                    Optional ByVal ownerName As String = "",
                                    Optional ByVal isTimeless As Boolean = False,
                                    Optional ByVal location As String = "",
                                    Optional ByVal priority As String = "Low",
                                    Optional ByVal ownerUser As User = Nothing,
                                    Optional ByVal calendarOwner As User = Nothing,
                                    Optional ByVal opportunities As OpportunityList = Nothing,
                                    Optional ByVal attachmentPath As String = ""
                                ) As Activity
        Dim icResult As Activity = Nothing
        Dim ic_ids As StringBuilder

        ' The ID-only path reads contacts, groups, companies and opportunities, cast to their list
        ' types, and concatenates their IDs in that order. No activity is created and nothing is
        ' saved.
        If buildIdListOnly Then
            ic_ids = New StringBuilder()
            If contacts IsNot Nothing Then
                For i As Integer = 0 To CType(contacts, ICollection).Count - 1
                    If ic_ids.Length > 0 Then
                        ic_ids.Append("")
                    End If
                    ic_ids.Append("" & CType(contacts, ContactList)(i).ID.ToString() & "")
                Next
            End If
            If groups IsNot Nothing Then
                For i As Integer = 0 To CType(groups, ICollection).Count - 1
                    If ic_ids.Length > 0 Then
                        ic_ids.Append("")
                    End If
                    ic_ids.Append("" & CType(groups, GroupList)(i).ID.ToString() & "")
                Next
            End If
            If companies IsNot Nothing Then
                For i As Integer = 0 To CType(companies, ICollection).Count - 1
                    If ic_ids.Length > 0 Then
                        ic_ids.Append("")
                    End If
                    ic_ids.Append("" & CType(companies, CompanyList)(i).ID.ToString() & "")
                Next
            End If
            If opportunities IsNot Nothing Then
                For i As Integer = 0 To CType(opportunities, ICollection).Count - 1
                    If ic_ids.Length > 0 Then
                        ic_ids.Append("")
                    End If
                    ic_ids.Append("" & opportunities(i).ID.ToString() & "")
                Next
            End If
            Dim icQuery As String = "" & "" & ic_ids.ToString() & "" & "" & "" & ic_ids.ToString() & "" & "" & "" & ic_ids.ToString() & "" & "" & "" & ic_ids.ToString() & "" & ""
        Else
            ' Every argument except buildIdListOnly is passed through in SaveActivity's parameter
            ' order.
            icResult = CreateActivityFromTemplate(contacts, groups, companies, startTime, endTime, activityType, regarding, isPrivate, isMultiDay, multiDayItems, details, calendarOwnerName, ownerName, isTimeless, location, priority, ownerUser, calendarOwner, opportunities, attachmentPath)
        End If
        Return icResult
    End Function

End Module
End Namespace
