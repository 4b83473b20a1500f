Imports System.Drawing
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Contacts
Imports Act.Framework.Histories
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users

Namespace ActivityScheduling
    Partial Friend Module AccessorSynchronizer

        ' The activity that TryCreateActivity created last.
        Private _lastCreatedActivity As Activity

        ''' <summary>The add-in's folder, where attachment bytes are written before they are attached.</summary>
        Public ReadOnly Property CurrentApplicationPath As String
            Get
                ' Returns the folder that holds the running assembly, without a trailing
                ' separator, which is why CreateActivity appends a backslash before the attachment
                ' name.
                Return My.Application.Info.DirectoryPath
            End Get
        End Property

        ''' <summary>The text with every kind of line break made a carriage return and line feed.</summary>
        Public Function FixLineFeeds(ByVal text As Object) As String
            ' The order of the three replacements matters: CRLF pairs are first collapsed to LF,
            ' so the later CR step does not turn each pair into two breaks. For example
            ' "a\rb\r\nc" becomes "a\rb\nc", then "a\nb\nc", and finally "a\r\nb\r\nc".
            Return Replace(Replace(Replace(ToText(text), vbCrLf, vbLf), vbCr, vbLf), vbLf, vbCrLf)
        End Function

        ''' <summary>The user whose name or contact name this is, ignoring case; Nothing when there is none.</summary>
        Public Function GetUserByName(ByVal name As String) As User
            ' Users are checked in the order GetUsers returns them, so when two users share a name
            ' the earlier one is returned.
            For Each candidate As User In CurrentFramework.Users.GetUsers()
                ' Both the login name and the contact name are compared after passing through
                ' GetValueAsString. Because Or does not short-circuit, both comparisons run for
                ' every candidate.
                If GetValueAsString(candidate.Name) = GetValueAsString(name) Or GetValueAsString(candidate.ContactName) = GetValueAsString(name) Then Return candidate
            Next
            ' TryCreateActivity reads .Name from this result inside a Try, so a Nothing here makes
            ' it fall through to its next lookup.
            Return Nothing
        End Function

        ''' <summary>The first contact whose field meets the value; Nothing when none does.</summary>
        Public Function FindContact(ByVal field As Object, ByVal value As Object, ByVal [operator] As OperatorEnum) As Contact
            ' TryCreateActivity calls this with the field "fullname" and EqualTo to resolve names
            ' that matched no user.
            Dim found As ContactList = FindContactsByField(field, value, [operator])
            ' Both a Nothing result and an empty list give Nothing, so callers only need to test
            ' the return value.
            If found Is Nothing OrElse found.Count = 0 Then Return Nothing
            Return found(0)
        End Function

        ''' <summary>TryCreateActivity, giving back the activity it created; Nothing when it failed.</summary>
        Public Function CreateActivityFromTemplate(ByVal contacts As Object, ByVal groups As Object, ByVal companies As Object, ByVal startDate As Date, ByVal endDate As Date, ByVal activityType As Object, ByVal tableID As Object, ByVal recurring As Boolean, ByVal isPreCompletedMultiDayActivity As Boolean, ByVal breakIntoHours As Integer, ByVal regarding As String, ByVal ownerName As String, ByVal userName As String, ByVal reminderEnabled As Boolean, ByVal location As String, ByVal priority As String, ByVal currentUser As User, ByVal assignedUser As User, ByVal opportunities As OpportunityList, ByVal attachmentPath As String) As Activity
            ' _lastCreatedActivity is read only after a successful call, so a failed attempt
            ' returns Nothing instead of an activity left over from an earlier call.
            If Not TryCreateActivity(contacts, groups, companies, startDate, endDate, activityType, tableID, recurring, isPreCompletedMultiDayActivity, breakIntoHours, regarding, ownerName, userName, reminderEnabled, location, priority, currentUser, assignedUser, opportunities, attachmentPath) Then Return Nothing
            ' This relies on TryCreateActivity assigning the field just before it returns True.
            Return _lastCreatedActivity
        End Function

        ' Histories and their attachments.
        Public Function GetHistoryManager(ByVal framework As ActFramework) As HistoryManager
            Return framework.Histories
        End Function

        Public Function GetHistoryType(ByVal manager As HistoryManager, ByVal key As Object) As HistoryType
            ' The key is converted with CStr before the lookup, so callers may pass any value that
            ' converts to text.
            Return manager.GetHistoryType(CStr(key))
        End Function

        Public Function GetHistoryTypeName(ByVal type As HistoryType) As String
            Return type.Name
        End Function

        Public Function CreateHistory(ByVal manager As HistoryManager, ByVal contacts As Object, ByVal owner As Object, ByVal type As HistoryType, ByVal isPrivate As Boolean, ByVal startTime As Date, ByVal endTime As Date, ByVal regarding As Object, ByVal details As Object, ByVal attachment As Attachment) As History
            Return manager.CreateHistory(contacts, owner, type, isPrivate, startTime, endTime, regarding, details, attachment)
        End Function

        ' Links a history with the records of a list before it is saved.
        Public Sub AddGroups(ByVal history As History, ByVal groups As Object)
            ' The groups value is cast to IEnumerable, so a value that cannot be enumerated throws
            ' InvalidCastException. Links made here are stored only when SaveHistory runs
            ' afterwards.
            history.LinkRecords(CType(groups, IEnumerable))
        End Sub

        Public Sub AddCompanies(ByVal history As History, ByVal companies As Object)
            history.LinkRecords(CType(companies, IEnumerable))
        End Sub

        Public Sub AddOpportunities(ByVal history As History, ByVal opportunities As Object)
            history.LinkRecords(CType(opportunities, IEnumerable))
        End Sub

        Public Sub SaveHistory(ByVal history As History)
            ' Update is what stores the history. Call it after every AddGroups, AddCompanies and
            ' AddOpportunities call, or those links are not saved with it.
            history.Update()
        End Sub

        Public Function GetHistoryId(ByVal history As History) As Guid
            Return history.ID
        End Function

        Public Function GetSupplementalFileManager(ByVal framework As ActFramework) As SupplementalFileManager
            Return framework.SupplementalFileManager
        End Function

        Public Function CreateAttachment(ByVal manager As SupplementalFileManager, ByVal mate As AttachmentMate, ByVal path As Object, ByVal displayName As String, ByVal linkOnly As Boolean) As Attachment
            ' displayName is the name shown for the attachment, and path is the file it refers to.
            ' CreateActivity passes the de-duplicated disk path as the path and the caller's
            ' original name as the display name.
            Return manager.CreateAttachment(mate, CStr(path), displayName, linkOnly)
        End Function

        Public Function GetAttachmentName(ByVal attachment As Attachment) As String
            Return attachment.FileName
        End Function

        Public Function GetFileName(ByVal path As Object) As String
            ' Only the last path segment is kept. For example "C:\App\report.pdf" gives
            ' "report.pdf".
            Return IO.Path.GetFileName(CStr(path))
        End Function

        Public Function FormatText(ByVal path As String) As String
            ' This returns the same value as GetFileName, but it takes a String instead of an
            ' Object.
            Return IO.Path.GetFileName(path)
        End Function

        Public Function GetFileLength(ByVal file As IO.FileInfo) As Long
            Return file.Length
        End Function

        ''' <summary>A file size as text: bytes, KB or MB.</summary>
        Public Function LengthToText(ByVal size As Long) As String
            ' Anything under 1024 is shown as whole bytes. For example 1023 gives "1023 bytes".
            If size < 1024 Then Return size & " bytes"
            ' This covers sizes from 1024 up to just under 1 MiB. For example 1536 / 1024 = 1.5,
            ' which gives "1.5 KB".
            If size < 1048576 Then Return Format(size / 1024, "0.0") & " KB"
            ' At 1048576 and above the size is shown in MB with one decimal place. For example
            ' 1048576 gives "1.0 MB", and 3670016 gives "3.5 MB".
            Return Format(size / 1048576, "0.0") & " MB"
        End Function

        ' Contacts and users.
        Public Function GetContactManager(ByVal framework As ActFramework) As ContactManager
            Return framework.Contacts
        End Function

        Public Function GetContactsById(ByVal manager As ContactManager, ByVal sort As Object, ByVal ids() As Guid) As ContactList
            ' The callers in TryCreateActivity pass Nothing as the sort and then read element (0),
            ' so an ID that finds no contact throws there.
            Return manager.GetContactsByID(sort, ids)
        End Function

        Public Function GetUserContactId(ByVal user As User) As Guid
            Return user.ContactID
        End Function

        Public Function GetAllUsers(ByVal manager As UserManager) As User()
            Return manager.GetAllUsers()
        End Function

        Public Function GetUserName(ByVal user As User) As String
            Return user.Name
        End Function

        Public Function GetUserFullName(ByVal user As User) As String
            Return user.ContactName
        End Function

        Public Function GetUserId(ByVal user As User) As Guid
            Return user.ID
        End Function

        Public Function GetCalendarDelegateManager(ByVal framework As ActFramework) As CalendarDelegateManager
            Return framework.CalendarDelegates
        End Function

        Public Function GetDelegateGrantor(ByVal manager As CalendarDelegateManager, ByVal userID As Guid) As CalendarDelegateGrantor
            ' The grantor returned here is what TryCreateActivity assigns as the template's
            ' AssignmentUser.
            Return manager.GetCalendarDelegateGrantor(userID)
        End Function

        ' Activity templates and their settings.
        Public Function CreateActivityTemplate(ByVal manager As ActivityManager) As ActivityTemplate
            Return manager.CreateActivityTemplate()
        End Function

        Public Function CreateDelegatedActivityTemplate(ByVal manager As ActivityManager, ByVal type As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal userID As Guid) As ActivityTemplate
            ' This overload fills in the type, the times and the user when the template is
            ' created, so the separate setters are not needed for those values.
            Return manager.CreateActivityTemplate(type, startTime, endTime, userID)
        End Function

        Public Function GetTemplateContacts(ByVal template As ActivityTemplate) As ContactList
            Return template.Contacts
        End Function

        ''' <summary>Adds a contact, or every contact of a list or an array; Nothing adds none.</summary>
        Public Sub AddContacts(ByVal target As ContactList, ByVal contacts As Object)
            ' A Nothing argument is allowed and adds no contacts.
            If contacts Is Nothing Then Return
            ' A single Contact is added directly instead of being enumerated.
            If TypeOf contacts Is Contact Then
                target.Add(CType(contacts, Contact))
                Return
            End If
            ' Any other value is cast to IEnumerable and each item to Contact. A non-enumerable
            ' value, or an element that is not a Contact, throws InvalidCastException partway
            ' through, and the contacts already added stay in the list.
            For Each item As Contact In CType(contacts, IEnumerable)
                target.Add(item)
            Next
        End Sub

        Public Sub SetDetails(ByVal template As ActivityTemplate, ByVal details As String)
            template.Details = details
        End Sub

        Public Sub SetStartTime(ByVal template As ActivityTemplate, ByVal value As Date)
            template.StartTime = value
        End Sub

        Public Sub SetEndTime(ByVal template As ActivityTemplate, ByVal value As Date)
            template.EndTime = value
        End Sub

        Public Sub SetRegarding(ByVal template As ActivityTemplate, ByVal regarding As Object)
            template.Regarding = ToText(regarding)
        End Sub

        Public Sub SetPrivate(ByVal template As ActivityTemplate, ByVal value As Boolean)
            template.IsPrivate = value
        End Sub

        Public Sub SetAlarm(ByVal template As ActivityTemplate, ByVal value As Boolean)
            template.Notify = value
        End Sub

        Public Sub SetAlarmLeadTime(ByVal template As ActivityTemplate, ByVal minutes As Integer)
            ' The value is a number of minutes before the start, and it matters only when SetAlarm
            ' has turned notification on.
            template.NotifyBefore = minutes
        End Sub

        Public Sub SetLocation(ByVal template As ActivityTemplate, ByVal location As String)
            template.Location = location
        End Sub

        Public Sub SetActivityType(ByVal template As ActivityTemplate, ByVal type As Object)
            template.ActivityType = type
        End Sub

        Public Sub SetRecurrence(ByVal template As ActivityTemplate, ByVal recurrence As ActivityRecurSpec)
            template.RecurSpec = recurrence
        End Sub

        Public Function GetPriority(ByVal manager As ActivityManager, ByVal priority As StandardActivityPriority) As ActivityPriority
            ' This converts a standard priority enum value into the priority object that
            ' SetPriority expects.
            Return manager.GetActivityPriority(priority)
        End Function

        Public Sub SetPriority(ByVal template As ActivityTemplate, ByVal priority As ActivityPriority)
            template.ActivityPriority = priority
        End Sub

        Public Function ColorFromArgb(ByVal argb As Integer) As Color
            ' The integer is read as ARGB, with alpha in the top byte. For example -65536 is
            ' &HFFFF0000, which is opaque red.
            Return Color.FromArgb(argb)
        End Function

        Public Sub SetColor(ByVal template As ActivityTemplate, ByVal value As Color)
            template.Color = value
        End Sub

        Public Sub SaveTemplate(ByVal template As ActivityTemplate)
            ' Update stores the template. Every setter call must come before it.
            template.Update()
        End Sub

        Public Function GetTemplateId(ByVal template As ActivityTemplate) As Guid
            Return template.ID
        End Function

        ' Small conversions and errors.
        Public Function TrimText(ByVal text As String) As String
            ' The Visual Basic Trim returns an empty string for Nothing, so this never returns
            ' Nothing.
            Return Trim(text)
        End Function

        Public Function GetLength(ByVal text As String) As Integer
            ' Len returns 0 for Nothing, so the empty-text check does not need a separate null
            ' test.
            Return Len(text)
        End Function

        Public Function GetErrorMessage(ByVal ex As Exception) As String
            Return ex.Message
        End Function

        Public Function GetErrorSource(ByVal ex As Exception) As String
            ' This returns the stack trace rather than Exception.Source. It is Nothing for an
            ' exception that was never thrown.
            Return ex.StackTrace
        End Function

        Public Sub Pause(ByVal milliseconds As Integer)
            ' The calling thread blocks for the whole delay. On the UI thread the window stops
            ' responding until the delay ends. A negative value other than -1 throws
            ' ArgumentOutOfRangeException.
            Threading.Thread.Sleep(milliseconds)
        End Sub

    End Module
End Namespace
