' Stand-in for the CRM host program's scheduling (not the host): activity templates that save as
' activity records, priorities and types, users' calendars opened to delegates, and attachments
' kept in a folder beside the data file. Written from this project's calls; where the project's
' copies call one member by two names, the stand-in answers to both.
Imports System.IO
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users

Namespace Act.Framework
    Partial Public Class ActFramework
        Public ReadOnly Property SupplementalFileManager As New SupplementalFileManager(Me)
        Public ReadOnly Property CalendarDelegates As New CalendarDelegateManager(Me)
        ' Data file: "Delegate <grantor> <delegate>", the grantor's calendar is open to the delegate.
        Friend ReadOnly Delegates As New List(Of String())

        ' Other names the project uses.
        Public ReadOnly Property LocalUser As User
            Get
                Return CurrentUser
            End Get
        End Property

        Public ReadOnly Property LocalCompany As ActivityManager
            Get
                Return Activities
            End Get
        End Property

        Public ReadOnly Property LocalCompanyWide As ContactManager
            Get
                Return Contacts
            End Get
        End Property

        Public ReadOnly Property SupplementalFiles As SupplementalFileManager
            Get
                Return SupplementalFileManager
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.Users
    Partial Public Class User
        Friend Framework As ActFramework
        ''' <summary>The reference the data file gives the user (its fourth column).</summary>
        Public Property Reference As String = ""

        Public ReadOnly Property Name As String
            Get
                Return UserName
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return UserName
            End Get
        End Property

        Public ReadOnly Property UserLogin As String
            Get
                Return UserName
            End Get
        End Property

        Public ReadOnly Property Guid As Guid
            Get
                Return ID
            End Get
        End Property

        ''' <summary>The user's own contact: the contact named as the user.</summary>
        Private Function OwnContact() As Contact
            Return Framework.All(Of Contact)(RecordType.Contact).FirstOrDefault(Function(c) String.Equals(c.ToString(), UserName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property ContactID As Guid
            Get
                Dim contact As Contact = OwnContact()
                Return If(contact Is Nothing, Guid.Empty, contact.ID)
            End Get
        End Property

        Public ReadOnly Property ContactName As String
            Get
                Dim contact As Contact = OwnContact()
                Return If(contact Is Nothing, UserName, contact.ToString())
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return UserName
        End Function
    End Class

    Partial Public Class UserManager
        Public Function GetUsers() As User()
            Return _framework.UserList.ToArray()
        End Function

        Public Function GetAllUsers() As User()
            Return GetUsers()
        End Function

        ''' <summary>The user of that log-in name; Nothing when there is none.</summary>
        Public Function GetUser(ByVal name As String) As User
            Return _framework.FindUser(name)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Partial Public Class Contact
        Public ReadOnly Property FullName As String
            Get
                Return ToString()
            End Get
        End Property
    End Class

    Partial Public Class ContactManager
        Public Function SelectMates(ByVal sort As Object, ByVal ids() As Guid) As ContactList
            Return GetContactsByID(sort, ids)
        End Function
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Partial Public MustInherit Class MutableEntity
        ' Other names the project uses for the record manager: the user, or the user's ID.
        Public WriteOnly Property GroupEntity As User
            Set(ByVal value As User)
                RecordManager = value
            End Set
        End Property

        Public WriteOnly Property AssignedFromGuid As Guid
            Set(ByVal value As Guid)
                RecordManager = Framework.Users.GetUser(value)
            End Set
        End Property
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    ''' <summary>A product line of an opportunity; the stand-in's opportunities have none.</summary>
    Public Class OpportunityProduct
    End Class
End Namespace

Namespace Act.Framework.Lookups
    Partial Public Class GroupLookup
        Public Function SortBy(ByVal sort() As Act.Shared.Collections.SortCriteria) As Groups.GroupList
            Return GetGroups(sort)
        End Function
    End Class
End Namespace

Namespace Act.Framework.CalendarDelegates
    ''' <summary>A user who has opened the calendar to the current user.</summary>
    Public Class CalendarDelegateGrantor
        Friend ReadOnly User As User

        Friend Sub New(ByVal user As User)
            Me.User = user
        End Sub

        Public ReadOnly Property ContactID As Guid
            Get
                Return User.ContactID
            End Get
        End Property
    End Class

    Public Class CalendarDelegateManager
        Private ReadOnly _framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        ''' <summary>The user of that ID as a grantor when the user's calendar is open to the current user; else Nothing.</summary>
        Public Function GetCalendarDelegateGrantor(ByVal userID As Guid) As CalendarDelegateGrantor
            Dim user As User = _framework.Users.GetUser(userID)
            If user Is Nothing OrElse Not _framework.Delegates.Exists(Function(d) String.Equals(d(0), user.UserName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(d(1), _framework.CurrentUser.UserName, StringComparison.OrdinalIgnoreCase)) Then Return Nothing
            Return New CalendarDelegateGrantor(user)
        End Function
    End Class
End Namespace

Namespace Act.Framework.SupplementalFiles
    ' What a file is attached to.
    Public Enum AttachmentMate
        File = 0
        Activity = 1
        History = 2
        Action = Activity
    End Enum

    Public Class Attachment
        Friend Sub New(ByVal fileName As String, ByVal displayName As String)
            Me.FileName = fileName
            Me.DisplayName = displayName
        End Sub

        ''' <summary>The host's copy of the file.</summary>
        Public ReadOnly Property FileName As String
        Public ReadOnly Property DisplayName As String
    End Class

    Public Class SupplementalFileManager
        Private ReadOnly _framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        ''' <summary>
        ''' Copies the file into the database's file folder (the data file's name plus ".files").
        ''' The stand-in always keeps a copy, whatever linkOnly says.
        ''' </summary>
        Public Function CreateAttachment(ByVal mate As AttachmentMate, ByVal path As String, ByVal displayName As String, ByVal linkOnly As Boolean) As Attachment
            Dim folder As String = _framework.DatabaseFile & ".files"
            Directory.CreateDirectory(folder)
            Dim copy As String = IO.Path.Combine(folder, Guid.NewGuid().ToString("N") & "-" & IO.Path.GetFileName(path))
            File.Copy(path, copy)
            Return New Attachment(copy, displayName)
        End Function

        Public Function CreateAttachmentFromFile(ByVal mate As AttachmentMate, ByVal path As String, ByVal displayName As String, ByVal linkOnly As Boolean) As Attachment
            Return CreateAttachment(mate, path, displayName, linkOnly)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Activities
    Public Enum StandardActivityPriority
        Low = 0
        Medium = 1
        High = 2
    End Enum

    Public Enum StandardActivityType
        Meeting
    End Enum

    Public Class ActivityPriority
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class ActivityType
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>How an activity repeats; the stand-in only records that it does.</summary>
    Public Class ActivityRecurSpec
    End Class

    Partial Public Class ActivityManager
        ''' <summary>A template on the current user's calendar.</summary>
        Public Function CreateActivityTemplate() As ActivityTemplate
            Return New ActivityTemplate(_framework, _framework.CurrentUser.ID)
        End Function

        ''' <summary>A template of that type and time on the calendar of the user of that ID.</summary>
        Public Function CreateActivityTemplate(ByVal type As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal userID As Guid) As ActivityTemplate
            Return New ActivityTemplate(_framework, userID) With {.ActivityType = type, .StartTime = startTime, .EndTime = endTime}
        End Function

        ''' <summary>A template of that subject and time on the calendar of the user of that ID.</summary>
        Public Function CreateAct(ByVal subject As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal userID As Guid) As ActivityTemplate
            Return New ActivityTemplate(_framework, userID) With {.Subject = subject, .StartTime = startTime, .EndTime = endTime}
        End Function

        Public Function GetActivityPriority(ByVal priority As StandardActivityPriority) As ActivityPriority
            Return New ActivityPriority(priority.ToString())
        End Function

        ''' <summary>The priority of that name (Low, Medium, High); Nothing for another name.</summary>
        Public Function GetActivityPriority(ByVal name As String) As ActivityPriority
            Dim priority As StandardActivityPriority
            If [Enum].TryParse(Trim(name), True, priority) AndAlso [Enum].IsDefined(GetType(StandardActivityPriority), priority) Then Return GetActivityPriority(priority)
            Return Nothing
        End Function

        Public Function GetPlannedFor(ByVal name As String) As ActivityPriority
            Return GetActivityPriority(name)
        End Function

        Public Function GetPriority(ByVal name As String) As ActivityPriority
            Return GetActivityPriority(name)
        End Function

        Public Function Add(ByVal subject As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal userID As Guid) As ActivityTemplate
            Return CreateAct(subject, startTime, endTime, userID)
        End Function

        Public Function GetActivityType(ByVal type As StandardActivityType) As ActivityType
            Return New ActivityType(type.ToString())
        End Function
    End Class

    ''' <summary>
    ''' A new activity: its settings wait here until Update (or Create, Save) saves it as an
    ''' activity record linked with its contacts, companies, groups and opportunities.
    ''' </summary>
    Public Class ActivityTemplate
        Private ReadOnly _framework As ActFramework
        Private ReadOnly _activity As Activity
        ' The user whose calendar holds the activity.
        Private _owner As Guid
        Private _opportunities As OpportunityList

        Friend Sub New(ByVal framework As ActFramework, ByVal owner As Guid)
            _framework = framework
            _activity = New Activity(framework)
            _owner = owner
        End Sub

        Public ReadOnly Property ID As Guid
            Get
                Return _activity.ID
            End Get
        End Property

        Public ReadOnly Property Contacts As New ContactList
        Public Property Companies As CompanyList
        Public Property Groups As GroupList
        Public Property Regarding As String = ""
        Public Property Details As String = ""
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property ActivityType As Object
        Public Property ActivityPriority As ActivityPriority
        Public Property IsPrivate As Boolean
        Public Property IsAllDay As Boolean
        Public Property DurationDays As Integer
        Public Property IsMultiDay As Boolean
        Public Property MultiDayItems As Integer
        Public Property IsTimeless As Boolean
        Public Property Location As String = ""
        Public Property Color As System.Drawing.Color
        Public Property RecurSpec As ActivityRecurSpec
        Public Property Attachment As Attachment
        Public Property Done As Boolean
        Public Property Reminder As Boolean
        ' An alarm, NotifyBefore minutes before the start.
        Public Property Notify As Boolean
        Public Property NotifyBefore As Integer
        Public Property Reference As String = ""
        Public Property Recurring As Boolean
        Public Property TableID As Object
        Public Property SecurityLevel As String = ""
        Public Property PositiveFeedback As Boolean
        Public Property BreakIntoHours As Integer

        ''' <summary>Puts the activity on the grantor's calendar.</summary>
        Public Property CalendarDelegateGrantor As CalendarDelegateGrantor
            Get
                Return _framework.CalendarDelegates.GetCalendarDelegateGrantor(_owner)
            End Get
            Set(ByVal value As CalendarDelegateGrantor)
                _owner = value.User.ID
            End Set
        End Property

        Public Property CalendarOwnerID As Guid
            Get
                Return _owner
            End Get
            Set(ByVal value As Guid)
                _owner = value
            End Set
        End Property

        ' Other names the project uses.
        Public ReadOnly Property Links As ContactList
            Get
                Return Contacts
            End Get
        End Property

        Public Property Subject As Object
            Get
                Return Regarding
            End Get
            Set(ByVal value As Object)
                Regarding = CStr(value)
            End Set
        End Property

        Public Property Note As String
            Get
                Return Details
            End Get
            Set(ByVal value As String)
                Details = value
            End Set
        End Property

        Public Property Priority As ActivityPriority
            Get
                Return ActivityPriority
            End Get
            Set(ByVal value As ActivityPriority)
                ActivityPriority = value
            End Set
        End Property

        Public Property PlannedFor As ActivityPriority
            Get
                Return ActivityPriority
            End Get
            Set(ByVal value As ActivityPriority)
                ActivityPriority = value
            End Set
        End Property

        Public Property ForeColor As System.Drawing.Color
            Get
                Return Color
            End Get
            Set(ByVal value As System.Drawing.Color)
                Color = value
            End Set
        End Property

        Public ReadOnly Property RegardingIDs As ContactList
            Get
                Return Contacts
            End Get
        End Property

        Public Property Description As String
            Get
                Return Details
            End Get
            Set(ByVal value As String)
                Details = value
            End Set
        End Property

        Public Property StartDate As Date
            Get
                Return StartTime
            End Get
            Set(ByVal value As Date)
                StartTime = value
            End Set
        End Property

        Public Property EndDate As Date
            Get
                Return EndTime
            End Get
            Set(ByVal value As Date)
                EndTime = value
            End Set
        End Property

        Public Property EnableNotifications As Boolean
            Get
                Return Notify
            End Get
            Set(ByVal value As Boolean)
                Notify = value
            End Set
        End Property

        Public Property OccursRepeatedly As Boolean
            Get
                Return Recurring
            End Get
            Set(ByVal value As Boolean)
                Recurring = value
            End Set
        End Property

        Public Property Completed As Boolean
            Get
                Return Done
            End Get
            Set(ByVal value As Boolean)
                Done = value
            End Set
        End Property

        Public Property ReminderEnabled As Boolean
            Get
                Return Reminder
            End Get
            Set(ByVal value As Boolean)
                Reminder = value
            End Set
        End Property

        Public Property AssignmentUser As CalendarDelegateGrantor
            Get
                Return CalendarDelegateGrantor
            End Get
            Set(ByVal value As CalendarDelegateGrantor)
                CalendarDelegateGrantor = value
            End Set
        End Property

        Public Sub SetCurrentUser(ByVal userID As Guid)
            _owner = userID
        End Sub

        Public Sub AddAttachment(ByVal attachment As Attachment)
            Me.Attachment = attachment
        End Sub

        Public Sub AddCompanies(ByVal companies As CompanyList)
            Me.Companies = companies
        End Sub

        Public Sub AddGroups(ByVal groups As GroupList)
            Me.Groups = groups
        End Sub

        Public Sub SetOpportunities(ByVal opportunities As OpportunityList)
            _opportunities = opportunities
        End Sub

        Public Sub InvokeLink(ByVal opportunities As OpportunityList)
            _opportunities = opportunities
        End Sub

        Public Sub AddOpportunities(ByVal opportunities As OpportunityList)
            _opportunities = opportunities
        End Sub

        ''' <summary>Saves the activity and gives it back.</summary>
        Public Function Create() As Activity
            Dim values As New Dictionary(Of String, Object) From {
                {"Regarding", Regarding}, {"Details", Details}, {"Start Date", StartTime}, {"End Date", EndTime},
                {"Type", If(ActivityType Is Nothing, "", ActivityType.ToString())}, {"Priority", If(ActivityPriority Is Nothing, "", ActivityPriority.Name)},
                {"Private", IsPrivate}, {"All Day", IsAllDay}, {"Days", DurationDays}, {"Multi Day", IsMultiDay}, {"Multi Day Items", MultiDayItems},
                {"Timeless", IsTimeless}, {"Location", Location}, {"Color", Color.ToArgb()}, {"Recurring", Recurring Or RecurSpec IsNot Nothing},
                {"Attachment", If(Attachment Is Nothing, "", Attachment.FileName)}, {"Done", Done}, {"Reminder", Reminder},
                {"Alarm", Notify}, {"Alarm Minutes", NotifyBefore}, {"Reference", Reference}, {"Table ID", TableID},
                {"Security Level", SecurityLevel}, {"Positive Feedback", PositiveFeedback}, {"Break Into Hours", BreakIntoHours},
                {"Scheduled For", _framework.Users.GetUser(_owner).UserName}, {"Scheduled By", _framework.CurrentUser.UserName}}
            For Each pair As KeyValuePair(Of String, Object) In values
                _activity.Pending(pair.Key) = pair.Value
            Next
            _framework.AddRecord(_activity, Contacts, Companies, Groups, _opportunities)
            _activity.Update()
            Return _activity
        End Function

        Public Sub Update()
            Create()
        End Sub

        Public Sub Save()
            Create()
        End Sub
    End Class
End Namespace
