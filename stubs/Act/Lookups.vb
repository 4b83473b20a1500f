' Stand-in for the CRM host program's lookups (not the host): each value domain offers the
' operators that make sense for it, and a lookup keeps the records of one type whose fields meet
' a list of criteria.
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities

Namespace Act.Framework.Lookups
    ' The numbers are the ones the project's code casts from (3 equal, 100/101 not empty/empty).
    Public Enum OperatorEnum As Byte
        Contains = 0
        DoesNotContain = 1
        StartsWith = 2
        EqualTo = 3
        NotEqualTo = 4
        EndsWith = 5
        LessThan = 6
        LessThanOrEqualTo = 7
        GreaterThan = 8
        GreaterThanOrEqualTo = 9
        IsNotEmpty = 100
        IsEmpty = 101
        ' Other names the project uses.
        Equal = EqualTo
        Begins = StartsWith
    End Enum

    Public Enum LogicalOperator As Byte
        None = 0
        [And] = 1
        [Or] = 2
    End Enum

    ' A value that stands for no text: yes, no, or an empty field.
    Public Enum ValueEnum
        intoperand = 1
        stringoperand = 2
        isNull = 100
    End Enum

    Public Class [Operator]
        Friend Sub New(ByVal value As OperatorEnum, ByVal name As String)
            OperatorEnum = value
            Me.Name = name
        End Sub

        Public ReadOnly Property OperatorEnum As OperatorEnum
        Public ReadOnly Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class CriteriaColumn
        Friend Sub New(ByVal field As FieldDescriptor)
            FieldDescriptor = field
        End Sub

        Public ReadOnly Property FieldDescriptor As FieldDescriptor

        Public ReadOnly Property DBField As FieldDescriptor
            Get
                Return FieldDescriptor
            End Get
        End Property

        Public ReadOnly Property Column As FieldDescriptor
            Get
                Return FieldDescriptor
            End Get
        End Property

        Public ReadOnly Property FieldName As String
            Get
                Return FieldDescriptor.Name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return FieldDescriptor.DisplayName
        End Function
    End Class

    ''' <summary>
    ''' The column of a table and column name (or display name); with no table, the first field of
    ''' that column. It has no field when none matches.
    ''' </summary>
    Public Class SmartFieldCriteriaColumn
        Inherits CriteriaColumn
        Public Sub New(ByVal framework As ActFramework, ByVal table As String, ByVal column As String, ByVal useDisplayName As Boolean)
            MyBase.New(framework.FieldList.Find(Function(f) (table = "" OrElse String.Equals(f.TableName, table, StringComparison.OrdinalIgnoreCase)) AndAlso (String.Equals(f.ColumnName, column, StringComparison.OrdinalIgnoreCase) OrElse (useDisplayName AndAlso String.Equals(f.DisplayName, column, StringComparison.OrdinalIgnoreCase)))))
        End Sub
    End Class

    Public Class Criteria
        ''' <summary>
        ''' The open and close bracket counts are not kept, so MatchesAll joins the criteria
        ''' strictly left to right with no grouping; the host's lookups use these counts to group
        ''' criteria in brackets.
        ''' </summary>
        Public Sub New(ByVal logicalOperator As LogicalOperator, ByVal openBrackets As Byte, ByVal closeBrackets As Byte, ByVal column As CriteriaColumn, ByVal [operator] As OperatorEnum, ByVal value As Object)
            Me.LogicalOperator = logicalOperator
            Me.Column = column
            Me.Operator = [operator]
            Me.Value = value
        End Sub

        ''' <summary>Joins this criterion to the next one.</summary>
        Public Property LogicalOperator As LogicalOperator
        Public ReadOnly Property Column As CriteriaColumn
        Public ReadOnly Property [Operator] As OperatorEnum
        Public ReadOnly Property Value As Object

        Friend Function Matches(ByVal entity As MutableEntity) As Boolean
            Dim field As Object = Column.FieldDescriptor.GetValue(entity)
            Dim text As String = If(field Is Nothing OrElse TypeOf field Is DBNull, "", CStr(field))
            Dim wanted As String
            Select Case True
                Case TypeOf Value Is ValueEnum AndAlso CType(Value, ValueEnum) = ValueEnum.isNull
                    wanted = ""
                Case TypeOf Value Is ValueEnum
                    wanted = CStr(CType(Value, ValueEnum) = ValueEnum.intoperand)
                Case Else
                    wanted = If(Value Is Nothing, "", CStr(Value))
            End Select
            Select Case [Operator]
                Case OperatorEnum.IsEmpty
                    Return text.Trim() = ""
                Case OperatorEnum.IsNotEmpty
                    Return text.Trim() <> ""
                Case OperatorEnum.Contains
                    Return text.IndexOf(wanted, StringComparison.OrdinalIgnoreCase) >= 0
                Case OperatorEnum.DoesNotContain
                    Return text.IndexOf(wanted, StringComparison.OrdinalIgnoreCase) < 0
                Case OperatorEnum.StartsWith
                    Return text.StartsWith(wanted, StringComparison.OrdinalIgnoreCase)
                Case OperatorEnum.EndsWith
                    Return text.EndsWith(wanted, StringComparison.OrdinalIgnoreCase)
            End Select
            Dim order As Integer = Compare(text, wanted)
            Select Case [Operator]
                Case OperatorEnum.EqualTo
                    Return order = 0
                Case OperatorEnum.NotEqualTo
                    Return order <> 0
                Case OperatorEnum.LessThan
                    Return order < 0
                Case OperatorEnum.LessThanOrEqualTo
                    Return order <= 0
                Case OperatorEnum.GreaterThan
                    Return order > 0
                Case Else
                    Return order >= 0
            End Select
        End Function

        ' Numbers compare as numbers, dates as dates, yes/no as truth, anything else as text.
        Private Shared Function Compare(ByVal text As String, ByVal wanted As String) As Integer
            Dim a, b As Double
            Dim d, e As Date
            Dim x, y As Boolean
            If Double.TryParse(text, a) AndAlso Double.TryParse(wanted, b) Then Return a.CompareTo(b)
            If Date.TryParse(text, d) AndAlso Date.TryParse(wanted, e) Then Return d.CompareTo(e)
            If Boolean.TryParse(text, x) AndAlso Boolean.TryParse(wanted, y) Then Return x.CompareTo(y)
            Return String.Compare(text, wanted, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Criteria joined left to right by their logical operators (None counts as And).</summary>
        Friend Shared Function MatchesAll(ByVal criteria() As Criteria, ByVal entity As MutableEntity) As Boolean
            Dim result As Boolean = True
            Dim join As LogicalOperator = LogicalOperator.And
            For Each item As Criteria In criteria
                If item Is Nothing Then Continue For
                If join = LogicalOperator.Or Then result = result Or item.Matches(entity) Else result = result And item.Matches(entity)
                join = item.LogicalOperator
            Next
            Return result
        End Function
    End Class

    ''' <summary>The records of one type that meet the criteria, in data-file order or sorted.</summary>
    Public MustInherit Class RecordLookup(Of T As MutableEntity)
        Private ReadOnly _framework As ActFramework
        Private ReadOnly _kind As RecordType
        Private ReadOnly _criteria() As Criteria

        Protected Sub New(ByVal framework As ActFramework, ByVal kind As RecordType, ByVal criteria() As Criteria)
            _framework = framework
            _kind = kind
            _criteria = criteria
        End Sub

        Protected Function Find(ByVal sort() As Act.Shared.Collections.SortCriteria) As List(Of T)
            Dim found As List(Of T) = _framework.Records(_kind).FindAll(Function(r) Criteria.MatchesAll(_criteria, r)).ConvertAll(Function(r) CType(r, T))
            If sort IsNot Nothing Then
                For i As Integer = sort.Length - 1 To 0 Step -1
                    found = sort(i).Apply(found)
                Next
            End If
            Return found
        End Function
    End Class

    Public Class ContactLookup
        Inherits RecordLookup(Of Contacts.Contact)
        Friend Sub New(ByVal framework As ActFramework, ByVal criteria() As Criteria)
            MyBase.New(framework, RecordType.Contact, criteria)
        End Sub

        Public Function GetContacts(ByVal sort() As Act.Shared.Collections.SortCriteria) As Contacts.ContactList
            Return New Contacts.ContactList(Find(sort))
        End Function
    End Class

    Public Class CompanyLookup
        Inherits RecordLookup(Of Companies.Company)
        Friend Sub New(ByVal framework As ActFramework, ByVal criteria() As Criteria)
            MyBase.New(framework, RecordType.Company, criteria)
        End Sub

        Public Function GetCompanies(ByVal sort() As Act.Shared.Collections.SortCriteria) As Companies.CompanyList
            Return New Companies.CompanyList(Find(sort))
        End Function
    End Class

    Public Class GroupLookup
        Inherits RecordLookup(Of Groups.Group)
        Public Sub New(ByVal framework As ActFramework, ByVal criteria() As Criteria)
            MyBase.New(framework, RecordType.Group, criteria)
        End Sub

        Public Function GetGroups(ByVal sort() As Act.Shared.Collections.SortCriteria) As Groups.GroupList
            Return New Groups.GroupList(Find(sort))
        End Function
    End Class

    Partial Public Class LookupManager
        Private ReadOnly _framework As ActFramework
        Private Shared ReadOnly Names As New Dictionary(Of OperatorEnum, String) From {
            {OperatorEnum.EqualTo, "Equal to"}, {OperatorEnum.NotEqualTo, "Not equal to"}, {OperatorEnum.Contains, "Contains"},
            {OperatorEnum.DoesNotContain, "Does not contain"}, {OperatorEnum.StartsWith, "Starts with"}, {OperatorEnum.EndsWith, "Ends with"},
            {OperatorEnum.LessThan, "Less than"}, {OperatorEnum.LessThanOrEqualTo, "Less than or equal to"}, {OperatorEnum.GreaterThan, "Greater than"},
            {OperatorEnum.GreaterThanOrEqualTo, "Greater than or equal to"}, {OperatorEnum.IsEmpty, "Is empty"}, {OperatorEnum.IsNotEmpty, "Is not empty"}}

        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        Public Function GetOperators(ByVal domain As MetaData.DomainEnum) As [Operator]()
            Dim values() As OperatorEnum
            Select Case domain
                Case MetaData.DomainEnum.Text
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo, OperatorEnum.Contains, OperatorEnum.DoesNotContain, OperatorEnum.StartsWith, OperatorEnum.EndsWith, OperatorEnum.IsEmpty, OperatorEnum.IsNotEmpty}
                Case MetaData.DomainEnum.Number, MetaData.DomainEnum.Currency, MetaData.DomainEnum.Date, MetaData.DomainEnum.Time
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo, OperatorEnum.LessThan, OperatorEnum.LessThanOrEqualTo, OperatorEnum.GreaterThan, OperatorEnum.GreaterThanOrEqualTo, OperatorEnum.IsEmpty, OperatorEnum.IsNotEmpty}
                Case MetaData.DomainEnum.YesNo
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo}
                Case MetaData.DomainEnum.Other
                    values = {OperatorEnum.EqualTo, OperatorEnum.NotEqualTo, OperatorEnum.IsEmpty, OperatorEnum.IsNotEmpty}
                Case Else
                    values = {}
            End Select
            Return Array.ConvertAll(values, Function(v) New [Operator](v, Names(v)))
        End Function

        ''' <summary>The column of a field, by its table and column name; Nothing when none has them.</summary>
        Public Function GetCriteriaColumn(ByVal table As String, ByVal column As String, ByVal useDisplayName As Boolean) As CriteriaColumn
            Dim found As New SmartFieldCriteriaColumn(_framework, table, column, useDisplayName)
            Return If(found.FieldDescriptor Is Nothing, Nothing, found)
        End Function

        ''' <summary>The column of the field whose table and column names the key joins; Nothing when none.</summary>
        Public Function GetCriteriaColumn(ByVal key As String, ByVal useDisplayName As Boolean) As CriteriaColumn
            Dim field As FieldDescriptor = _framework.FieldList.Find(Function(f) key.StartsWith(f.TableName, StringComparison.OrdinalIgnoreCase) AndAlso key.EndsWith(f.ColumnName, StringComparison.OrdinalIgnoreCase))
            Return If(field Is Nothing, Nothing, New CriteriaColumn(field))
        End Function

        Public Function GetCriteriaColumn(ByVal field As FieldDescriptor) As CriteriaColumn
            Return New CriteriaColumn(field)
        End Function

        Public Function LookupContactsReplace(ByVal criteria() As Criteria, ByVal replace As Boolean, ByVal includeUsers As Boolean) As ContactLookup
            Return New ContactLookup(_framework, criteria)
        End Function

        Public Function LookupCompaniesReplace(ByVal criteria() As Criteria) As CompanyLookup
            Return New CompanyLookup(_framework, criteria)
        End Function
    End Class
End Namespace

Namespace Act.Framework.MetaData
    Public Enum DomainEnum
        None
        Text
        Number
        [Date]
        Time
        YesNo
        Currency
        Other
    End Enum

    ''' <summary>The kind of search a field's values allow, by its data type.</summary>
    Public Enum OperatorKind
        Text
        Number
        [Date]
        Time
        YesNo
        Currency
        Other
    End Enum

    Public NotInheritable Class Enums
        Public Shared Function GetDomainEnumFromOperatorKindEnum(ByVal kind As OperatorKind) As DomainEnum
            Return CType([Enum].Parse(GetType(DomainEnum), kind.ToString()), DomainEnum)
        End Function
    End Class

    ''' <summary>A kind of record, as the lookups name it.</summary>
    Public Class Entity
        Friend Sub New(ByVal recordType As RecordType)
            Me.RecordType = recordType
        End Sub
        Public ReadOnly Property RecordType As RecordType
    End Class

    Public NotInheritable Class EntityConfigurations
        ''' <summary>The kind of record of that singular name ("Contact", ...); Nothing for another name.</summary>
        Public Shared Function GetByNameSingular(ByVal name As String) As Entity
            Dim kind As RecordType
            If [Enum].TryParse(name, True, kind) Then Return New Entity(kind)
            Return Nothing
        End Function
    End Class
End Namespace

Namespace Act.[Shared].Collections
    ''' <summary>Orders records by one field's value.</summary>
    Public Class SortCriteria
        Public Sub New(ByVal field As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection)
            Me.Field = field
            Me.Direction = direction
        End Sub

        Public ReadOnly Property Field As System.ComponentModel.PropertyDescriptor
        Public ReadOnly Property Direction As System.ComponentModel.ListSortDirection

        Friend Function Apply(Of T)(ByVal items As List(Of T)) As List(Of T)
            Dim sorted As IEnumerable(Of T)
            If Direction = System.ComponentModel.ListSortDirection.Ascending Then
                sorted = items.OrderBy(Function(i) CStr(Field.GetValue(i)), StringComparer.OrdinalIgnoreCase)
            Else
                sorted = items.OrderByDescending(Function(i) CStr(Field.GetValue(i)), StringComparer.OrdinalIgnoreCase)
            End If
            Return sorted.ToList()
        End Function
    End Class
End Namespace
