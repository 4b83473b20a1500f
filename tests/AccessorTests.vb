Imports Xunit
Imports Act.Framework
Imports Act.Framework.Lookups
Imports Act.Framework.MutableEntities
Imports ActivityScheduling

' The add-in's own record, lookup and field helpers (AccessorSynchronizer) over the host stand-in.
' Field reads pass silent = True or find no error; lookups get names that resolve, so no path shows
' a message box.
Public Class AccessorTests
    ' Field reads ask the host's database server first.
    Implements IClassFixture(Of SqlServerFixture)

    ''' <summary>
    ''' Logs on to the sample data with any extra setting lines appended, makes that session the
    ''' add-in's current framework, and clears the module's cached delegate list through reflection.
    ''' Every test calls this first, because the record and field helpers below read
    ''' CurrentFramework.
    ''' </summary>
    Private Shared Function LogOn(Optional ByVal extraLines As String = "") As ActFramework
        Dim framework As ActFramework = WindowTests.LogOnToSample(extraLines)
        ' Ann, Northwind, Staged and Descriptor all go through CurrentFramework, so this
        ' assignment has to come before any of them is called.
        BatchUpdater4ActAddin.AddIn.CurrentFramework = framework
        ' The module keeps the users it met first for its lifetime: a new session starts it afresh.
        GetType(AccessorSynchronizer).GetField("_cachedDelegates", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        ' The caller keeps this reference so it can call LogOff and then read the data file that
        ' the session wrote.
        Return framework
    End Function

    ''' <summary>
    ''' Builds a sample record ID from a fixed prefix and a two-digit suffix. ID(11) ends in
    ''' ...0011, and ID(1) is padded to ...0001. A value of 100 or more gives 13 digits in the last
    ''' group, so the Guid constructor throws.
    ''' </summary>
    Private Shared Function ID(ByVal last As Integer) As Guid
        Return New Guid("6a1f0d6e-0000-4000-8000-0000000000" & last.ToString("00"))
    End Function

    ' Sample records: Ann Smith, the company Northwind, the Customers group.
    Private Shared Function Ann() As MutableEntity
        ' Each call looks the contact up again, so it returns a record from the current session.
        ' Tests that read it twice work on two separate instances.
        Return BatchUpdater4ActAddin.AddIn.CurrentFramework.Contacts.GetContactsByID(Nothing, {ID(11)})(0)
    End Function

    Private Shared Function Northwind() As MutableEntity
        ' The company with suffix 01. FillCompany uses it as the record to fill.
        Return BatchUpdater4ActAddin.AddIn.CurrentFramework.Companies.GetCompaniesByID(Nothing, {ID(1)})(0)
    End Function

    ''' <summary>
    ''' Reads a value through the field descriptor rather than from saved data. A change staged with
    ''' ApplyFieldUpdate is visible here before Update is called.
    ''' </summary>
    Private Shared Function Staged(ByVal record As MutableEntity, ByVal field As String) As Object
        Return Descriptor(record.RecordType, field).GetValue(record)
    End Function

    ''' <summary>
    ''' Matches on Name, not on DisplayName, so a renamed field is still found under its original
    ''' name. First throws InvalidOperationException when no field has that name.
    ''' </summary>
    Private Shared Function Descriptor(ByVal kind As RecordType, ByVal field As String) As Database.FieldDescriptor
        Return BatchUpdater4ActAddin.AddIn.CurrentFramework.Fields.GetFields(kind).First(Function(f) f.Name = field)
    End Function

    ' Pat's calendar is open to Chris; a pick list and a field that uses it.
    Private Shared ReadOnly Settings As String = "Delegate" & vbTab & "Pat" & vbTab & "Chris" & vbLf &
        "PickList" & vbTab & "Regions" & vbTab & "North" & vbTab & "South" & vbLf &
        "Field" & vbTab & "Contact" & vbTab & "Region" & vbTab & "Character" & vbTab & "20" & vbTab & "PickList=Regions" & vbTab & "Mask=AA" & vbTab & "Decimals=5,2" & vbLf

    ''' <summary>The data-file line of the record with that ID, once the session wrote it back.</summary>
    Private Shared Function SavedLine(ByVal framework As ActFramework, ByVal id As Guid) As String
        ' LogOff writes the session back to the data file, so the file holds the record only after
        ' this line.
        framework.LogOff()
        ' Link lines also contain record IDs, so they are skipped. The match uses Guid.ToString in
        ' its default hyphenated form, which is how the file stores IDs.
        Return IO.File.ReadAllLines(framework.DatabaseFile).First(Function(l) Not l.StartsWith("Link") AndAlso l.Contains(id.ToString()))
    End Function

    ''' <summary>
    ''' Lists every activity in a wide fixed window, sorted by due date ascending. Tests rely on
    ''' this order: index 0 is the activity with the earlier date.
    ''' </summary>
    Private Shared Function Activities(ByVal framework As ActFramework) As Act.Framework.Activities.ActivityList
        Dim sort As New Act.Framework.Activities.ActivitySortCriteria(New Act.Framework.Activities.ActivityFieldDescriptor(Act.Framework.Activities.ActivityField.DueDate), ComponentModel.ListSortDirection.Ascending)
        Return framework.Activities.GetActivities(sort, Nothing, #1/1/2000#, #1/1/2030#)
    End Function

    ''' <summary>
    ''' Sorts the ToString names before joining them, so assertions don't depend on lookup order.
    ''' For example, records named "Chris" and "Ann Smith" give "Ann Smith,Chris".
    ''' </summary>
    Private Shared Function Names(ByVal records As IEnumerable) As String
        Return String.Join(",", records.Cast(Of Object)().Select(Function(r) r.ToString()).OrderBy(Function(n) n))
    End Function

    ' Jobs.

    <Fact>
    Public Sub FindsCompaniesAndContactsFromCriteriaArrays()
        ' The six arrays run in parallel, one row per criterion: field name, value, logical
        ' connector, comparison operator and two further columns that are zero here.
        LogOn()
        ' A LessThan comparison on the company name field with a high letter finds both sample
        ' companies.
        Dim companies = AccessorSynchronizer.FindCompanies(New Object() {"Company"}, New Object() {"Z"}, New Object() {0}, New Object() {OperatorEnum.LessThan}, New Object() {0}, New Object() {0})
        Assert.Equal(New String() {"Contoso", "Northwind"}, companies.Select(Function(c) c.ToString()).ToArray())
        ' The connector for the two rows sits in the first row's slot. The result is a union:
        ' contacts in that city plus contacts whose name starts with the given text.
        Dim contacts = AccessorSynchronizer.FindContacts(New Object() {"City", "Contact"}, New Object() {"Denver", "Ann"}, New Object() {LogicalOperator.Or, 0}, New Object() {OperatorEnum.EqualTo, OperatorEnum.StartsWith}, New Object() {0, 0}, New Object() {0, 0})
        Assert.Equal("Ann Smith,Carla Diaz,Chris", Names(contacts))
        ' FindContactsByField is the one-field equality shortcut. It gives the same city matches
        ' as the first row above.
        Assert.Equal("Carla Diaz,Chris", Names(AccessorSynchronizer.FindContactsByField("City", "Denver")))
    End Sub

    <Fact>
    Public Sub BuildsCriteriaAndGroupLists()
        ' BuildCriteria takes Byte arrays for its codes. The blank phone value becomes an IsEmpty
        ' test, so the lookup finds the one contact in that city with no phone.
        Dim framework As ActFramework = LogOn()
        Dim criteria() As Criteria = AccessorSynchronizer.BuildCriteria(New Object() {"City", "Phone"}, New Object() {"Boston", ""}, New Byte() {LogicalOperator.And, 0}, New Byte() {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, New Byte() {0, 0}, New Byte() {0, 0})
        Assert.Equal("Pat", Names(framework.Lookups.LookupContactsReplace(criteria, True, True).GetContacts(Nothing)))
        Dim sort As New Act.Shared.Collections.SortCriteria(Descriptor(RecordType.Contact, "City"), ComponentModel.ListSortDirection.Ascending)
        ' ToArrayList keeps only the Criteria items, in their original order, and drops the
        ' SortCriteria that sits between them. The result casts to Criteria().
        Assert.Equal(criteria, CType(AccessorSynchronizer.ToArrayList(New Object() {criteria(0), sort, criteria(1)}, False, False, False), Criteria()))
        ' The lowercase prefix still matches the group, so the group lookup ignores case here.
        Dim groups = AccessorSynchronizer.BuildGroupList(New Object() {"Group"}, New Object() {"cust"}, New Byte() {0}, New Byte() {OperatorEnum.StartsWith}, New Byte() {0}, New Byte() {0})
        Assert.Equal("Customers", Names(groups))
        ' No criteria columns are reported in this session.
        Assert.Empty(AccessorSynchronizer.GetCriteriaColumns())
    End Sub

    <Fact>
    Public Sub FindsOpportunitiesWhoseFieldsMatch()
        LogOn()
        ' With both arguments Nothing, both sample opportunities are returned. Their names are
        ' read through the field descriptor and sorted before the comparison.
        Dim found = AccessorSynchronizer.FindMatchingOpportunities(Nothing, Nothing)
        Assert.Equal("Boston rollout,Denver pilot", String.Join(",", found.Select(Function(o) Staged(o, "Opportunity Name")).OrderBy(Function(n) n)))
    End Sub

    <Fact>
    Public Sub ClearsAFieldAndSetsTheRecordManager()
        ' ApplyFieldUpdate stages an empty city. AssignUserToEntity sets the record manager from a
        ' user object. After Update, the manager's name is the logged-on user's and the cleared
        ' city is kept.
        Dim framework As ActFramework = LogOn()
        Dim contact As MutableEntity = Ann()
        AccessorSynchronizer.ApplyFieldUpdate(contact, "City", "", False, False, False)
        Assert.Equal("", Staged(contact, "City"))
        AccessorSynchronizer.AssignUserToEntity(contact, framework.CurrentUser)
        contact.Update()
        Assert.Equal("Chris", contact.RecordManagerName)
        Assert.Equal("", Staged(contact, "City"))
    End Sub

    <Fact>
    Public Sub AFailedWriteReachesACallerWhoAsks()
        LogOn()
        ' FakeField comes from FieldTests. Its Failure text becomes the exception message when a
        ' write through it fails.
        Dim failing As New FieldTests.FakeField With {.Failure = "disk full"}
        ' Without the last argument a failed write does not throw, so the caller never learns of
        ' the failure.
        AccessorSynchronizer.UpdateRecordField(Ann(), failing, "x")
        ' Passing True makes the same failure reach the caller as an InvalidOperationException
        ' that carries the field's own message.
        Assert.Equal("disk full", Assert.Throws(Of InvalidOperationException)(Sub() AccessorSynchronizer.UpdateRecordField(Ann(), failing, "x", True)).Message)
    End Sub

    <Fact>
    Public Sub ReadsARecordsOwnValue()
        LogOn()
        ' With an empty field name and these flags, the value returned is the record's own ID as a
        ' string.
        Assert.Equal(ID(11).ToString(), AccessorSynchronizer.GetFieldValue(Ann(), "", True, False, True))
    End Sub

    <Fact>
    Public Sub FailedLookupsGiveTheirConnectionsBack()
        ' The lookups' SQL is hidden text, so each read's lookup fails and the value comes from the
        ' descriptor; a one-character field's length is looked up in the database too.
        Dim framework As ActFramework = LogOn("Field" & vbTab & "Contact" & vbTab & "Active" & vbTab & "YesNo" & vbTab & "1" & vbLf)
        ' Takes a connection count first. Each round below makes one failing lookup for the read
        ' and one for the length. If connections leaked, the count would grow by several over
        ' three rounds. The final check allows at most one.
        Dim before As Integer = FieldTests.OpenConnections(framework)
        For i As Integer = 1 To 3
            AccessorSynchronizer.GetFieldValue(Ann(), "City", True, False, True)
            ' The one-character YesNo field defined in the extra setting line reports a length of
            ' 0.
            Assert.Equal(0, AccessorSynchronizer.GetFieldLength("Active", AccessorSynchronizer.RecordSource.Contact))
        Next
        Assert.InRange(FieldTests.OpenConnections(framework) - before, 0, 1)
    End Sub

    <Fact>
    Public Sub GivesFieldLengthTypeAndCategories()
        LogOn()
        ' The sample data gives City a length of 16.
        Assert.Equal(16, AccessorSynchronizer.GetFieldLength("City", AccessorSynchronizer.RecordSource.Contact))
        Assert.Equal(GetType(Date), AccessorSynchronizer.GetFieldClrType(Descriptor(RecordType.Contact, "Birth Date")))
        Assert.Equal(GetType(Decimal), AccessorSynchronizer.GetFieldClrType(Descriptor(RecordType.Opportunity, "Total")))
        ' The type and value classifications differ. The Double type counts as Numeric, while the
        ' value 1.5 counts as FloatingPoint.
        Assert.Equal(AccessorSynchronizer.TypeCategory.Numeric, AccessorSynchronizer.GetTypeCategory(GetType(Double)))
        Assert.Equal(AccessorSynchronizer.TypeCategory.FloatingPoint, AccessorSynchronizer.GetValueCategory(1.5))
    End Sub

    <Fact>
    Public Sub LogsAFileAsAHistory()
        Dim framework As ActFramework = LogOn()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "minutes")
        Dim groups = framework.Groups.GetGroupsByID(Nothing, {ID(21)})
        Dim historyID As Guid = New Guid(AccessorSynchronizer.CreateHistoryRecord(Nothing, file, #1/2/2024 10:00:00 AM#, "Call", "Talked", "Phone Call", groups, Nothing, Nothing, 1800))
        Dim line As String = SavedLine(framework, historyID)
        Assert.Contains("Regarding=Call", line)
        Assert.Contains("End=" & CStr(#1/2/2024 10:30:00 AM#), line)
        ' The saved history line names the attachment by its file name, not by its full temp path.
        Assert.Contains(IO.Path.GetFileName(file), line)
        Dim saved As String = IO.File.ReadAllText(framework.DatabaseFile)
        Assert.True(saved.Contains(ID(14).ToString() & vbTab & historyID.ToString()) Or saved.Contains(historyID.ToString() & vbTab & ID(14).ToString()))
    End Sub

    <Fact>
    Public Sub SchedulesOnANamedUsersCalendar()
        ' The Settings lines give the logged-on user access to the named user's calendar. Both
        ' calls below can schedule for that user only because of this.
        Dim framework As ActFramework = LogOn(Settings)
        Dim contacts = framework.Contacts.GetContactsByID(Nothing, {ID(11)})
        Assert.True(AccessorSynchronizer.TryScheduleActivity(contacts, #1/3/2024 9:00:00 AM#, #1/3/2024 10:00:00 AM#, "Review", "Plan", userName:="Pat"))
        Dim activityID As Guid = AccessorSynchronizer.ScheduleActivity(contacts, #1/4/2024 9:00:00 AM#, #1/4/2024 10:00:00 AM#, "Visit", "Bring samples", "Meeting", location:="Boston", userName:="Pat")
        Dim line As String = SavedLine(framework, activityID)
        Assert.Contains("Scheduled For=Pat", line)
        Assert.Contains("Location=Boston", line)
        Assert.Contains("Type=Meeting", line)
        Assert.Equal(2, IO.File.ReadAllLines(framework.DatabaseFile).Count(Function(l) l.StartsWith("Activity") And l.Contains("Scheduled For=Pat")))
    End Sub

    <Fact>
    Public Sub CreatesActivitiesWithAttachmentBytesAndLinks()
        ' The attachment bytes are written under the given name into CurrentApplicationPath. The
        ' Finally block deletes that file, so the next test does not find the name already taken.
        Dim framework As ActFramework = LogOn()
        Dim contacts = framework.Contacts.GetContactsByID(Nothing, {ID(11)})
        Dim companies = framework.Companies.GetCompaniesByID(Nothing, {ID(1)})
        Dim written As String = IO.Path.Combine(AccessorSynchronizer.CurrentApplicationPath, "minutes.txt")
        Try
            Assert.True(AccessorSynchronizer.CreateActivity(contacts, #1/5/2024 9:00:00 AM#, #1/5/2024 10:00:00 AM#, "Kick-off", "Agenda", priority:="High", scheduledForUser:="Pat", SupplementalFilenameRetrievalData:=New Byte() {65, 66}, SupplementalFilename:="minutes.txt", oCompanies:=companies))
            Assert.Equal("AB", IO.File.ReadAllText(written))
        Finally
            IO.File.Delete(written)
        End Try
        Assert.True(AccessorSynchronizer.CreateScheduledActivity(Nothing, Nothing, Nothing, Nothing, #1/6/2024 9:00:00 AM#, #1/6/2024 10:00:00 AM#, "Follow-up", "Notes"))
        ' Activities sorts by date, so created(0) is the attachment activity and created(1) is the
        ' follow-up.
        Dim created = Activities(framework)
        Assert.Equal("Ann Smith", Names(created(0).GetActivityContacts(Nothing)))
        Assert.Equal("Chris", Names(created(1).GetActivityContacts(Nothing)))
        Dim line As String = SavedLine(framework, created(0).ID)
        Assert.Contains("Scheduled For=Pat", line)
        Assert.Contains("Priority=High", line)
        ' The stored attachment name ends in "-minutes.txt", so the saved name carries a prefix
        ' before a hyphen.
        Assert.Contains("-minutes.txt", line)
    End Sub

    <Fact>
    Public Sub ATakenAttachmentNameGetsItsNumberBeforeTheExtension()
        ' The loop first takes each name by writing a file. The new attachment then gets _1 before
        ' the extension: "minutes.docx" becomes "minutes_1.docx", and the extensionless "minutes"
        ' becomes "minutes_1".
        Dim framework As ActFramework = LogOn()
        Dim contacts = framework.Contacts.GetContactsByID(Nothing, {ID(11)})
        Dim folder As String = AccessorSynchronizer.CurrentApplicationPath
        Try
            For Each name As String In {"minutes.docx", "minutes"}
                IO.File.WriteAllText(IO.Path.Combine(folder, name), "taken")
                Assert.True(AccessorSynchronizer.CreateActivity(contacts, #1/5/2024 9:00:00 AM#, #1/5/2024 10:00:00 AM#, "Kick-off", "Agenda", SupplementalFilenameRetrievalData:=New Byte() {65, 66}, SupplementalFilename:=name))
            Next
            Assert.Equal({"AB", "AB"}, {IO.File.ReadAllText(IO.Path.Combine(folder, "minutes_1.docx")), IO.File.ReadAllText(IO.Path.Combine(folder, "minutes_1"))})
        Finally
            ' Deletes both the taken and the numbered names, so the shared application folder is
            ' left as it was.
            For Each name As String In {"minutes.docx", "minutes_1.docx", "minutes", "minutes_1"}
                IO.File.Delete(IO.Path.Combine(folder, name))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub CreatesActivitiesForAnOwnerAndAListOfAttendees()
        ' Settings supplies the delegation that the owner name relies on.
        Dim framework As ActFramework = LogOn(Settings)
        Dim contacts = framework.Contacts.GetContactsByID(Nothing, {ID(11)})
        Assert.True(AccessorSynchronizer.TryCreateActivity(contacts, Nothing, Nothing, #1/8/2024 9:00:00 AM#, #1/8/2024 10:00:00 AM#, Nothing, "T1", regarding:="Board", ownerName:="Pat", userName:="Chris;Bob Jones;" & ID(13).ToString()))
        ' Passing False as the flag creates the activity and returns it. Passing True, as on the
        ' next line, returns Nothing and saves nothing, which is why only two activities exist.
        Dim activity = AccessorSynchronizer.CreateActivityWithSummary(contacts, Nothing, Nothing, #1/9/2024 9:00:00 AM#, #1/9/2024 10:00:00 AM#, Nothing, "T2", False, regarding:="Lunch")
        Assert.Null(AccessorSynchronizer.CreateActivityWithSummary(contacts, Nothing, Nothing, #1/9/2024 9:00:00 AM#, #1/9/2024 10:00:00 AM#, Nothing, "T3", True))
        Dim created = Activities(framework)
        Assert.Equal(2, created.Count)
        Assert.Equal("Ann Smith,Bob Jones,Carla Diaz", Names(created(0).GetActivityContacts(Nothing)))
        Assert.Equal(created(1).ID, activity.ID)
        ' An empty date window gives an empty result, not Nothing.
        Assert.Empty(AccessorSynchronizer.GetActivitiesInDateRange(#1/1/2020#, #1/2/2020#))
        Dim line As String = SavedLine(framework, created(0).ID)
        Assert.Contains("Scheduled For=Pat", line)
        Assert.Contains("Type=Meeting", line)
        ' The table ID argument is saved in the activity's Table ID field.
        Assert.Contains("Table ID=T1", line)
    End Sub

    <Fact>
    Public Sub ReadsAndChangesFieldDefinitions()
        ' Each setter returns the value it applied. The getters that follow read the changed
        ' definition back.
        LogOn(Settings)
        Dim contact As AccessorSynchronizer.RecordSource = AccessorSynchronizer.RecordSource.Contact
        Assert.Equal("Regions", AccessorSynchronizer.GetPickListName("Region", contact))
        Assert.Equal(New String() {"North", "South"}, AccessorSynchronizer.GetPickListValues("Region", contact))
        Assert.Equal(30, AccessorSynchronizer.SetFieldLength("Region", contact, 30))
        Assert.Equal("BB", AccessorSynchronizer.ApplyFieldMask("Region", contact, "BB"))
        ' SetDecimalPrecision returns the precision. The scale passed alongside it is stored
        ' separately, and GetDecimalScale reads it back.
        Assert.Equal(8, AccessorSynchronizer.SetDecimalPrecision("Region", contact, 8, 3))
        Assert.Equal("BB", AccessorSynchronizer.GetFieldMask("Region", contact))
        Assert.Equal(8, AccessorSynchronizer.GetDecimalPrecision("Region", contact))
        Assert.Equal(3, AccessorSynchronizer.GetDecimalScale("Region", contact))
        Assert.Equal(30, Descriptor(RecordType.Contact, "Region").Length)
        ' RenameField changes only DisplayName. The next line still finds the field under its Name
        ' "City".
        Assert.Equal("Town", AccessorSynchronizer.RenameField("City", "Town", contact))
        Assert.Equal("Town", Descriptor(RecordType.Contact, "City").DisplayName)
    End Sub

    <Fact>
    Public Sub CreatesFieldsAndTemplates()
        ' The flags and numbers passed by position end up as a unique, non-indexed field that does
        ' not allow empty values, with a pick list, a length of 12, a comment, and a precision of
        ' 4.
        Dim framework As ActFramework = LogOn(Settings)
        Dim contact As AccessorSynchronizer.RecordSource = AccessorSynchronizer.RecordSource.Contact
        ' Category code 9 produces a Decimal field, as the next check shows.
        Assert.True(AccessorSynchronizer.CreateField("Shoe Size", contact, CType(9, AccessorSynchronizer.TypeCategory), True, False, True, True, "Regions", 12, "In EU sizes", "", 4, 1))
        Dim field = Descriptor(RecordType.Contact, "Shoe Size")
        Assert.Equal(Database.FieldDataType.Decimal, field.FieldDataType)
        Assert.Equal(12, field.Length)
        Assert.True(field.IsUnique And Not field.IsIndexed And Not field.AllowEmpty)
        Assert.Equal("In EU sizes", field.Comment)
        Assert.Equal("Regions", AccessorSynchronizer.GetPickListName("Shoe Size", contact))
        Assert.Equal(4, AccessorSynchronizer.GetDecimalPrecision("Shoe Size", contact))
        Assert.True(AccessorSynchronizer.CreateField("Mobile", contact, CType(17, AccessorSynchronizer.TypeCategory), False, False, False, False, Nothing, 0, "", "", 0, 0))
        Assert.Equal("Home", AccessorSynchronizer.AddAddressTemplate("Home", AccessorSynchronizer.RecordSource.Company))
        Assert.Equal(New String() {"Mobile", "Home"}, framework.Templates.Select(Function(t) t.Name).ToArray())
        ' The field changes left the database unlocked.
        framework.Database.LockDatabase(DatabaseLockReason.UpdateField)
    End Sub

    <Fact>
    Public Sub ATakenTemplateNameFailsAndLeavesTheDatabaseUnlocked()
        ' Adds the "Home" template first, so both calls below meet a name that is already taken.
        Dim framework As ActFramework = LogOn()
        Dim contact As AccessorSynchronizer.RecordSource = AccessorSynchronizer.RecordSource.Contact
        AccessorSynchronizer.AddAddressTemplate("Home", contact)
        Assert.Throws(Of ArgumentException)(Function() AccessorSynchronizer.CreateField("Home", contact, CType(18, AccessorSynchronizer.TypeCategory), False, False, False, False, Nothing, 0, "", "", 0, 0))
        Assert.Throws(Of ArgumentException)(Function() AccessorSynchronizer.AddAddressTemplate("Home", contact))
        framework.Database.LockDatabase(DatabaseLockReason.UpdateField)
    End Sub

    <Fact>
    Public Sub ANumberFieldTakesItsPrecisionAndALengthOfZeroBecomesOne()
        LogOn()
        Dim deal As AccessorSynchronizer.RecordSource = AccessorSynchronizer.RecordSource.Opportunity
        Assert.True(AccessorSynchronizer.CreateField("Rate", deal, CType(9, AccessorSynchronizer.TypeCategory), False, False, False, False, Nothing, 0, "", "", 8, 0))
        Assert.Equal({1, 8, 0}, {Descriptor(RecordType.Opportunity, "Rate").Length, AccessorSynchronizer.GetDecimalPrecision("Rate", deal), AccessorSynchronizer.GetDecimalScale("Rate", deal)})
    End Sub

    <Fact>
    Public Sub OpportunitiesAndCompaniesGoThroughHiddenMembers()
        ' Adds a sales process, so the opportunity calls below have one to use.
        Dim framework As ActFramework = LogOn()
        framework.Opportunities.Processes.Add(New Act.Framework.Opportunities.Process("Sales", "Initial", "Proposal"))
        ' The new opportunity comes from a member whose name the code hides, so none is made.
        Assert.Null(AccessorSynchronizer.CreateOpportunity(Nothing, "Pilot", 1, #2/1/2024#, False, 0, 1, 100.0))
        ' With 2 in place of 1 in that argument position, the same call throws
        ' IndexOutOfRangeException instead of returning Nothing.
        Assert.Throws(Of IndexOutOfRangeException)(Function() AccessorSynchronizer.CreateOpportunity(Nothing, "Pilot", 1, #2/1/2024#, False, 0, 2, 100.0))
        ' The overwrite rule reads the setting as a Boolean, and the default setting is hidden text.
        Assert.Throws(Of InvalidCastException)(Function() AccessorSynchronizer.FillCompany(Northwind(), New AccessorSynchronizer.CompanyValues With {.CompanyName = "Northwind"}))
    End Sub

    ' Rules and error paths.

    <Fact>
    Public Sub ABlankValueSearchesForEmptyFieldsAndSaysSoInTheOperators()
        ' The caller's operator array is changed in place. A blank value turns EqualTo into
        ' IsEmpty, and the caller can read that change back after the call.
        LogOn()
        Dim operators() As Object = {OperatorEnum.EqualTo}
        Dim found = AccessorSynchronizer.FindContacts(New Object() {"Phone"}, New Object() {""}, New Object() {0}, operators, New Object() {0}, New Object() {0})
        ' The search finds the contacts whose phone is empty.
        Assert.Equal("Chris,Pat", Names(found))
        Assert.Equal(OperatorEnum.IsEmpty, CType(operators(0), OperatorEnum))
        Dim codes() As Byte = {OperatorEnum.Contains}
        ' A value made only of a space also counts as blank, and the Byte code array is rewritten
        ' in the same way.
        AccessorSynchronizer.BuildCriteria(New Object() {"City"}, New Object() {" "}, New Byte() {0}, codes, New Byte() {0}, New Byte() {0})
        Assert.Equal(OperatorEnum.IsEmpty, CType(codes(0), OperatorEnum))
    End Sub

    <Fact>
    Public Sub ABlankFieldNameCancelsTheWholeSearch()
        ' A blank or whitespace field name in any row makes the whole call return Nothing, even
        ' when the other rows are valid.
        LogOn()
        Assert.Null(AccessorSynchronizer.FindCompanies(New Object() {"City", " "}, New Object() {"Boston", "x"}, New Object() {0, 0}, New Object() {3, 3}, New Object() {0, 0}, New Object() {0, 0}))
        Assert.Null(AccessorSynchronizer.BuildCriteria(New Object() {""}, New Object() {"x"}, New Byte() {0}, New Byte() {3}, New Byte() {0}, New Byte() {0}))
    End Sub

    <Fact>
    Public Sub EachRowOfACriteriaListFindsItsOwnColumn()
        ' An unknown field name does not stop the build. That row gets a criterion with no column,
        ' while the row before it keeps its own City column.
        LogOn()
        Dim criteria() As Criteria = AccessorSynchronizer.BuildCriteria(New Object() {"City", "Nope"}, New Object() {"", ""}, New Byte() {0, 0}, New Byte() {3, 3}, New Byte() {0, 0}, New Byte() {0, 0})
        Assert.Equal("City", criteria(0).Column.FieldName)
        Assert.Null(criteria(1).Column)
    End Sub

    <Fact>
    Public Sub ShortParallelArraysShowTheFailureAndGiveNothing()
        ' One array is a row short. BuildCriteria shows a message box, which ClosingMessageBoxes
        ' dismisses, and then returns Nothing.
        LogOn()
        Assert.Null(FieldTests.ClosingMessageBoxes(Function() AccessorSynchronizer.BuildCriteria(New Object() {"City", "Phone"}, New Object() {"Boston", "x"}, New Byte() {0, 0}, New Byte() {3}, New Byte() {0, 0}, New Byte() {0, 0})))
    End Sub

    <Fact>
    Public Sub YesNoValuesSearchAsTruthAndDatesAsText()
        ' The extra line defines a YesNo contact field for this test.
        LogOn("Field" & vbTab & "Contact" & vbTab & "Active" & vbTab & "YesNo" & vbTab & "1" & vbLf)
        Dim values() As Object = {True}
        AccessorSynchronizer.FindContacts(New Object() {"Active"}, values, New Object() {0}, New Object() {3}, New Object() {0}, New Object() {0})
        Assert.Equal(ValueEnum.intoperand, CType(values(0), ValueEnum))
        ' A date value passed to FindContactsByField still finds the matching contact.
        Assert.Equal("Ann Smith", Names(AccessorSynchronizer.FindContactsByField("Birth Date", #4/2/1980#)))
    End Sub

    <Fact>
    Public Sub UnknownFieldsHaveNoLengthAndOnlyUsersCanManage()
        ' An unknown field reports a length of 0 rather than throwing.
        LogOn()
        Assert.Equal(0, AccessorSynchronizer.GetFieldLength("Nope", AccessorSynchronizer.RecordSource.Contact))
        ' AssignUserToEntity needs a user object. Passing a user name string throws
        ' InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Sub() AccessorSynchronizer.AssignUserToEntity(Ann(), "Pat"))
        ' A Long value is classed as Text, unlike the Double value classed earlier.
        Assert.Equal(AccessorSynchronizer.TypeCategory.Text, AccessorSynchronizer.GetValueCategory(5L))
    End Sub

    <Fact>
    Public Sub FailuresReturnTheLogOrAnEmptyID()
        ' The failures below return values instead of throwing, and no activity gets saved.
        Dim framework As ActFramework = LogOn()
        Dim contacts = framework.Contacts.GetContactsByID(Nothing, {ID(11)})
        ' When the file is missing, CreateHistoryRecord returns a log that names the file instead
        ' of a record ID.
        Dim log As String = AccessorSynchronizer.CreateHistoryRecord(contacts, IO.Path.Combine(IO.Path.GetTempPath(), "no-such-file.txt"), Now, "", "", "Call", Nothing, Nothing, Nothing, 60)
        Assert.Contains("no-such-file.txt", log)
        Assert.Equal(Guid.Empty, AccessorSynchronizer.ScheduleActivity(New Object() {"not a contact"}, Now, Now, "", "", "Call"))
        Assert.Empty(Activities(framework))
    End Sub

    <Fact>
    Public Sub WithoutADelegateTheActivityStaysOnTheUsersCalendar()
        ' Without the Settings delegation, a request to schedule for another user falls back to
        ' the logged-on user's own calendar.
        Dim framework As ActFramework = LogOn()
        Dim activityID As Guid = AccessorSynchronizer.ScheduleActivity(Nothing, #1/4/2024 9:00:00 AM#, #1/4/2024 10:00:00 AM#, "Visit", "", "Call", userName:="Pat")
        Assert.Contains("Scheduled For=Chris", SavedLine(framework, activityID))
    End Sub

    <Fact>
    Public Sub ChangingADefinitionReplacesTheSettingInPlace()
        ' Applying the mask twice leaves the attribute count unchanged, because the existing mask
        ' attribute is replaced, not added to.
        LogOn(Settings)
        Dim field = Descriptor(RecordType.Contact, "Region")
        Dim count As Integer = field.Attributes.Count
        AccessorSynchronizer.ApplyFieldMask("Region", AccessorSynchronizer.RecordSource.Contact, "CC")
        AccessorSynchronizer.ApplyFieldMask("Region", AccessorSynchronizer.RecordSource.Contact, "DD")
        Assert.Equal(count, field.Attributes.Count)
        Assert.Equal("DD", AccessorSynchronizer.GetFieldMask("Region", AccessorSynchronizer.RecordSource.Contact))
        ' A field without a pick list gives an empty name and Nothing for its values. Renaming an
        ' unknown field returns an empty string.
        Assert.Equal("", AccessorSynchronizer.GetPickListName("City", AccessorSynchronizer.RecordSource.Contact))
        Assert.Null(AccessorSynchronizer.GetPickListValues("City", AccessorSynchronizer.RecordSource.Contact))
        Assert.Equal("", AccessorSynchronizer.RenameField("Nope", "X", AccessorSynchronizer.RecordSource.Contact))
    End Sub

    <Fact>
    Public Sub NumberedTablesStopAtTheFirstHiddenStatement()
        ' ImportRecords is private, so it is called through reflection. Invoke wraps its exception
        ' in TargetInvocationException, and the SqlException sits one level further down.
        Dim framework As ActFramework = LogOn()
        Dim import = GetType(AccessorSynchronizer).GetMethod("ImportRecords", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim ex = Assert.Throws(Of Reflection.TargetInvocationException)(Function() import.Invoke(Nothing, {AccessorSynchronizer.RecordSource.Company}))
        Assert.IsType(Of SqlClient.SqlException)(ex.InnerException.InnerException)
        ' The failed run gave its connection back, so the next run takes it again.
        Dim open As Integer = FieldTests.OpenConnections(framework)
        ' A second failing run leaves the open connection count where the first run left it.
        Assert.Throws(Of Reflection.TargetInvocationException)(Function() import.Invoke(Nothing, {AccessorSynchronizer.RecordSource.Company}))
        Assert.Equal(open, FieldTests.OpenConnections(framework))
    End Sub

End Class
