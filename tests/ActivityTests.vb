Imports System.Reflection
Imports Xunit
Imports Act.Framework
Imports Act.Framework.Database
Imports Act.Framework.Lookups
Imports ActivityScheduling
Imports AH = ActivityScheduling.ActivityHelpers

' Histories, activities, lookups and field definitions of ActivityHelpers, over the host stand-in.
' What a job saved is read back from the data file after LogOff.
Public Class ActivityTests
    ' The numbered tables go to the host's database server.
    Implements IClassFixture(Of SqlServerFixture)

    ' Pat's calendar is open to Chris; Sam has a reference; Dana has an e-mail address.
    Private Const Extra As String =
        "User" & vbTab & "Sam" & vbTab & "sam" & vbTab & "ADM-7" & vbLf &
        "Contact" & vbTab & vbTab & "Contact=Sam" & vbLf &
        "Delegate" & vbTab & "Pat" & vbTab & "Chris" & vbLf &
        "Field" & vbTab & "Contact" & vbTab & "[User_NEW_EMAIL_ADDRESS]" & vbTab & "Email" & vbTab & "64" & vbLf &
        "Contact" & vbTab & vbTab & "Contact=Dana Lee" & vbTab & "[User_NEW_EMAIL_ADDRESS]=dana@example.com" & vbLf &
        "PickList" & vbTab & "Regions" & vbTab & "North" & vbTab & "South" & vbLf &
        "Field" & vbTab & "Contact" & vbTab & "Region" & vbTab & "Character" & vbTab & "16" & vbTab & "PickList=Regions" & vbTab & "Mask=>LL" & vbLf &
        "Field" & vbTab & "Opportunity" & vbTab & "Margin" & vbTab & "Decimal" & vbTab & "12" & vbTab & "Decimals=10,2" & vbLf

    ''' <summary>
    ''' Logs on with the Extra lines and hands the session to PRIRALIN.BootstrapManager. The helpers
    ''' below fetch the framework through PRIRALIN.GetActFramework, so this call has to come first.
    ''' </summary>
    Private Shared Function LogOn() As ActFramework
        Dim framework As ActFramework = WindowTests.LogOnToSample(Extra)
        PRIRALIN.BootstrapManager(framework)
        ' The module keeps the users of its first scheduling call for good; each test logs on anew.
        GetType(AH).GetField("_cachedDelegates", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        ' The caller keeps this reference for SaveAll.
        Return framework
    End Function

    ''' <summary>
    ''' Same ID scheme as the accessor tests. ID(11) ends in ...0011, and a suffix of 100 or more
    ''' makes the Guid constructor throw.
    ''' </summary>
    Private Shared Function ID(ByVal last As Integer) As Guid
        Return New Guid("6a1f0d6e-0000-4000-8000-0000000000" & last.ToString("00"))
    End Function

    ''' <summary>
    ''' Converts each two-digit suffix with ID before the lookup. For example, Contacts(11, 12)
    ''' fetches both sample contacts in a single call.
    ''' </summary>
    Private Shared Function Contacts(ByVal ParamArray last() As Integer) As Contacts.ContactList
        Return PRIRALIN.GetActFramework().Contacts.GetContactsByID(Nothing, Array.ConvertAll(last, AddressOf ID))
    End Function

    ''' <summary>
    ''' LogOff writes the session to the data file. All lines are read only after that.
    ''' </summary>
    Private Shared Function SaveAll(ByVal framework As ActFramework) As String()
        framework.LogOff()
        Return IO.File.ReadAllLines(framework.DatabaseFile)
    End Function

    ' The saved fields of the record with that ID, or of the first one of that type with that field value.
    Private Shared Function Saved(ByVal lines() As String, ByVal key As String) As Dictionary(Of String, String)
        ' Matches a line whose second tab column is the key, meaning a record ID. For Activity
        ' lines it also accepts the key as a whole tab-delimited column, such as
        ' "Regarding=Visit". The first match wins.
        Dim parts() As String = lines.First(Function(l) l.Split(ControlChars.Tab)(1) = key OrElse (l.StartsWith("Activity") AndAlso l.Contains(ControlChars.Tab & key & ControlChars.Tab))).Split(ControlChars.Tab)
        ' Each column from the third onward is split at its first "=", so a value may itself
        ' contain "=". ToDictionary throws if a line repeats a field name.
        Dim fields As Dictionary(Of String, String) = parts.Skip(2).ToDictionary(Function(p) p.Substring(0, p.IndexOf("="c)), Function(p) p.Substring(p.IndexOf("="c) + 1))
        ' Adds the record's own ID from the second column, so tests can pass it on to Links.
        fields("ID") = parts(1)
        Return fields
    End Function

    ' The last two digits of every record linked with the one of that ID, in order.
    Private Shared Function Links(ByVal lines() As String, ByVal key As String) As String
        ' Takes each Link line that mentions the key, removes the key, and keeps the last
        ' remaining tab column as the other record's ID.
        Dim others = lines.Where(Function(l) l.StartsWith("Link") AndAlso l.Contains(key)).Select(Function(l) l.Replace(key, "").Trim().Split(ControlChars.Tab).Last())
        ' Sample IDs shrink to their last two digits, and any other ID shows as "new". Sorting
        ' makes the result independent of link order. For example, links to ID(21) and ID(1) give
        ' "01,21".
        Return String.Join(",", others.Select(Function(o) If(o.StartsWith("6a1f0d6e"), o.Substring(o.Length - 2), "new")).OrderBy(Function(o) o))
    End Function

    ''' <summary>
    ''' Looks the field up by Name through the collection's indexer.
    ''' </summary>
    Private Shared Function Field(ByVal type As RecordType, ByVal name As String) As FieldDescriptor
        Return PRIRALIN.GetActFramework().Fields.GetFields(type)(name)
    End Function

    ' One test a job.

    <Fact>
    Public Sub LogsAFileAsAHistoryWithItsLinks()
        Dim framework As ActFramework = LogOn()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "minutes")
        ' The duration of 90 seconds gives an End value one and a half minutes after the start.
        ' The saved Attachment field holds a path to a copy with the original content.
        Dim historyID As String = AH.RecordAttachmentHistory(Contacts(11), file, #3/1/2024 9:00:00 AM#, "Kick-off", "notes", "Meeting", framework.Groups.GetGroupsByID(Nothing, {ID(21)}), framework.Companies.GetCompaniesByID(Nothing, {ID(1)}), Nothing, 90)
        Dim lines() As String = SaveAll(framework)
        Dim history = Saved(lines, New Guid(historyID).ToString())
        Assert.Equal({"Kick-off", "Meeting", CStr(#3/1/2024 9:01:30 AM#)}, {history("Regarding"), history("Type"), history("End")})
        Assert.Equal("minutes", IO.File.ReadAllText(history("Attachment")))
        ' The history is linked to the company, the contact and the group passed in.
        Assert.Equal("01,11,21", Links(lines, historyID))
    End Sub

    <Fact>
    Public Sub SchedulesOnTheCalendarOfAUserWhoGrantsAccess()
        Dim framework As ActFramework = LogOn()
        ' The lowercase user name still matches the delegating user, so the lookup ignores case.
        ' The logged-on user is saved as Scheduled By.
        Dim activityID As Guid = AH.CreateActivity(Contacts(11), #4/2/2024 10:00:00 AM#, #4/2/2024 11:00:00 AM#, "Call", "Agenda", "Room 1", regarding:="Review", scheduleForUser:="pat")
        ' Scheduling for the logged-on user's own name needs no delegation, and the activity stays
        ' on that user's own calendar.
        Assert.True(AH.ScheduleActivityForUsers(Contacts(12), #4/3/2024 10:00:00 AM#, #4/3/2024 11:00:00 AM#, "Call", "Agenda", regarding:="Own", scheduleForUser:="Chris"))
        Dim lines() As String = SaveAll(framework)
        Dim delegated = Saved(lines, activityID.ToString())
        Assert.Equal({"Pat", "Chris", "Review", "Call", "Room 1"}, {delegated("Scheduled For"), delegated("Scheduled By"), delegated("Regarding"), delegated("Type"), delegated("Location")})
        Assert.Equal("11", Links(lines, activityID.ToString()))
        Assert.Equal("Chris", Saved(lines, "Regarding=Own")("Scheduled For"))
    End Sub

    <Fact>
    Public Sub CreatesARendezVousWithAttachmentAndLinks()
        Dim framework As ActFramework = LogOn()
        ' The attachment is written into the temp folder under the given name. The file is deleted
        ' before the call, so the name is free, and deleted again after it.
        Dim temp As String = IO.Path.Combine(IO.Path.GetTempPath(), "ah-test-plan.txt")
        IO.File.Delete(temp)
        Assert.True(AH.CreateActRendezVous(Contacts(11, 12), #5/6/2024 2:00:00 PM#, #5/6/2024 3:00:00 PM#, "Visit", "Site A", True, True, 15, "Bring samples", False, "High", "REF-1", "ADM-7",
                                           New Byte() {65, 66}, "ah-test-plan.txt", Nothing, framework.Companies.GetCompaniesByID(Nothing, {ID(2)}), framework.Groups.GetGroupsByID(Nothing, {ID(22)}), framework.Opportunities.GetOpportunitiesByID(Nothing, {ID(32)})))
        IO.File.Delete(temp)
        Dim lines() As String = SaveAll(framework)
        Dim visit = Saved(lines, "Regarding=Visit")
        Assert.Equal({"Sam", "Site A", "True", "True", "15", "High", "REF-1", "Bring samples", CStr(Color.Black.ToArgb())},
                     {visit("Scheduled For"), visit("Location"), visit("Done"), visit("Alarm"), visit("Alarm Minutes"), visit("Priority"), visit("Reference"), visit("Details"), visit("Color")})
        Assert.Equal("AB", IO.File.ReadAllText(visit("Attachment")))
        ' The activity is linked to both contacts and to the company, group and opportunity passed
        ' in.
        Assert.Equal("02,11,12,22,32", Links(lines, visit("ID")))
    End Sub

    <Fact>
    Public Sub ATakenAttachmentNameGetsItsNumberBeforeTheExtension()
        LogOn()
        Dim temp As String = IO.Path.GetTempPath()
        Try
            ' Each name is taken first. The new attachment gets "(file1" before the extension, or
            ' at the end when the name has none.
            For Each name As String In {"ah-test-plan.docx", "ah-test-plan"}
                IO.File.WriteAllText(temp & name, "taken")
                Assert.True(AH.CreateActRendezVous(Contacts(11), #5/6/2024 2:00:00 PM#, #5/6/2024 3:00:00 PM#, "Visit", "Site A", filedata:=New Byte() {65, 66}, filedescription:=name))
            Next
            Assert.Equal({"AB", "AB"}, {IO.File.ReadAllText(temp & "ah-test-plan(file1.docx"), IO.File.ReadAllText(temp & "ah-test-plan(file1")})
        Finally
            ' Deletes the taken and the numbered names so the shared temp folder is left clean.
            For Each name As String In {"ah-test-plan.docx", "ah-test-plan(file1.docx", "ah-test-plan", "ah-test-plan(file1"}
                IO.File.Delete(temp & name)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub CreatesAnActivityForAnOwnerAndAttendeeList()
        Dim framework As ActFramework = LogOn()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "agenda")
        Assert.True(AH.SaveActivity(Nothing, framework.Groups.GetGroupsByID(Nothing, {ID(21)}), Nothing, #6/3/2024 9:00:00 AM#, #6/3/2024 10:00:00 AM#, Nothing, "Planning",
                                    calendarOwnerName:="Pat", ownerName:="Chris;Pat;dana@example.com;" & ID(13).ToString() & ";nobody", location:="HQ", priority:="High", attachmentPath:=file))
        Assert.Null(AH.CreateActivity(Contacts(11), Nothing, Nothing, #6/4/2024 9:00:00 AM#, #6/4/2024 10:00:00 AM#, "Call", "Listed", True))
        ' Passing False returns the new Activity object itself, with the start time given.
        Dim made As Activities.Activity = AH.CreateActivity(Contacts(11), Nothing, Nothing, #6/5/2024 9:00:00 AM#, #6/5/2024 10:00:00 AM#, "Call", "Made", False)
        Assert.Equal(#6/5/2024 9:00:00 AM#, made.StartDate)
        Dim lines() As String = SaveAll(framework)
        Dim planning = Saved(lines, "Regarding=Planning")
        Assert.Equal({"Pat", "Meeting", "High", "HQ", "agenda"}, {planning("Scheduled For"), planning("Type"), planning("Priority"), planning("Location"), IO.File.ReadAllText(planning("Attachment"))})
        Assert.Equal("13,15,21,new", Links(lines, planning("ID")))
        Assert.DoesNotContain(lines, Function(l) l.Contains("Regarding=Listed"))
        Assert.Equal("Made", Saved(lines, made.ID.ToString())("Regarding"))
    End Sub

    <Fact>
    Public Sub AnAttendeeAfterASpaceIsFoundByHisEMailAddress()
        Dim framework As ActFramework = LogOn()
        ' An entry after a space still resolves by e-mail address. The only link is that contact,
        ' without the user's own contact.
        Assert.True(AH.SaveActivity(Nothing, Nothing, Nothing, #6/3/2024 9:00:00 AM#, #6/3/2024 10:00:00 AM#, Nothing, "Spaced", ownerName:="Chris; dana@example.com"))
        Dim lines() As String = SaveAll(framework)
        Assert.Equal("new", Links(lines, Saved(lines, "Regarding=Spaced")("ID")))
    End Sub

    <Fact>
    Public Sub FindsContactsByOneFieldAndSplitsCriteriaFromSorting()
        LogOn()
        ' The field name is passed in brackets, exactly as the Extra line defines it.
        Assert.Equal("Dana Lee", AH.FindContactsByField("[User_NEW_EMAIL_ADDRESS]", "dana@example.com").Single().ToString())
        Dim city As New Criteria(LogicalOperator.None, 0, 0, PRIRALIN.GetActFramework().Lookups.GetCriteriaColumn(Field(RecordType.Contact, "City")), OperatorEnum.EqualTo, "Boston")
        Dim sort As New Act.Shared.Collections.SortCriteria(Field(RecordType.Contact, "City"), ComponentModel.ListSortDirection.Ascending)
        ' ConvertToArrayList drops the SortCriteria even when it comes first, and keeps only the
        ' criterion.
        Assert.Equal(New Criteria() {city}, CType(AH.ConvertToArrayList(New Object() {sort, city}, False, False, False), Criteria()))
    End Sub

    <Fact>
    Public Sub FindsTheActivitiesThatOverlapAWindow()
        LogOn()
        Dim activityID As Guid = AH.CreateActivity(Contacts(11), #4/2/2024 10:00:00 AM#, #4/2/2024 11:00:00 AM#, "Call", "Agenda", "Room 1", regarding:="Review")
        ' A window that starts partway through the activity still returns it, so overlapping
        ' activities count, not only those that start inside the window.
        Assert.Equal(activityID, AH.GetActivitiesBetween(#4/2/2024 10:30:00 AM#, #4/2/2024 12:00:00 PM#).Single().ID)
    End Sub

    <Fact>
    Public Sub ReadsAndChangesFieldDefinitionAttributes()
        ' Extra gives Region a pick list and a mask, and gives Margin a precision and scale. These
        ' are the starting values read below.
        Dim framework As ActFramework = LogOn()
        Dim contact As AH.ProcessContext = AH.ProcessContext.Contact
        Dim deal As AH.ProcessContext = AH.ProcessContext.Opportunity
        Assert.Equal("Regions", AH.GetPickListName("Region", contact))
        Assert.Equal({"North", "South"}, AH.GetPickListValues("Region", contact))
        Assert.Equal(">LL", AH.GetMaskValue("Region", contact))
        Assert.Equal({10, 2}, {AH.GetDecimalPrecision("Margin", deal), AH.GetDecimalScale("Margin", deal)})
        Assert.Equal(40, AH.SetFieldLength("Region", contact, 40))
        Assert.Equal("LLL", AH.ApplyMask("Region", contact, "LLL"))
        Assert.Equal(12, AH.ApplyDecimalPrecision("Margin", deal, 12, 4))
        Assert.Equal("South", AH.ApplyDefaultValue("Region", contact, "South"))
        Assert.Equal({40, 12, 4}, {Field(RecordType.Contact, "Region").Length, AH.GetDecimalPrecision("Margin", deal), AH.GetDecimalScale("Margin", deal)})
        Assert.Equal("South", CType(Field(RecordType.Contact, "Region").Attributes(GetType(DefaultValueAttribute)), DefaultValueAttribute).Value)
        Assert.Contains(SaveAll(framework), Function(l) l.StartsWith("Field" & vbTab & "Contact" & vbTab & "Region" & vbTab & "Character" & vbTab & "40" & vbTab) AndAlso l.Contains("Mask=LLL") AndAlso l.Contains("Default=South"))
    End Sub

    <Fact>
    Public Sub CreatesUpdatesAndRegistersFieldDefinitions()
        Dim framework As ActFramework = LogOn()
        Dim contact As AH.ProcessContext = AH.ProcessContext.Contact
        ' Creating the field with all four flags set produces a contact field descriptor that is
        ' primary and keeps history.
        Assert.True(AH.ApplyFieldSettings("Nickname", contact, AH.DataKind.Character, True, True, True, True, "Regions", 24, "Nick", ">L", 0, 0))
        Dim nickname As FieldDescriptor = Field(RecordType.Contact, "Nickname")
        Assert.IsType(Of Contacts.ContactFieldDescriptor)(nickname)
        Assert.Equal({"Character", "24", "Regions", ">L", "True"}, {nickname.FieldDataType.ToString(), CStr(nickname.Length), AH.GetPickListName("Nickname", contact), AH.GetMaskValue("Nickname", contact), CStr(nickname.IsPrimary And nickname.KeepsHistory)})
        Assert.Equal("Town", AH.RenameField("City", "Town", contact))
        ' The second rename finds the field by its current display name, while the descriptor's
        ' Name stays "City".
        Assert.Equal("Ville", AH.RenameField("Town", "Ville", contact))
        Assert.Equal("Ville", Field(RecordType.Contact, "City").DisplayName)
        Assert.Equal("Home", AH.AddAddressTemplate("Home", contact))
        Assert.Equal("Mobile", AH.AddPhoneTemplate("Mobile", contact))
        ' The AddressGroup kind makes a company address template named "Work", not a field.
        ' Templates are listed in the order they were added.
        Assert.True(AH.ApplyFieldSettings("Work", AH.ProcessContext.Company, AH.DataKind.AddressGroup, True, False, False, False, "", 0, "", "", 0, 0))
        Assert.Equal({"Address Contact Home", "Phone Contact Mobile", "Address Company Work"}, framework.Templates.Select(Function(t) t.GetType().Name.Replace("Template", " ") & t.RecordType.ToString() & " " & t.Name))
    End Sub

    <Fact>
    Public Sub ClassifiesFieldTypesAndValues()
        LogOn()
        Assert.Equal({GetType(Decimal), GetType(DateTime), GetType(String)}, {AH.GetClrType(Field(RecordType.Opportunity, "Total")), AH.GetClrType(Field(RecordType.Contact, "Birth Date")), AH.GetClrType(Field(RecordType.Contact, "City"))})
        ' A Double value is classed as Decimal, while a Decimal value is classed as String.
        Assert.Equal({AH.DataKind.Int32, AH.DataKind.Decimal, AH.DataKind.DateTime, AH.DataKind.Boolean, AH.DataKind.String}, {AH.GetKindOfValue(5), AH.GetKindOfValue(2.5), AH.GetKindOfValue(Now), AH.GetKindOfValue(True), AH.GetKindOfValue(2.5D)})
    End Sub

    ' Rules and error paths.

    <Fact>
    Public Sub AHistoryWithoutContactsGoesToTheUsersOwnContactAndAMissingFileGivesTheReport()
        Dim framework As ActFramework = LogOn()
        Dim file As String = IO.Path.GetTempFileName()
        ' With no contacts, the history is linked to record ID(14).
        Dim historyID As String = AH.RecordAttachmentHistory(Nothing, file, #3/1/2024 9:00:00 AM#, Nothing, Nothing, "Call", Nothing, Nothing, Nothing, 0)
        ' A missing file gives a report that names the path, and no history is saved.
        Dim report As String = AH.RecordAttachmentHistory(Contacts(11), file & ".gone", #3/1/2024 9:00:00 AM#, "Lost", Nothing, "Call", Nothing, Nothing, Nothing, 0)
        Assert.Contains(".gone", report)
        Dim lines() As String = SaveAll(framework)
        Assert.Equal("14", Links(lines, New Guid(historyID).ToString()))
        Assert.DoesNotContain(lines, Function(l) l.Contains("Regarding=Lost"))
    End Sub

    <Fact>
    Public Sub AFailedActivityGivesAnEmptyIDAndSavesNothing()
        Dim framework As ActFramework = LogOn()
        ' A plain string instead of a contact list gives Guid.Empty, and no activity line is
        ' written.
        Assert.Equal(Guid.Empty, AH.CreateActivity("not contacts", #4/2/2024 10:00:00 AM#, #4/2/2024 11:00:00 AM#, "Call", "Agenda", "Room 1", regarding:="Broken"))
        Assert.DoesNotContain(SaveAll(framework), Function(l) l.Contains("Regarding=Broken"))
    End Sub

    <Fact>
    Public Sub ARendezVousWithoutRecipientsGoesToTheUsersOwnContact()
        Dim framework As ActFramework = LogOn()
        ' With no recipients, the activity goes to the logged-on user and links to record ID(14).
        ' The priority defaults to Low, and the color passed in is saved.
        Assert.True(AH.CreateActivityForRecipients(Nothing, Nothing, Nothing, Nothing, #5/6/2024 2:00:00 PM#, #5/6/2024 3:00:00 PM#, "Alone", "Desk", ActionColor:=Color.Red.ToArgb()))
        Dim lines() As String = SaveAll(framework)
        Dim alone = Saved(lines, "Regarding=Alone")
        Assert.Equal({"Chris", CStr(Color.Red.ToArgb()), "Low"}, {alone("Scheduled For"), alone("Color"), alone("Priority")})
        Assert.Equal("14", Links(lines, alone("ID")))
    End Sub

    <Fact>
    Public Sub AnUnknownOwnerFallsBackToTheCurrentUserAndHisContact()
        Dim framework As ActFramework = LogOn()
        ' An owner name that matches nobody falls back to the logged-on user, with Low priority
        ' and a link to record ID(14).
        Assert.True(AH.SaveActivity(Nothing, Nothing, Nothing, #6/3/2024 9:00:00 AM#, #6/3/2024 10:00:00 AM#, "Call", "Solo", ownerName:="Nobody"))
        Dim lines() As String = SaveAll(framework)
        Dim solo = Saved(lines, "Regarding=Solo")
        Assert.Equal({"Chris", "Low"}, {solo("Scheduled For"), solo("Priority")})
        Assert.Equal("14", Links(lines, solo("ID")))
    End Sub

    <Fact>
    Public Sub AWindowWithoutActivitiesGivesAnEmptyListAndAnUnknownFieldFindsNoContacts()
        LogOn()
        AH.CreateActivity(Contacts(11), #4/2/2024 10:00:00 AM#, #4/2/2024 11:00:00 AM#, "Call", "Agenda", "Room 1", regarding:="Review")
        ' A window that starts after the activity ends gives an empty list. A field name that is
        ' unknown gives Nothing rather than an empty list.
        Assert.Empty(AH.GetActivitiesBetween(#4/2/2024 11:30:00 AM#, #4/2/2024 12:00:00 PM#))
        Assert.Null(AH.FindContactsByField("No such field", "x"))
    End Sub

    <Fact>
    Public Sub ANumberFieldTakesItsPrecisionAndALengthOfZeroBecomesOne()
        LogOn()
        Dim deal As AH.ProcessContext = AH.ProcessContext.Opportunity
        ' The Number kind with a length of 0 is stored with a length of 1, keeping the precision
        ' and scale as given.
        Assert.True(AH.ApplyFieldSettings("Rate", deal, AH.DataKind.Number, True, False, False, False, "", 0, "", "", 8, 3))
        Assert.Equal({FieldDataType.Number.ToString(), "1", "8", "3"}, {Field(RecordType.Opportunity, "Rate").FieldDataType.ToString(), CStr(Field(RecordType.Opportunity, "Rate").Length), CStr(AH.GetDecimalPrecision("Rate", deal)), CStr(AH.GetDecimalScale("Rate", deal))})
    End Sub

    <Fact>
    Public Sub FieldChangesNeedTheDatabaseLock()
        Dim framework As ActFramework = LogOn()
        Dim contact As AH.ProcessContext = AH.ProcessContext.Contact
        ' A field of that name exists: the save fails, and the code unlocks before it throws.
        Assert.Throws(Of Exception)(Function() AH.ApplyFieldSettings("City", contact, AH.DataKind.Character, True, False, False, False, "", 10, "", "", 0, 0))
        framework.Database.LockDatabase(DatabaseLockReason.UpdateField)
        ' While the lock is held by someone else, the length and template changes throw.
        ' RenameField returns the message text instead of throwing.
        Assert.Throws(Of InvalidOperationException)(Function() AH.SetFieldLength("Region", contact, 20))
        Assert.Throws(Of InvalidOperationException)(Function() AH.AddAddressTemplate("Home", contact))
        Assert.Equal("The database is already locked.", AH.RenameField("City", "Town", contact))
        ' RenameField unlocks even when its own lock failed; the precision goes on without
        ' a lock and leaves the other holder's lock in place.
        framework.Database.LockDatabase(DatabaseLockReason.UpdateField)
        Assert.Equal(6, AH.ApplyDecimalPrecision("Margin", AH.ProcessContext.Opportunity, 6, 1))
        Assert.Throws(Of InvalidOperationException)(Sub() framework.Database.LockDatabase(DatabaseLockReason.UpdateField))
    End Sub

    <Fact>
    Public Sub ATakenAddressNameFailsAndLeavesTheDatabaseUnlocked()
        Dim framework As ActFramework = LogOn()
        Dim contact As AH.ProcessContext = AH.ProcessContext.Contact
        AH.AddAddressTemplate("Home", contact)
        Assert.Throws(Of ArgumentException)(Function() AH.ApplyFieldSettings("Home", contact, AH.DataKind.AddressGroup, True, False, False, False, "", 0, "", "", 0, 0))
        Assert.Throws(Of ArgumentException)(Function() AH.AddAddressTemplate("Home", contact))
        framework.Database.LockDatabase(DatabaseLockReason.UpdateField)
    End Sub

    <Fact>
    Public Sub ATakenPhoneTemplateNameIsSkippedAndAMarkerIsCut()
        Dim framework As ActFramework = LogOn()
        Dim contact As AH.ProcessContext = AH.ProcessContext.Contact
        ' Adding a name that is already taken returns the name but adds no second template. A
        ' trailing number is cut from the name, and the longer number makes the call return an
        ' empty string and add nothing.
        Assert.Equal("Mobile", AH.AddPhoneTemplate("Mobile", contact))
        Assert.Equal("Mobile", AH.AddPhoneTemplate("Mobile", contact))
        Assert.Equal("Fax", AH.AddPhoneTemplate("Fax 11380", contact))
        Assert.Equal("", AH.AddPhoneTemplate("Fax 1111111380", contact))
        Assert.Equal({"Mobile", "Fax"}, framework.Templates.Select(Function(t) t.Name))
    End Sub

    <Fact>
    Public Sub ANumberedTableFailsAtTheServerWithItsStep()
        Dim framework As ActFramework = LogOn()
        ' WriteTemplateRecords is private and is called through reflection. The exception inside
        ' the wrapper has a message that starts with the step number and wraps the SqlException,
        ' and the connection count does not change.
        Dim write As MethodInfo = GetType(AH).GetMethod("WriteTemplateRecords", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim open As Integer = FieldTests.OpenConnections(framework)
        Dim failure As Exception = Assert.Throws(Of TargetInvocationException)(Function() write.Invoke(Nothing, {AH.ProcessContext.Contact})).InnerException
        Assert.StartsWith("2", failure.Message)
        Assert.IsType(Of SqlClient.SqlException)(failure.InnerException)
        Assert.Equal(open, FieldTests.OpenConnections(framework))
    End Sub

End Class
