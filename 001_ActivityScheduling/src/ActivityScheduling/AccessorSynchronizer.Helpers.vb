Imports Act.Framework
Imports Act.Framework.Database
Imports Microsoft.VisualBasic.CompilerServices

Namespace ActivityScheduling
    Partial Friend Module AccessorSynchronizer

        ''' <summary>The kind of record a field belongs to; the numbers are the host's RecordType.</summary>
        Public Enum RecordSource
            ''' <summary>
            ''' ToRecordType converts these values to the host's RecordType by number alone, so each
            ''' value must stay equal to the host's number for the same kind; renumbering or
            ''' reordering would send a source to another record type.
            ''' </summary>
            Contact = 0
            Company = 1
            Group = 2
            Opportunity = 3
            ''' <summary>
            ''' SynchronizeField stores the lower-cased member name, so Activity becomes "activity",
            ''' which GetFieldDescriptor has no case for; entries made for it get no descriptor, so
            ''' MaxLength stays 0 and TableName and ColumnName stay Nothing.
            ''' </summary>
            Activity = 4
        End Enum

        ''' <summary>The kind of a value or a type.</summary>
        Public Enum TypeCategory
            Text
            Numeric
            DateValue
            Logical
            FloatingPoint
        End Enum

        ''' <summary>A company's values as imported, and whether they may replace what is there.</summary>
        Public Class CompanyValues
            ''' <summary>
            ''' FillCompany replaces an empty value with a default and then reads it through CBool,
            ''' so any non-empty value must convert to Boolean or the fill throws.
            ''' </summary>
            Public OverwriteSetting As String = ""
            Public CompanyName As String = ""
            Public Detail1 As String = ""
            Public Detail2 As String = ""
            Public Detail3 As String = ""
            Public Detail4 As String = ""
            Public Detail5 As String = ""
            Public Detail6 As String = ""
            Public Detail7 As String = ""
            Public Detail8 As String = ""
            Public CustomFieldNames() As String
            Public CustomFieldValues() As String

            ''' <summary>
            ''' A Nothing name array counts as no custom fields, so FillCompany's loop runs zero
            ''' times.
            ''' </summary>
            Public Function CustomFieldCount() As Integer
                Return If(CustomFieldNames Is Nothing, 0, CustomFieldNames.Length)
            End Function
        End Class

        ' Whether failed writes are reported in message boxes (off unless a caller turns it on).
        Public CompatibilityMode As Boolean

        ' Set once a nullable write failed: later writes go straight to SetValue.
        Public HasFullNullSupport As Boolean

        ' The code hides its own strings behind these getters; each returns a marker for the id.
        Public Function GetText(ByVal id As Integer) As String
            ' GetText(42) returns "#42"; the same id always gives the same text.
            Return "#" & id
        End Function

        Public Function GetString(ByVal id As Integer) As String
            Return "#" & id
        End Function

        ''' <summary>
        ''' CreateOpportunity and FillCompany pass these results as member and field names to
        ''' CallByName, GetFieldValue and ApplyFieldUpdate, so equal ids always name the same
        ''' member.
        ''' </summary>
        Public Function ResourceString(ByVal id As Integer) As String
            Return "#" & id
        End Function

        ''' <summary>
        ''' The host's descriptor of a field for the record type an entity names (a record class name,
        ''' singular or plural, or the codes "CMP" company and "COM" contact); Nothing when there is none.
        ''' With byDisplayName display names match too; with ignoreCase the case does not matter. A field
        ''' name that is the entity's own code stands for the field that names the record. A database
        ''' column name ("fullname") matches in any case.
        ''' </summary>
        Public Function GetFieldDescriptor(ByVal fieldName As Object, ByVal entity As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Dim recType As RecordType
            ' The entity is trimmed and lower-cased before matching, so " Companies " selects
            ' Company; a Nothing entity ends in Case Else.
            Select Case LCase(Trim(CStr(entity)))
                Case "contact", "contacts", "com"
                    recType = RecordType.Contact
                Case "company", "companies", "cmp"
                    recType = RecordType.Company
                Case "group", "groups"
                    recType = RecordType.Group
                Case "opportunity", "opportunities"
                    recType = RecordType.Opportunity
                Case "note", "notes"
                    recType = RecordType.Note
                Case "history", "histories"
                    recType = RecordType.History
                ' Any other text, including "activity", returns Nothing without reading the host's
                ' fields.
                Case Else
                    Return Nothing
            End Select
            Dim name As String = CStr(fieldName)
            ' This test uses the untrimmed entity text: fieldName "cmp" with entity "CMP" becomes
            ' "Company", but with entity " CMP" the name stays "cmp".
            If String.Equals(name, CStr(entity), StringComparison.OrdinalIgnoreCase) Then name = recType.ToString()
            Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            For Each field As FieldDescriptor In CurrentFramework.Fields.GetFields(recType)
                ' Or does not short-circuit, so all three tests run for each field, and the first
                ' field in the host's order that passes any one of them wins. With byDisplayName
                ' False, display names are never matched.
                If String.Equals(field.Name, name, comparison) Or (byDisplayName And String.Equals(field.DisplayName, name, comparison)) Or String.Equals(field.ColumnName, name, StringComparison.OrdinalIgnoreCase) Then Return field
            Next
            Return Nothing
        End Function

        Public Function GetBuaField(ByVal fieldName As Object, ByVal entity As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Return GetFieldDescriptor(fieldName, entity, byDisplayName, ignoreCase)
        End Function

        ''' <summary>The contact field that the first part of "field&lt;sep&gt;table" names.</summary>
        Public Function ParseForTokens(ByVal text As Object, ByVal separator As String, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            ' The first token is not trimmed and the entity is always "contact"; for
            ' "Email|Contacts" with "|" only "Email" is looked up and the table part is ignored.
            Return GetFieldDescriptor(ParseFirstToken(text, separator, False, False, False), "contact", byDisplayName, ignoreCase)
        End Function

        ''' <summary>The text before the separator; all of it when there is none.</summary>
        Public Function ParseFirstToken(ByVal text As Object, ByVal separator As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean) As String
            Dim value As String = CStr(text)
            ' InStr is 1-based and gives 0 when the separator is absent; an empty separator
            ' returns the whole text.
            If separator = "" OrElse InStr(value, separator) = 0 Then Return value
            ' For "City.Company" with ".", InStr gives 5 and Left takes 4 characters: "City".
            Return Left(value, InStr(value, separator) - 1)
        End Function

        ''' <summary>The text after the separator; "" when there is none.</summary>
        Public Function ParseSecondToken(ByVal text As Object, ByVal separator As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean) As String
            Dim value As String = CStr(text)
            If separator = "" OrElse InStr(value, separator) = 0 Then Return ""
            ' For "City.Company" with ".", Mid starts at 5 + 1 = 6 and returns "Company"; only the
            ' first separator splits, so "a.b.c" gives "b.c".
            Return Mid(value, InStr(value, separator) + Len(separator))
        End Function

        ''' <summary>The criteria columns of every field of the entity; none without one.</summary>
        Public Function GetEntityFieldDescriptors(ByVal framework As ActFramework, ByVal entity As MetaData.Entity) As Lookups.CriteriaColumn()
            ' An empty array is returned, not Nothing, so callers can loop over the result without
            ' a check.
            If entity Is Nothing Then Return New Lookups.CriteriaColumn() {}
            Dim columns As New List(Of Lookups.CriteriaColumn)
            For Each field As FieldDescriptor In framework.Fields.GetFields(entity.RecordType)
                ' One criteria column is added per field, in the order the host returns the
                ' fields.
                columns.Add(framework.Lookups.GetCriteriaColumn(field))
            Next
            Return columns.ToArray()
        End Function

        ''' <summary>The filter criteria out of a list of criteria and sort criteria.</summary>
        Friend Function ExtractFilterCriteria(ByVal items As ArrayList, ByVal trimsrch As Boolean, ByVal trimtd As Boolean, ByVal trimcdl As Boolean) As Object
            ' OfType keeps only the items that are Criteria, in their list order, and drops
            ' everything else, such as sort criteria.
            Return items.OfType(Of Lookups.Criteria)().ToArray()
        End Function

        Public Function GetValueAsString(ByVal value As Object) As String
            ' " Yes " becomes "yes", so callers can compare the result with lower-case text.
            Return LCase(Trim(CStr(value)))
        End Function

        Public Sub EstablishVariables()
            ' The cache is created only when there is none, so repeated calls keep the entries
            ' already registered.
            If _cachedItems Is Nothing Then _cachedItems = New ContactFieldTypes.ContactFieldEntry() {}
        End Sub

        Public Function IsFieldEntryValid(ByVal entry As ContactFieldTypes.ContactFieldEntry) As Boolean
            Return entry IsNot Nothing
        End Function

        Public Function IsFieldEntryCached(ByVal entry As ContactFieldTypes.ContactFieldEntry) As Boolean
            ' True exactly when FindMatchingItem returns an entry for it.
            Return FindMatchingItem(entry) IsNot Nothing
        End Function

        ''' <summary>The cached entry of the same field, else the entry itself.</summary>
        Public Function ResolveFieldEntry(ByVal entry As ContactFieldTypes.ContactFieldEntry) As ContactFieldTypes.ContactFieldEntry
            ' The two-argument If calls FindMatchingItem once and falls back to the given entry
            ' only when that call returns Nothing.
            Return If(FindMatchingItem(entry), entry)
        End Function

        ''' <summary>Registers the field's entry for the kind of record in the field cache.</summary>
        Public Sub SynchronizeField(ByVal fieldName As String, ByVal source As RecordSource, ByVal keep As Boolean)
            Dim entries As New List(Of ContactFieldTypes.ContactFieldEntry)
            If _cachedItems IsNot Nothing Then entries.AddRange(CType(_cachedItems, ContactFieldTypes.ContactFieldEntry()))
            ' With keep False, every earlier entry of that field name is removed whatever its
            ' entity, using a case-sensitive comparison; with keep True, the same name can pile
            ' up. For example, with ("Email","contact") cached, SynchronizeField("Email", Company,
            ' False) leaves only ("Email","company").
            If Not keep Then entries.RemoveAll(Function(e) e.FieldName = fieldName)
            ' Opportunity becomes "opportunity", a String, so the entry's constructor keeps it as
            ' the entity name and looks up the field's descriptor right away.
            entries.Add(New ContactFieldTypes.ContactFieldEntry(fieldName, LCase(source.ToString())))
            _cachedItems = entries.ToArray()
        End Sub

        Public Function ToRecordType(ByVal source As RecordSource) As RecordType
            ' The value is converted by number alone, so it depends on the numbering kept in
            ' RecordSource.
            Return CType(source, RecordType)
        End Function

        Public Function GetConnectionString() As String
            Return CurrentFramework.ConnectionString
        End Function

        Public Function GetDatabaseName(ByVal framework As ActFramework) As String
            Return framework.DatabaseName
        End Function

        Public Function GetFrameworkVersion(ByVal framework As ActFramework) As String
            ' The version is read from the assembly that defines the framework object's type, and
            ' all four version parts are returned.
            Return framework.GetType().Assembly.GetName().Version.ToString()
        End Function

        Public Function GetCurrentUser(ByVal framework As ActFramework) As Users.User
            Return framework.CurrentUser
        End Function

        Public Function ToText(ByVal value As Object) As String
            ' Nothing and DBNull both become "", so ToNumber reads them as 0.
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return CStr(value)
        End Function

        Public Function ToNumber(ByVal value As Object) As Integer
            ' Val reads only a leading number ("12abc" gives 12, "abc" and "" give 0), and CInt
            ' rounds halves to even (2.5 gives 2, 3.5 gives 4); a value outside the Integer range
            ' throws OverflowException.
            Return CInt(Val(ToText(value)))
        End Function

        Public Function ToAmount(ByVal value As Object) As Decimal
            ' Unlike ToText and ToNumber, DBNull is not handled here and throws
            ' InvalidCastException; Nothing gives 0.
            Return CDec(value)
        End Function

        Public Function ToFlag(ByVal value As Object) As Boolean
            ' Text such as "True" or "false" converts in any case, and numeric text is True when
            ' it is non-zero; other text such as "yes" throws InvalidCastException.
            Return CBool(value)
        End Function

        Public Function ToLongValue(ByVal value As Object) As Long
            Return CLng(value)
        End Function

        Public Function TextMatches(ByVal text As String, ByVal other As String) As Boolean
            ' The comparison is ordinal and case-sensitive, so "a" and "A" differ, and Nothing
            ' does not equal "".
            Return String.Equals(text, other, StringComparison.Ordinal)
        End Function

        Public Function GetAssignmentValue() As Date
            ' This is today's local date with the time set to midnight.
            Return Now.Date
        End Function

        Public Sub SetFullName(ByVal contact As Contacts.Contact, ByVal fullName As String)
            contact.Deleted = fullName
        End Sub

        Public Function GetNameParts(ByVal contact As Contacts.Contact) As Contacts.ContactNameParts
            Return contact.Context
        End Function

        Public Sub UpdateNameParts(ByVal parts As Contacts.ContactNameParts, ByVal fullName As String, ByVal firstName As String, ByVal lastName As String, ByVal middleName As String)
            parts.FirstName = firstName
            parts.LastName = lastName
            parts.MiddleName = middleName
        End Sub

        Public Function GetOpportunityManager(ByVal framework As ActFramework) As Opportunities.OpportunityManager
            Return framework.Opportunities
        End Function

        Public Function GetOpportunities(ByVal manager As Opportunities.OpportunityManager, ByVal entity As Object) As Opportunities.OpportunityList
            Return manager.GetOpportunities(entity)
        End Function

        Public Function GetProcesses(ByVal manager As Opportunities.OpportunityManager) As Object()
            Return manager.GetProcesses()
        End Function

        Public Function GetProcessName(ByVal process As Object) As String
            ' The process is typed Object, so Name is resolved at run time; an object without it
            ' throws MissingMemberException. The same holds for the other Object-typed accessors
            ' here.
            Return process.Name
        End Function

        Public Function GetProcessStages(ByVal process As Object) As Object()
            Return process.GetStages()
        End Function

        Public Function GetStageName(ByVal stage As Object) As String
            Return stage.Name
        End Function

        Public Function GetActivityManager(ByVal framework As ActFramework) As Activities.ActivityManager
            Return framework.Activities
        End Function

        Public Function GetActivities(ByVal manager As Activities.ActivityManager, ByVal sort As Activities.ActivitySortCriteria, ByVal filters() As Activities.ActivityInFilterCriteria, ByVal startDate As Date, ByVal endDate As Date) As Activities.ActivityList
            Return manager.GetActivities(sort, filters, startDate, endDate)
        End Function

        Public Function GetListCount(ByVal list As Object) As Integer
            Return list.Count
        End Function

        Public Function GetListItem(ByVal list As Object, ByVal index As Integer) As Object
            ' The index is passed to the list's default member at run time, so whether it starts
            ' at 0 or 1 is up to the list.
            Return list(index)
        End Function

        Public Function GetStartTimeText(ByVal activity As Activities.Activity) As String
            Return activity.StartTime
        End Function

        Public Function GetEndTimeText(ByVal activity As Activities.Activity) As String
            Return activity.EndTime
        End Function

        Public Function GetStartTime(ByVal activity As Activities.Activity) As Date
            Return activity.StartDate
        End Function

        Public Function GetEndTime(ByVal activity As Activities.Activity) As Date
            Return activity.EndDate
        End Function

        Public Function CompareText(ByVal text As String, ByVal other As String, ByVal ignoreCase As Boolean) As Integer
            ' StrComp returns -1, 0 or 1. "abc" against "ABC" gives 0 with ignoreCase and 1
            ' without, because "a" has the higher character code.
            Return StrComp(text, other, If(ignoreCase, CompareMethod.Text, CompareMethod.Binary))
        End Function

        Public Function FormatValue(ByVal value As Object, ByVal style As String) As String
            ' For example, 3.14159 with "0.00" gives "3.14".
            Return Format(value, style)
        End Function

        Public Function ConcatText(ByVal first As String, ByVal second As String, ByVal third As String) As String
            Return first & second & third
        End Function

        Public Function ToDateValue(ByVal text As String) As Date
            ' The text is parsed with the current culture's date rules, and unparseable text
            ' throws InvalidCastException.
            Return CDate(text)
        End Function

        ' Comparisons as Visual Basic makes them on Object values.
        Public Function CompareObjects(ByVal value As Object, ByVal other As Object, ByVal textCompare As Boolean) As Object
            ' With textCompare True, strings compare as under Option Compare Text, so "a" equals
            ' "A"; the result comes back as an Object.
            Return Operators.CompareObjectEqual(value, other, textCompare)
        End Function

        Public Function EvaluateComparison(ByVal value As Object) As Object
            ' Not is logical on a Boolean and bitwise on a whole number: True gives False, 0 gives
            ' -1 and 5 gives -6.
            Return Operators.NotObject(value)
        End Function

        Public Function IsTrue(ByVal value As Object) As Boolean
            Return CBool(value)
        End Function

        Public Function GetCompanyManager(ByVal framework As ActFramework) As Companies.CompanyManager
            Return framework.Companies
        End Function

        Public Function GetCompanyName(ByVal company As Object) As String
            Return company.ToString()
        End Function

        Public Function GetCriteriaColumn(ByVal manager As Companies.CompanyManager, ByVal descriptor As Object) As Lookups.CriteriaColumn
            ' The descriptor is cast to FieldDescriptor, so an object of any other type throws
            ' InvalidCastException.
            Return CurrentFramework.Lookups.GetCriteriaColumn(CType(descriptor, FieldDescriptor))
        End Function

        Public Function CreateLookup(ByVal manager As Companies.CompanyManager, ByVal criteria() As Lookups.Criteria) As Lookups.CompanyLookup
            Return CurrentFramework.Lookups.LookupCompaniesReplace(criteria)
        End Function

        Public Function GetCompanies(ByVal lookup As Lookups.CompanyLookup, ByVal sort() As Act.Shared.Collections.SortCriteria) As Companies.CompanyList
            Return lookup.GetCompanies(sort)
        End Function

        Public Sub SaveRecord(ByVal record As MutableEntities.MutableEntity)
            record.Update()
        End Sub

        Public Function ToObjectArray(ByVal items As List(Of Object)) As Object()
            Return items.ToArray()
        End Function


        Public Function GetUserManager(ByVal framework As ActFramework) As Users.UserManager
            Return framework.Users
        End Function

        Public Function FindUser(ByVal manager As Users.UserManager, ByVal name As Object) As Users.User
            ' The name goes through CStr, so CreateOpportunity's default empty userName reaches
            ' GetUser as "".
            Return manager.GetUser(CStr(name))
        End Function

        ' A new opportunity: its name, option, products and save.
        Public Sub InitializeOpportunity(ByVal opportunity As Object, ByVal name As Object)
            opportunity.Name = name
        End Sub

        Public Sub ApplyOpportunityOption(ByVal opportunity As Object, ByVal flag As Boolean)
            opportunity.IsPrivate = flag
        End Sub

        Public Function GetDefaultOptions() As Object
            Return Nothing
        End Function

        Public Sub FinalizeOpportunity(ByVal opportunity As Object, ByVal options As Object)
            opportunity.Update()
        End Sub

        Public Function GetProductName(ByVal product As Object) As Object
            Return product.Name
        End Function

        Public Function GetProductItemNumber(ByVal product As Object) As Object
            Return product.ItemNumber
        End Function

        Public Function GetProductKey(ByVal product As Object) As Object
            Return product.ID
        End Function

        Public Function GetProductPrice(ByVal product As Object) As Object
            Return product.Price
        End Function

    End Module

    Friend Module ContactFieldTypes

        ''' <summary>A field of a record type, with its host descriptor, length, table and column.</summary>
        Public Class ContactFieldEntry
            Public FieldName As String
            Public EntityName As String
            Public TableName As String
            Public ColumnName As String
            Public Descriptor As Object
            Public MaxLength As Integer

            ''' <summary>entity: a record, or the lower-case name of its type.</summary>
            Public Sub New(ByVal fieldName As String, ByVal entity As Object)
                Me.FieldName = fieldName
                ' A String is kept as given; any other object gives its lower-cased type name, so
                ' a record of type Company gives "company", which GetFieldDescriptor recognizes.
                EntityName = If(TypeOf entity Is String, CStr(entity), LCase(entity.GetType().Name))
                ' Display names and names in any case both match here.
                Descriptor = GetFieldDescriptor(fieldName, EntityName, True, True)
                ' Without a descriptor, MaxLength stays 0 and TableName and ColumnName stay
                ' Nothing.
                If Descriptor IsNot Nothing Then
                    ' Descriptor is typed Object, so Length, TableName and ColumnName are read at
                    ' run time.
                    MaxLength = Descriptor.Length
                    TableName = Descriptor.TableName
                    ColumnName = Descriptor.ColumnName
                End If
            End Sub
        End Class

    End Module

    Friend Module TypeExtensions

        ''' <summary>Whether the type is the other one; with orNullable a nullable of it counts too.</summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function EqualsType(ByVal type As Type, ByVal other As Type, ByVal orNullable As Boolean) As Boolean
            ' GetUnderlyingType returns Nothing for a type that is not nullable, so
            ' GetType(Integer?).EqualsType(GetType(Integer), True) is True but False with
            ' orNullable False, and the reverse, GetType(Integer).EqualsType(GetType(Integer?),
            ' True), is False.
            Return type Is other OrElse (orNullable AndAlso Nullable.GetUnderlyingType(type) Is other)
        End Function

    End Module
End Namespace
