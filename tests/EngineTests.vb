Imports Xunit
Imports PRIRALIN
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Lookups

' The engine keeps one host framework for the whole assembly, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class EngineTests
    ' Field reads ask the host's database server first.
    Implements IClassFixture(Of SqlServerFixture)

    ''' <summary>Runs one batch with errors hidden and waits for the worker to finish.</summary>
    Private Shared Function Run(ByVal type As EntityType, ByVal field As String, ByVal op As OperatorEnum, ByVal value As String, ByVal action As PRIRALIN.Action, ByVal expression As String, Optional ByVal lookup As Object = Nothing, Optional ByVal engine As ActionEvaluator = Nothing) As ActionEvaluator
        ' When no engine is passed in, a new one is attached to a freshly logged-on sample
        ' framework, so tests that leave engine out never share progress or lookup state with an
        ' earlier call.
        If engine Is Nothing Then engine = New ActionEvaluator(WindowTests.LogOnToSample(), Nothing)
        ' IsDone is cleared before Execute, so a True left over from an earlier run on the same
        ' engine does not end the wait below before this run has finished.
        engine.IsDone = False
        engine.Execute(type, field, op, value, action, expression, lookup, True)
        ' The loop polls IsDone every 20 ms for at most 30 seconds, which is about 1500 polls; a
        ' run that never finishes leaves the loop at the deadline and fails the assert below
        ' instead of hanging the test run.
        Dim limit As Date = Now.AddSeconds(30)
        Do Until engine.IsDone OrElse Now > limit
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(engine.IsDone)
        ' The engine is returned so that callers can check its progress counters and
        ' CurrentEntityText after the run.
        Return engine
    End Function

    Private Shared Function Contact(ByVal name As String) As Contact
        ' First throws when no contact's ToString equals the name, so a misspelt sample name fails
        ' the test at once.
        Return GetActFramework().Contacts.GetContactList(Nothing).First(Function(c) c.ToString() = name)
    End Function

    Private Shared Function City(ByVal name As String) As Object
        ' The value is read straight from the host's "City" field descriptor rather than through
        ' the engine, so the assertions check what was actually stored on the record.
        Return GetActFramework().Fields.GetFields(RecordType.Contact).First(Function(f) f.Name = "City").GetValue(Contact(name))
    End Function

    <Fact>
    Public Sub LogsOnAndOff()
        Dim file As String = WindowTests.SampleCopy()
        Dim engine As New ActionEvaluator(file, "Chris", "chris", Nothing, True)
        Assert.True(engine.IsLoggedOn)
        Assert.Equal(file, engine.DB)
        Assert.Equal("Chris", engine.Username)
        engine.Logoff()
        Assert.False(engine.IsLoggedOn)
        ' Logoff also clears the framework that GetActFramework returns, not only the engine's
        ' IsLoggedOn flag.
        Assert.Null(GetActFramework())
    End Sub

    <Fact>
    Public Sub WrongPasswordLeavesTheEngineLoggedOff()
        ' A wrong password raises no exception; the engine is built anyway and stays neither
        ' logged on nor initialized.
        Dim engine As New ActionEvaluator(WindowTests.SampleCopy(), "Chris", "wrong", Nothing, True)
        Assert.False(engine.IsLoggedOn)
        Assert.False(engine.Initialized)
    End Sub

    <Fact>
    Public Sub AttachesToARunningHost()
        Dim framework As ActFramework = WindowTests.LogOnToSample()
        Dim engine As New ActionEvaluator(framework, Nothing)
        ' Attaching to an existing framework makes GetActFramework return that same instance, and
        ' the user name comes from that framework's logged-on user.
        Assert.Same(framework, GetActFramework())
        Assert.Equal("Chris", engine.Username)
        Assert.True(engine.IsLoggedOn)
    End Sub

    <Fact>
    Public Sub ReplaceDataChangesOnlyTheMatchingRecordsAndSavesThem()
        Dim done As Integer = 0
        Dim engine As New ActionEvaluator(WindowTests.LogOnToSample(), Nothing)
        ' The counter checks that DoneExecuting is raised once per run, not once per record.
        AddHandler engine.DoneExecuting, Sub() done += 1
        Run(EntityType.Contact, "City", OperatorEnum.EqualTo, "Boston", PRIRALIN.Action.ReplaceData, "", engine:=engine)
        ' The expression's literal parts are hidden, so the search value is replaced by nothing.
        Assert.Equal("", City("Ann Smith"))
        ' Carla Diaz is in Denver, so she is left alone; the three Boston contacts (Ann Smith, Bob
        ' Jones and Pat) give TotalEntities 3, and ProgressVal ends at that same count.
        Assert.Equal("Denver", City("Carla Diaz"))
        Assert.Equal(3, engine.TotalEntities)
        Assert.Equal(3, engine.ProgressVal)
        Assert.Equal(1, done)
        Assert.False(engine.IsWorking)
        ' Saved: the change survives logging off and on again.
        Dim file As String = engine.DB
        ' After logging off, a new framework logs on to the same file and is passed to
        ' BootstrapManager, so City, which reads through GetActFramework, sees only what was saved
        ' to disk.
        engine.Logoff()
        Dim framework As New ActFramework()
        framework.LogOn(file, "Chris", "chris")
        BootstrapManager(framework)
        Assert.Equal("", City("Ann Smith"))
    End Sub

    <Fact>
    Public Sub DeleteEntityDeletesTheMatchingRecords()
        Run(EntityType.Contact, "City", OperatorEnum.EqualTo, "Denver", PRIRALIN.Action.DeleteEntity, "")
        ' The sample holds five contacts, and two of them (Carla Diaz and Chris) are in Denver, so
        ' 5 − 2 = 3 remain.
        Assert.Equal(3, GetActFramework().Contacts.GetContactList(Nothing).Count)
    End Sub

    <Fact>
    Public Sub CurrentLookupLimitsTheRunAndIsForgottenByTheNextRun()
        Dim engine As New ActionEvaluator(WindowTests.LogOnToSample(), Nothing)
        ' The lookup holds only Pat, so Ann Smith keeps Boston even though she matches the
        ' criterion.
        Run(EntityType.Contact, "City", OperatorEnum.EqualTo, "Boston", PRIRALIN.Action.ReplaceData, "", New ContactList({Contact("Pat")}), engine)
        Assert.Equal("", City("Pat"))
        Assert.Equal("Boston", City("Ann Smith"))
        ' This run passes no lookup and changes Chris, so the lookup from the previous run was not
        ' kept on the engine.
        Run(EntityType.Contact, "City", OperatorEnum.EqualTo, "Denver", PRIRALIN.Action.ReplaceData, "", engine:=engine)
        Assert.Equal("", City("Chris"))
        ' A run that finds nothing shows none of the last run's progress.
        Run(EntityType.Contact, "City", OperatorEnum.EqualTo, "Nowhere", PRIRALIN.Action.ReplaceData, "", engine:=engine)
        ' A run with no matches resets TotalEntities, CurrentEntity and ProgressVal to 0 and
        ' CurrentEntityText to Nothing, instead of leaving the 2 from the Denver run.
        Assert.Equal({0, 0, 0}, {engine.TotalEntities, engine.CurrentEntity, engine.ProgressVal})
        Assert.Null(engine.CurrentEntityText)
    End Sub

    <Fact>
    Public Sub AnOpportunityRunShowsTheOpportunitysName()
        Dim engine As ActionEvaluator = Run(EntityType.Opportunity, "Stage", OperatorEnum.EqualTo, "Proposal", PRIRALIN.Action.ReplaceData, "")
        ' Denver pilot is the only opportunity at the Proposal stage, and for opportunities the
        ' progress text is the opportunity's name.
        Assert.Equal("Denver pilot", engine.CurrentEntityText)
    End Sub

    <Fact>
    Public Sub ExitThreadStopsBeforeTheFirstRecord()
        Dim engine As New ActionEvaluator(WindowTests.LogOnToSample(), Nothing)
        ' ExitThread is set before the run starts, so the matches are still counted (3) but no
        ' record is processed and Ann Smith's city is unchanged.
        engine.ExitThread = True
        Run(EntityType.Contact, "City", OperatorEnum.EqualTo, "Boston", PRIRALIN.Action.ReplaceData, "", engine:=engine)
        Assert.Equal(3, engine.TotalEntities)
        Assert.Equal(0, engine.CurrentEntity)
        Assert.Equal("Boston", City("Ann Smith"))
    End Sub

    <Fact>
    Public Sub SetLimitedAccessAddsTheNamedUsersToTheAccessList()
        Run(EntityType.Contact, "Contact", OperatorEnum.EqualTo, "Ann Smith", PRIRALIN.Action.SetLimitedAccess, "Pat")
        ' Pat, the name given as the expression, is added to the list, and the expected result
        ' still holds Chris ahead of Pat.
        Assert.Equal({"Chris", "Pat"}, Accessors("Ann Smith"))
    End Sub

    Private Shared Function Accessors(ByVal name As String) As String()
        ' The accessor names are kept in the order the host returns them, so the assertions that
        ' use this depend on that order.
        Return GetActFramework().Contacts.GetContactAccessors(Contact(name)).Select(Function(a) a.Name).ToArray()
    End Function

    <Fact>
    Public Sub CompanyRecordManagerPassesToItsContacts()
        Run(EntityType.Company, "Company", OperatorEnum.EqualTo, "Northwind", PRIRALIN.Action.SetContactRecordManagersBasedOnCompany, "")
        ' The Northwind company's record manager, Pat, is passed on to its contacts, while Carla
        ' Diaz keeps Chris.
        Assert.Equal("Pat", Contact("Ann Smith").RecordManager.UserName)
        Assert.Equal("Chris", Contact("Carla Diaz").RecordManager.UserName)
    End Sub

    <Fact>
    Public Sub CompanyRecordManagerJoinsEachContactsAccessList()
        Run(EntityType.Company, "Company", OperatorEnum.EqualTo, "Northwind", PRIRALIN.Action.SetLimitedAccessToIncludeCompanyRecordManager, "")
        Assert.Equal({"Chris", "Pat"}, Accessors("Ann Smith"))
        ' Each contact's list starts again from the record manager, not from the one before.
        Assert.Equal({"Pat"}, Accessors("Bob Jones"))
        Assert.Empty(Accessors("Carla Diaz"))
    End Sub

    <Fact>
    Public Sub SetRecordManagerWritesTheNamedUser()
        Run(EntityType.Contact, "City", OperatorEnum.EqualTo, "Denver", PRIRALIN.Action.SetRecordManager, "Pat")
        ' Only the Denver contacts get Pat; Ann Smith is in Boston, and her record manager stays
        ' Nothing.
        Assert.Equal("Pat", Contact("Carla Diaz").RecordManager.UserName)
        Assert.Null(Contact("Ann Smith").RecordManager)
    End Sub

    <Fact>
    Public Sub WithoutAFieldTheNeedleAndExpressionAreEvaluated()
        ' With no field name, the needle "2*3" and the expression "1+2" are evaluated as
        ' arithmetic; the progress text shows the expression's result, 3, and no contact's city is
        ' written.
        Dim engine As ActionEvaluator = Run(EntityType.Contact, "", OperatorEnum.EqualTo, "2*3", PRIRALIN.Action.SetData, "1+2")
        Assert.Equal("3", engine.CurrentEntityText)
        Assert.Equal("Boston", City("Ann Smith"))
    End Sub

    <Fact>
    Public Sub AnExpressionThatCannotBeEvaluatedLeavesTheEngineIdle()
        Dim engine As New ActionEvaluator(WindowTests.LogOnToSample(), Nothing)
        ' Execute is called directly instead of through Run, so the test does not wait for IsDone;
        ' an expression that cannot be evaluated ("1+") must leave IsWorking False as soon as
        ' Execute returns.
        engine.Execute(EntityType.Contact, "", OperatorEnum.EqualTo, "2*3", PRIRALIN.Action.SetData, "1+", Nothing, True)
        Assert.False(engine.IsWorking)
    End Sub

    <Fact>
    Public Sub DateMacrosShiftDates()
        Dim engine As New ActionEvaluator(WindowTests.LogOnToSample(), Nothing)
        ' Adding one month to January 31, 2024 gives February 29, because 2024 is a leap year and
        ' there is no February 31.
        Assert.Equal(New Date(2024, 2, 29).ToShortDateString(), engine.DateChange("2024/01/31", "fMONTH", "1"))
        Assert.Equal(Today.AddDays(2).ToString("MM/dd/yyyy"), engine.TodayPlus("2", "days"))
        ' The unit name is matched without regard to case, since "days" and "DAYS" give the same
        ' date.
        Assert.Equal(Today.AddDays(2).ToString("MM/dd/yyyy"), engine.TodayPlus("2", "DAYS"))
        Assert.Equal(Today.AddSeconds(5).ToString("MM/dd/yyyy hh:mm:ss tt"), engine.TodayPlus("5", "SECONDS"))
        ' Only the date part is compared, because NowPlus also carries a time that moves between
        ' the two calls to Now.
        Assert.Equal(Now.AddDays(1).ToString("MMM d, yyyy"), engine.NowPlus("1", "day").Substring(0, Now.AddDays(1).ToString("MMM d, yyyy").Length))
        ' MakeCurrent keeps the month and day (March 4) and replaces the year with the current
        ' one.
        Assert.Equal(New Date(Today.Year, 3, 4).ToString(), engine.MakeCurrent("1999/03/04"))
    End Sub

    <Fact>
    Public Sub TokensWithoutTheirBracketsStayInTheText()
        Dim engine As New ActionEvaluator(WindowTests.LogOnToSample(), Nothing)
        ' ExpandTemplate is private and is called here without Execute, so _hideErrors is set
        ' through reflection to give the same error handling that Execute's True argument gives.
        GetType(ActionEvaluator).GetField("_hideErrors", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(engine, True)
        Dim expand As Reflection.MethodInfo = GetType(ActionEvaluator).GetMethod("ExpandTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The brackets and the date tokens' names are hidden; the template tokens' names are the markers.
        Dim names As String = String.Join(" ", {51036, 51052, 51072, 51086, 51140, 51156, 51168, 51192, 51218, 51324, 51340, 51356, 51378, 51526, 51738, 51756, 51786}.Select(Function(id) PRIRALIN.General.DecryptString(id)))
        ' Both the plain text and the token names without their brackets must come back unchanged.
        For Each text As String In {"Due soon", "Due " & names}
            ' The expansion runs on a pool thread with a 10-second wait, so a template that never
            ' finishes fails the test instead of hanging it.
            Dim result As Task(Of Object) = Task.Run(Function() expand.Invoke(engine, {text}))
            Assert.True(result.Wait(10000))
            Assert.Equal(text, result.Result)
        Next
    End Sub
End Class
