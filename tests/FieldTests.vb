Imports Xunit
Imports Act.Framework
Imports Act.Framework.Lookups
Imports Act.Framework.MutableEntities
Imports ActivityScheduling

' The field read/write path and the record lookups of ActivityHelpers, over the host stand-in.
' Reads pass v = True, the code's own flag that returns Nothing instead of showing an error.
Public Class FieldTests
    ' Field reads ask the host's database server first.
    Implements IClassFixture(Of SqlServerFixture)

    Private Shared Function LogOn(Optional ByVal extraLines As String = "") As ActFramework
        ' extraLines is passed to LogOnToSample unchanged, and BootstrapManager is given the
        ' framework so that the PRIRALIN.GetActFramework calls below reach it.
        Dim framework As ActFramework = WindowTests.LogOnToSample(extraLines)
        PRIRALIN.BootstrapManager(framework)
        Return framework
    End Function

    Private Shared Function ID(ByVal last As Integer) As Guid
        ' The last two digits of the sample GUID come from last formatted as "00": ID(7) ends in
        ' "07" and ID(32) ends in "32"; a value of 100 or more makes the string too long, and the
        ' Guid constructor throws.
        Return New Guid("6a1f0d6e-0000-4000-8000-0000000000" & last.ToString("00"))
    End Function

    ' Sample records: Ann Smith, the Customers group, the Denver pilot opportunity.
    Private Shared Function Ann() As MutableEntity
        ' The single ID is looked up and the first result is taken, so a missing record makes the
        ' index throw.
        Return PRIRALIN.GetActFramework().Contacts.GetContactsByID(Nothing, {ID(11)})(0)
    End Function

    Private Shared Function Customers() As MutableEntity
        Return PRIRALIN.GetActFramework().Groups.GetGroupsByID(Nothing, {ID(21)})(0)
    End Function

    Private Shared Function DenverPilot() As MutableEntity
        Return PRIRALIN.GetActFramework().Opportunities.GetOpportunitiesByID(Nothing, {ID(32)})(0)
    End Function

    Private Shared Function Staged(ByVal record As MutableEntity, ByVal field As String) As Object
        ' Staged reads through the host's descriptor rather than ActivityHelpers, so it shows what
        ' a write left on the record before any Update.
        Return PRIRALIN.GetActFramework().Fields.GetFields(record.RecordType).First(Function(f) f.Name = field).GetValue(record)
    End Function

    Private Shared Function Read(ByVal record As Object, ByVal field As String) As Object
        ' Every read in this class passes the same three flags, so each test exercises one read
        ' path.
        Return ActivityHelpers.GetFieldValue(record, field, True, False, True)
    End Function

    Private Shared Function Names(ByVal records As IEnumerable, Optional ByVal field As String = Nothing) As String
        ' The names are sorted before being joined with commas, so the assertions do not depend on
        ' the order the host returns; an empty result gives "".
        Return String.Join(",", records.Cast(Of Object)().Select(Function(r) If(field Is Nothing, r.ToString(), CStr(Read(r, field)))).OrderBy(Function(n) n))
    End Function

    ''' <summary>This process's open connections to the host's database server.</summary>
    Friend Shared Function OpenConnections(ByVal framework As ActFramework) As Integer
        ' The port is the part after the comma in the connection string's DataSource, such as
        ' "host,port"; a DataSource without a comma makes the index throw.
        Dim port As Integer = CInt(New SqlClient.SqlConnectionStringBuilder(framework.ConnectionString).DataSource.Split(","c)(1))
        ' The count covers every established TCP connection that the machine reports to that
        ' remote port.
        Return Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = port AndAlso c.State = Net.NetworkInformation.TcpState.Established)
    End Function

    ''' <summary>A field descriptor as the host hands one to the write path; its write may fail.</summary>
    Public Class FakeField
        ''' <summary>
        ''' These members mirror those of a host field descriptor, and the defaults describe a
        ''' character column of TBL_CONTACT.
        ''' </summary>
        Public Name As String = "Nope"
        Public TableName As String = "TBL_CONTACT"
        Public ColumnName As String = "NOPE"
        Public FieldType As Database.FieldDataType = Database.FieldDataType.Character
        Public FieldDataType As Database.FieldDataType = Database.FieldDataType.Character
        Public Failure As String
        Public Written As Object

        ''' <summary>
        ''' When Failure is set, the write throws with that message and Written keeps its old value;
        ''' otherwise Written holds the last value written.
        ''' </summary>
        Public Sub SetValue(ByVal record As Object, ByVal value As Object)
            If Failure IsNot Nothing Then Throw New InvalidOperationException(Failure)
            Written = value
        End Sub
    End Class

    <Fact>
    Public Sub ReadsAFieldAsText()
        LogOn()
        Assert.Equal("Boston", Read(Ann(), "City"))
        ' A contact and an opportunity go through the same read path, and both come back as text.
        Assert.Equal("Proposal", Read(DenverPilot(), "Stage"))
    End Sub

    <Fact>
    Public Sub FailedQueriesGiveTheirConnectionsBack()
        ' The stand-in's database has no record tables, so each read's lookup fails and the value
        ' comes from the descriptor; a one-character field's length is looked up in the database too;
        ' a contact's modification has no table to go to.
        Dim framework As ActFramework = LogOn("Field" & vbTab & "Contact" & vbTab & "Active" & vbTab & "YesNo" & vbTab & "1" & vbLf)
        Dim before As Integer = OpenConnections(framework)
        For i As Integer = 1 To 3
            Assert.Equal("Boston", Read(Ann(), "City"))
            Assert.Equal(0, ActivityHelpers.GetMaxFieldLength("Active", ActivityHelpers.ProcessContext.Contact))
            ' Assert.Throws only passes when the exception's type is exactly Exception, not a
            ' subclass.
            Assert.Throws(Of Exception)(Sub() ActivityHelpers.WriteFieldValue(Ann(), "Modification", Now, False, False, False))
        Next
        ' Each of the three passes runs three failing lookups, nine in all, so a leaking path
        ' would add up to nine connections; at most one extra, such as a pooled one, is allowed.
        Assert.InRange(OpenConnections(framework) - before, 0, 1)
    End Sub

    <Fact>
    Public Sub WritesAFieldThatUpdateSaves()
        LogOn()
        Dim contact As MutableEntity = Ann()
        ' WriteFieldValue only stages the value on the record; the Update call that follows is
        ' what saves it.
        ActivityHelpers.WriteFieldValue(contact, "City", "Paris", False, False, False)
        contact.Update()
        Assert.Equal("Paris", Read(contact, "City"))
    End Sub

    <Fact>
    Public Sub WritesTheRecordManager()
        LogOn()
        Dim group As MutableEntity = Customers()
        ' A group with no record manager reads as "" rather than Nothing.
        Assert.Equal("", Read(group, "Record Manager"))
        ActivityHelpers.WriteFieldValue(group, "Record Manager", "Pat", False, False, False)
        group.Update()
        Assert.Equal("Pat", Read(group, "Record Manager"))
        ' Writing the user name "Pat" sets the record's RecordManager, not just a text field.
        Assert.Equal("Pat", group.RecordManager.UserName)
    End Sub

    <Fact>
    Public Sub RecordsAModificationAndClearsAReference()
        Dim framework As ActFramework = LogOn()
        Dim group As MutableEntity = Customers()
        Using connection As New SqlClient.SqlConnection(framework.ConnectionString)
            connection.Open()
            ' The tables are made by hand: a modification log, and a groups table with five filler
            ' columns ahead of the reference columns, plus one row that references this group.
            For Each sql As String In {"CREATE TABLE actgroupsmodification (groupid NVARCHAR(40), date DATETIME, time NVARCHAR(8))",
                                       "CREATE TABLE actgroups (a, b, c, d, e, referencedid NVARCHAR(40), referencedentitytype NVARCHAR(20))",
                                       "INSERT INTO actgroups VALUES (1, 2, 3, 4, 5, '" & group.ID.ToString() & "', 'Contact')"}
                Call New SqlClient.SqlCommand(sql, connection).ExecuteNonQuery()
            Next
            ' A 3:45 PM modification is logged as the date 1/5/2024 with the time as 24-hour text,
            ' "15:45:00".
            ActivityHelpers.WriteFieldValue(group, "Modification", #1/5/2024 3:45:00 PM#, False, False, False)
            ' "DeleteA" with the group's ID clears referencedid on the rows that point at the
            ' group, while the entity type "Contact" stays.
            ActivityHelpers.WriteFieldValue(group, "DeleteA", group.ID.ToString(), False, False, False)
            Assert.Equal({group.ID.ToString(), #1/5/2024#, "15:45:00"}, DataAccess.Utilities.FillTableWithRetry(connection, "SELECT groupid, date, time FROM actgroupsmodification").Rows(0).ItemArray)
            Assert.Equal({DBNull.Value, "Contact"}, DataAccess.Utilities.FillTableWithRetry(connection, "SELECT referencedid, referencedentitytype FROM actgroups").Rows(0).ItemArray)
        End Using
    End Sub

    <Fact>
    Public Sub FindsContactsByFieldAndOperator()
        LogOn()
        ' The criteria are parallel arrays (names, values, three byte arrays, then the operators),
        ' one element per criterion.
        Dim found = ActivityHelpers.FindContacts(New String() {"City"}, New Object() {"Boston"}, New Byte() {0}, New Byte() {0}, New Byte() {0}, New Byte() {OperatorEnum.EqualTo})
        Assert.Equal("Ann Smith,Bob Jones,Pat", Names(found))
        ' Chris and Bob Jones contain no "a", so only the other three contacts match.
        found = ActivityHelpers.FindContacts(New String() {"Contact"}, New Object() {"a"}, New Byte() {0}, New Byte() {0}, New Byte() {0}, New Byte() {OperatorEnum.Contains})
        Assert.Equal("Ann Smith,Carla Diaz,Pat", Names(found))
    End Sub

    <Fact>
    Public Sub FindsCompaniesSortedByName()
        LogOn()
        ' Only Contoso is outside Boston, which places Northwind in Boston.
        Dim found = ActivityHelpers.FindCompanies(New String() {"City"}, New Object() {"Boston"}, New Byte() {0}, New Byte() {0}, New Byte() {0}, New Byte() {OperatorEnum.NotEqualTo})
        Assert.Equal("Contoso", Names(found))
        found = ActivityHelpers.FindCompanies(New String() {"Company"}, New Object() {"Z"}, New Byte() {0}, New Byte() {0}, New Byte() {0}, New Byte() {OperatorEnum.LessThan})
        ' The raw result is compared here without Names, so this checks that FindCompanies itself
        ' returns the companies in name order.
        Assert.Equal(New String() {"Contoso", "Northwind"}, found.Select(Function(c) c.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub FindsGroups()
        LogOn()
        ' BuildGroupList takes its operator in the fourth array, not the sixth as FindContacts
        ' does, and "cust" still matches "Customers" despite the case difference.
        Dim found = ActivityHelpers.BuildGroupList(New String() {"Group"}, New Object() {"cust"}, New Byte() {0}, New Byte() {OperatorEnum.StartsWith}, New Byte() {0}, New Byte() {0})
        Assert.Equal("Customers", Names(found))
    End Sub

    <Fact>
    Public Sub FindsOpportunitiesWhoseFieldsEqualTheValues()
        LogOn()
        Assert.Equal("Denver pilot", Names(ActivityHelpers.CollectMatchingOpportunities(New String() {"Stage"}, New Object() {"Proposal"}), "Opportunity Name"))
        ' Passing Nothing for both arrays applies no filter, so both opportunities come back.
        Assert.Equal("Boston rollout,Denver pilot", Names(ActivityHelpers.CollectMatchingOpportunities(Nothing, Nothing), "Opportunity Name"))
    End Sub

    <Fact>
    Public Sub FindsTheActivitiesOfADateWindow()
        ' Only the call on January 5 falls inside the January window; the March visit is left out.
        LogOn("Activity" & vbTab & vbTab & "Activity=Call" & vbTab & "Start Date=2024-01-05" & vbLf &
              "Activity" & vbTab & vbTab & "Activity=Visit" & vbTab & "Start Date=2024-03-01" & vbLf)
        Dim found = ActivityHelpers.GetActivitiesBetween(#1/1/2024#, #1/31/2024#)
        Assert.Equal("Call", Names(found))
    End Sub

    <Fact>
    Public Sub GivesHalfTheFieldLength()
        LogOn()
        ' City gives 16, half its length as the test's name says, while an unknown field gives 0
        ' instead of throwing.
        Assert.Equal(16, ActivityHelpers.GetMaxFieldLength("City", ActivityHelpers.ProcessContext.Contact))
        Assert.Equal(0, ActivityHelpers.GetMaxFieldLength("Nope", ActivityHelpers.ProcessContext.Contact))
    End Sub

    ' Rules and error paths.

    <Fact>
    Public Sub AnEmptyValueLooksForEmptyFieldsAndSaysSoInTheOperators()
        LogOn()
        Dim operators() As Byte = {OperatorEnum.EqualTo}
        ' The operators array is changed in place: an empty value turns EqualTo into IsEmpty, and
        ' that finds Chris and Pat, who have no phone.
        Dim found = ActivityHelpers.FindContacts(New String() {"Phone"}, New Object() {""}, New Byte() {0}, New Byte() {0}, New Byte() {0}, operators)
        Assert.Equal("Chris,Pat", Names(found))
        Assert.Equal(OperatorEnum.IsEmpty, CType(operators(0), OperatorEnum))
        operators = New Byte() {OperatorEnum.IsNotEmpty}
        ' IsNotEmpty is already an emptiness test, so it is kept, and it finds Northwind, the
        ' company with a record manager.
        Dim companies = ActivityHelpers.FindCompanies(New String() {"Record Manager"}, New Object() {""}, New Byte() {0}, New Byte() {0}, New Byte() {0}, operators)
        Assert.Equal("Northwind", Names(companies))
        Assert.Equal(OperatorEnum.IsNotEmpty, CType(operators(0), OperatorEnum))
    End Sub

    <Fact>
    Public Sub AnEmptyGroupValueKeepsOperator100AndMakesAnyOther101()
        Dim framework As ActFramework = LogOn()
        Dim group As MutableEntity = Customers()
        ' Customers is given a record manager here, so that with an empty value the two operators
        ' pick different groups.
        group.RecordManager = framework.CurrentUser
        group.Update()
        Dim search = Function(op As OperatorEnum) Names(ActivityHelpers.BuildGroupList(New String() {"Record Manager"}, New Object() {""}, New Byte() {0}, New Byte() {op}, New Byte() {0}, New Byte() {0}))
        Assert.Equal("Customers", search(OperatorEnum.IsNotEmpty))
        ' Contains with an empty value returns Prospects, the group without a record manager, not
        ' Customers.
        Assert.Equal("Prospects", search(OperatorEnum.Contains))
    End Sub

    <Fact>
    Public Sub CriteriaJoinByTheirLogicalOperators()
        LogOn()
        Dim columns() As String = {"City", "Contact"}
        Dim values() As Object = {"Denver", "Ann"}
        Dim operators() As Byte = {OperatorEnum.EqualTo, OperatorEnum.StartsWith}
        ' The first byte array joins each criterion to the next; with Or, Ann Smith (Contact
        ' starts with "Ann") joins the two Denver contacts.
        Assert.Equal("Ann Smith,Carla Diaz,Chris", Names(ActivityHelpers.FindContacts(columns, values, New Byte() {LogicalOperator.Or, 0}, New Byte() {0, 0}, New Byte() {0, 0}, operators)))
        ' With And, no contact matches, because Ann Smith is in Boston, not Denver.
        Assert.Equal("", Names(ActivityHelpers.FindContacts(columns, values, New Byte() {LogicalOperator.And, 0}, New Byte() {0, 0}, New Byte() {0, 0}, operators)))
    End Sub

    <Fact>
    Public Sub EachRowOfACriteriaListFindsItsOwnColumn()
        LogOn()
        ' BuildCriteria takes its field names as Object; an unknown name still gets a Column, but
        ' its FieldDescriptor is Nothing.
        Dim criteria() As Criteria = ActivityHelpers.BuildCriteria(New Object() {"City", "Nope"}, New Object() {"", ""}, New Byte() {0, 0}, New Byte() {3, 3}, New Byte() {0, 0}, New Byte() {0, 0})
        Assert.Equal("City", criteria(0).Column.FieldName)
        Assert.Null(criteria(1).Column.FieldDescriptor)
    End Sub

    ''' <summary>What run gives, while another thread closes the message boxes it shows.</summary>
    Friend Shared Function ClosingMessageBoxes(Of T)(ByVal run As Func(Of T)) As T
        Dim done As Boolean = False
        ' The closer thread dismisses message boxes every 10 ms until done is set, so a box shown
        ' by run cannot block the test.
        Dim closer As New Threading.Thread(Sub()
                                               Do Until done
                                                   WindowTests.CloseMessageBoxes()
                                                   Threading.Thread.Sleep(10)
                                               Loop
                                           End Sub)
        closer.Start()
        Try
            Return run()
        Finally
            ' done is set in Finally, so the closer stops whether run returns or throws.
            done = True
        End Try
    End Function

    <Fact>
    Public Sub ShortParallelArraysShowTheFailureAndGiveNothing()
        LogOn()
        ' The fourth array has one element where the others have two, so BuildCriteria shows a
        ' message and returns Nothing.
        Assert.Null(ClosingMessageBoxes(Function() ActivityHelpers.BuildCriteria(New Object() {"City", "Phone"}, New Object() {"Boston", "x"}, New Byte() {0, 0}, New Byte() {3}, New Byte() {0, 0}, New Byte() {0, 0})))
    End Sub

    <Fact>
    Public Sub ValuesAreConvertedToTheFieldsType()
        LogOn()
        Dim contact As MutableEntity = Ann()
        ActivityHelpers.WriteFieldValue(contact, "Birth Date", "1/1/1900", False, False, False)
        ' The date 1/1/1900 is staged as Nothing, that is, as no date.
        Assert.Null(Staged(contact, "Birth Date"))
        Dim deal As MutableEntity = DenverPilot()
        ActivityHelpers.WriteFieldValue(deal, "Total", "4750.5", False, False, False)
        ' The text "4750.5" is converted to the field's type, giving the Decimal 4750.5, and an
        ' empty text clears the value to Nothing.
        Assert.Equal(4750.5D, Staged(deal, "Total"))
        ActivityHelpers.WriteFieldValue(deal, "Total", "", False, False, False)
        Assert.Null(Staged(deal, "Total"))
    End Sub

    <Fact>
    Public Sub ANullDateIsNoDate()
        LogOn()
        Dim birthDate As Object = PRIRALIN.GetActFramework().Fields.GetFields(RecordType.Contact).First(Function(f) f.Name = "Birth Date")
        Assert.Null(ActivityHelpers.ConvertFieldValue(birthDate, Nothing))
    End Sub

    <Fact>
    Public Sub TheIndexedTablesFieldIsWrittenAndAFailedWriteReachesACallerWhoAsks()
        LogOn()
        Dim indexed As New FakeField With {.TableName = "TABLE_NAME", .ColumnName = "COLUMN_NAME"}
        ' The descriptor's table and column are given as TABLE_NAME and COLUMN_NAME, and
        ' UpdateFieldValue writes through its SetValue.
        ActivityHelpers.UpdateFieldValue(Ann(), indexed, "x")
        Assert.Equal("x", indexed.Written)
        Dim failing As New FakeField With {.Failure = "disk full"}
        ' Without the fourth argument, the failed write raises no exception; passing True lets it
        ' reach the caller with its message unchanged.
        ActivityHelpers.UpdateFieldValue(Ann(), failing, "x")
        Assert.Equal("disk full", Assert.Throws(Of InvalidOperationException)(Sub() ActivityHelpers.UpdateFieldValue(Ann(), failing, "x", True)).Message)
    End Sub

    <Fact>
    Public Sub UnknownAndBlankFieldNamesWriteNothing()
        LogOn()
        Dim contact As MutableEntity = Ann()
        ActivityHelpers.WriteFieldValue(contact, "No", "x", False, False, False)
        ActivityHelpers.WriteFieldValue(contact, "", "x", False, False, False)
        ' The unknown name "No" and a blank name both write nothing: "No" reads as "", and City
        ' stays Boston.
        Assert.Equal("", Read(contact, "No"))
        Assert.Equal("Boston", Read(contact, "City"))
    End Sub

End Class
