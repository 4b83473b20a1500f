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

    Private Shared Function LogOn(Optional ByVal extraLines As String = "") As ActFramework
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, IO.File.ReadAllText("sample.dat") & extraLines)
        Dim framework As New ActFramework()
        framework.LogOn(file, "Chris", "chris")
        BatchUpdater4ActAddin.AddIn.CurrentFramework = framework
        Return framework
    End Function

    Private Shared Function ID(ByVal last As Integer) As Guid
        Return New Guid("6a1f0d6e-0000-4000-8000-0000000000" & last.ToString("00"))
    End Function

    ' Sample records: Ann Smith, the company Northwind, the Customers group.
    Private Shared Function Ann() As MutableEntity
        Return BatchUpdater4ActAddin.AddIn.CurrentFramework.Contacts.GetContactsByID(Nothing, {ID(11)})(0)
    End Function

    Private Shared Function Northwind() As MutableEntity
        Return BatchUpdater4ActAddin.AddIn.CurrentFramework.Companies.GetCompaniesByID(Nothing, {ID(1)})(0)
    End Function

    Private Shared Function Staged(ByVal record As MutableEntity, ByVal field As String) As Object
        Return Descriptor(record.RecordType, field).GetValue(record)
    End Function

    Private Shared Function Descriptor(ByVal kind As RecordType, ByVal field As String) As Database.FieldDescriptor
        Return BatchUpdater4ActAddin.AddIn.CurrentFramework.Fields.GetFields(kind).First(Function(f) f.Name = field)
    End Function

    Private Shared Function Names(ByVal records As IEnumerable) As String
        Return String.Join(",", records.Cast(Of Object)().Select(Function(r) r.ToString()).OrderBy(Function(n) n))
    End Function

    ' Jobs.

    <Fact>
    Public Sub FindsCompaniesAndContactsFromCriteriaArrays()
        LogOn()
        Dim companies = AccessorSynchronizer.FindCompanies(New Object() {"Company"}, New Object() {"Z"}, New Object() {0}, New Object() {OperatorEnum.LessThan}, New Object() {0}, New Object() {0})
        Assert.Equal(New String() {"Contoso", "Northwind"}, companies.Select(Function(c) c.ToString()).ToArray())
        Dim contacts = AccessorSynchronizer.FindContacts(New Object() {"City", "Contact"}, New Object() {"Denver", "Ann"}, New Object() {LogicalOperator.Or, 0}, New Object() {OperatorEnum.EqualTo, OperatorEnum.StartsWith}, New Object() {0, 0}, New Object() {0, 0})
        Assert.Equal("Ann Smith,Carla Diaz,Chris", Names(contacts))
        Assert.Equal("Carla Diaz,Chris", Names(AccessorSynchronizer.FindContactsByField("City", "Denver")))
    End Sub

    <Fact>
    Public Sub BuildsCriteriaAndGroupLists()
        Dim framework As ActFramework = LogOn()
        Dim criteria() As Criteria = AccessorSynchronizer.BuildCriteria(New Object() {"City", "Phone"}, New Object() {"Boston", ""}, New Byte() {LogicalOperator.And, 0}, New Byte() {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, New Byte() {0, 0}, New Byte() {0, 0})
        Assert.Equal("Pat", Names(framework.Lookups.LookupContactsReplace(criteria, True, True).GetContacts(Nothing)))
        Dim sort As New Act.Shared.Collections.SortCriteria(Descriptor(RecordType.Contact, "City"), ComponentModel.ListSortDirection.Ascending)
        Assert.Equal(criteria, CType(AccessorSynchronizer.ToArrayList(New Object() {criteria(0), sort, criteria(1)}, False, False, False), Criteria()))
        Dim groups = AccessorSynchronizer.BuildGroupList(New Object() {"Group"}, New Object() {"cust"}, New Byte() {0}, New Byte() {OperatorEnum.StartsWith}, New Byte() {0}, New Byte() {0})
        Assert.Equal("Customers", Names(groups))
        Assert.Empty(AccessorSynchronizer.GetCriteriaColumns())
    End Sub

    <Fact>
    Public Sub FindsOpportunitiesWhoseFieldsMatch()
        LogOn()
        Dim found = AccessorSynchronizer.FindMatchingOpportunities(Nothing, Nothing)
        Assert.Equal("Boston rollout,Denver pilot", String.Join(",", found.Select(Function(o) Staged(o, "Opportunity Name")).OrderBy(Function(n) n)))
    End Sub

    <Fact>
    Public Sub ClearsAFieldAndSetsTheRecordManager()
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
    Public Sub ReadsARecordsOwnValue()
        LogOn()
        Assert.Equal(ID(11).ToString(), AccessorSynchronizer.GetFieldValue(Ann(), "", True, False, True))
    End Sub

    <Fact>
    Public Sub GivesFieldLengthTypeAndCategories()
        LogOn()
        Assert.Equal(16, AccessorSynchronizer.GetFieldLength("City", AccessorSynchronizer.RecordSource.Contact))
        Assert.Equal(GetType(Date), AccessorSynchronizer.GetFieldClrType(Descriptor(RecordType.Contact, "Birth Date")))
        Assert.Equal(GetType(Decimal), AccessorSynchronizer.GetFieldClrType(Descriptor(RecordType.Opportunity, "Total")))
        Assert.Equal(AccessorSynchronizer.TypeCategory.Numeric, AccessorSynchronizer.GetTypeCategory(GetType(Double)))
        Assert.Equal(AccessorSynchronizer.TypeCategory.FloatingPoint, AccessorSynchronizer.GetValueCategory(1.5))
    End Sub

    ' Rules and error paths.

    <Fact>
    Public Sub ABlankValueSearchesForEmptyFieldsAndSaysSoInTheOperators()
        LogOn()
        Dim operators() As Object = {OperatorEnum.EqualTo}
        Dim found = AccessorSynchronizer.FindContacts(New Object() {"Phone"}, New Object() {""}, New Object() {0}, operators, New Object() {0}, New Object() {0})
        Assert.Equal("Chris,Pat", Names(found))
        Assert.Equal(OperatorEnum.IsEmpty, CType(operators(0), OperatorEnum))
        Dim codes() As Byte = {OperatorEnum.Contains}
        AccessorSynchronizer.BuildCriteria(New Object() {"City"}, New Object() {" "}, New Byte() {0}, codes, New Byte() {0}, New Byte() {0})
        Assert.Equal(OperatorEnum.IsEmpty, CType(codes(0), OperatorEnum))
    End Sub

    <Fact>
    Public Sub ABlankFieldNameCancelsTheWholeSearch()
        LogOn()
        Assert.Null(AccessorSynchronizer.FindCompanies(New Object() {"City", " "}, New Object() {"Boston", "x"}, New Object() {0, 0}, New Object() {3, 3}, New Object() {0, 0}, New Object() {0, 0}))
        Assert.Null(AccessorSynchronizer.BuildCriteria(New Object() {""}, New Object() {"x"}, New Byte() {0}, New Byte() {3}, New Byte() {0}, New Byte() {0}))
    End Sub

    <Fact>
    Public Sub EachRowOfACriteriaListFindsItsOwnColumn()
        LogOn()
        Dim criteria() As Criteria = AccessorSynchronizer.BuildCriteria(New Object() {"City", "Nope"}, New Object() {"", ""}, New Byte() {0, 0}, New Byte() {3, 3}, New Byte() {0, 0}, New Byte() {0, 0})
        Assert.Equal("City", criteria(0).Column.FieldName)
        Assert.Null(criteria(1).Column)
    End Sub

    <Fact>
    Public Sub YesNoValuesSearchAsTruthAndDatesAsText()
        LogOn("Field" & vbTab & "Contact" & vbTab & "Active" & vbTab & "YesNo" & vbTab & "1" & vbLf)
        Dim values() As Object = {True}
        AccessorSynchronizer.FindContacts(New Object() {"Active"}, values, New Object() {0}, New Object() {3}, New Object() {0}, New Object() {0})
        Assert.Equal(ValueEnum.intoperand, CType(values(0), ValueEnum))
        Assert.Equal("Ann Smith", Names(AccessorSynchronizer.FindContactsByField("Birth Date", #4/2/1980#)))
    End Sub

    <Fact>
    Public Sub UnknownFieldsHaveNoLengthAndOnlyUsersCanManage()
        LogOn()
        Assert.Equal(0, AccessorSynchronizer.GetFieldLength("Nope", AccessorSynchronizer.RecordSource.Contact))
        Assert.Throws(Of InvalidCastException)(Sub() AccessorSynchronizer.AssignUserToEntity(Ann(), "Pat"))
        Assert.Equal(AccessorSynchronizer.TypeCategory.Text, AccessorSynchronizer.GetValueCategory(5L))
    End Sub

End Class
