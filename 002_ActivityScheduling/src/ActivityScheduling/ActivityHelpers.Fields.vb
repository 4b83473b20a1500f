Imports Act.Framework
Imports Act.Framework.Database

Namespace ActivityScheduling
Partial Module ActivityHelpers

    Public Enum DataKind
        [String]
        [Boolean]
        Int32
        [Decimal]
        DateTime
        NullableBoolean
        ' The kinds of a new field (ApplyFieldSettings).
        Character
        Currency
        [Date]
        Email
        InitialCaps
        Lowercase
        Memo
        Number
        Phone
        Picture
        Time
        Uppercase
        Url
        YesNo
        AnnualEvent
        PhoneGroup
        AddressGroup
    End Enum

    ' Set once an indexed write failed: later writes go straight to SetValue.
    Public useSetValueOnly As Boolean

    ''' <summary>
    ''' The host's descriptor of a field, for the record type an entity label names ("Contact",
    ''' "Groups", "Opportunities", a record class name, ...); Nothing when there is none. With
    ''' byDisplayName display names match too; with ignoreCase the case does not matter.
    ''' </summary>
    Public Function GetFieldDescriptor(ByVal fieldName As Object, ByVal entity As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
        Dim recType As RecordType
        Select Case LCase(Trim(CStr(entity)))
            Case "contact", "contacts"
                recType = RecordType.Contact
            Case "company", "companies"
                recType = RecordType.Company
            Case "group", "groups"
                recType = RecordType.Group
            Case "opportunity", "opportunities"
                recType = RecordType.Opportunity
            Case "note", "notes"
                recType = RecordType.Note
            Case "history", "histories", "interaction history"
                recType = RecordType.History
            Case Else
                Return Nothing
        End Select
        Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        For Each field As FieldDescriptor In CurrentFramework.Fields.GetFields(recType)
            If String.Equals(field.Name, CStr(fieldName), comparison) Or (byDisplayName And String.Equals(field.DisplayName, CStr(fieldName), comparison)) Then Return field
        Next
        Return Nothing
    End Function

    ''' <summary>The cached entry of the same field, else the entry itself.</summary>
    Public Function ResolveEntry(ByVal entry As EntryCatalog.CatalogEntry) As EntryCatalog.CatalogEntry
        Return If(FindMatchingEntry(entry), entry)
    End Function

    Public Function NeedsResolve(ByVal entry As EntryCatalog.CatalogEntry) As Boolean
        Return FindMatchingEntry(entry) IsNot Nothing
    End Function

    ''' <summary>Registers the field's entry for the kind of record in the catalog cache.</summary>
    Public Sub RegisterFieldContext(ByVal fieldName As String, ByVal context As ProcessContext, ByVal replace As Boolean)
        Dim entries As New List(Of EntryCatalog.CatalogEntry)
        If CachedEntries IsNot Nothing Then entries.AddRange(CType(CachedEntries, EntryCatalog.CatalogEntry()))
        If replace Then entries.RemoveAll(Function(e) e.Name = fieldName)
        entries.Add(New EntryCatalog.CatalogEntry(fieldName, [Enum].GetName(GetType(ProcessContext), context)))
        CachedEntries = entries.ToArray()
    End Sub

    ''' <summary>Whether failed writes are reported in message boxes: never in this build.</summary>
    Public Function IsFxMode() As Boolean
        Return False
    End Function

    Public Function GetConnectionString() As String
        Return CObj(CurrentFramework).ConnectionString
    End Function

    Public Function GetFrameworkVersion(ByVal framework As ActFramework) As String
        Return framework.GetType().Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>The text of an XML node; any other value as it is.</summary>
    Public Function XmlNodeToObject(ByVal value As Object) As Object
        If TypeOf value Is Xml.XmlNode Then Return CType(value, Xml.XmlNode).InnerText
        Return value
    End Function

    Public Function StrToStr(ByVal value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
        Return CStr(value)
    End Function

    Public Function FormatText(ByVal text As String) As String
        Return text
    End Function

    ''' <summary>Makes the user named by value the record's manager.</summary>
    Public Sub SetReferecedField_Company(ByVal o As Object, ByVal value As Object)
        ApplyRecordManager(o, CObj(CurrentFramework).Users.GetUser(CStr(value)))
    End Sub

    Public Sub SetRecordManager(ByVal o As Act.Framework.MutableEntities.MutableEntity, ByVal user As Act.Framework.Users.User)
        o.RecordManager = user
    End Sub

    Public Function GetManagerKey(ByVal user As Act.Framework.Users.User) As Guid
        Return user.ID
    End Function

    Public Sub SetNoteManager(ByVal note As Act.Framework.Notes.Note, ByVal key As Guid)
        note.RecordManager = CurrentFramework.Users.GetUser(key)
    End Sub

    Public Sub SetHistoryManager(ByVal history As Act.Framework.Histories.History, ByVal key As Guid)
        history.RecordManager = CurrentFramework.Users.GetUser(key)
    End Sub

    Public Sub UpdateContactName(ByVal context As Act.Framework.Contacts.ContactNameParts, ByVal fullName As String, ByVal firstName As String, ByVal middleName As String, ByVal lastName As String)
        context.FirstName = firstName
        context.MiddleName = middleName
        context.LastName = lastName
    End Sub

    Public Function GetText(ByVal id As Integer) As String
        Return "#" & id

    End Function

End Module

Friend Module EntryCatalog

    ''' <summary>A field of a record type, with its host descriptor, length, table and column.</summary>
    Public Class CatalogEntry
        Public Name As String
        Public Length As Integer
        Public a2TableName As String
        Public a2FieldDesc As String
        Public sourceCriteria As String
        Public defaultValueIfCriteriaNotExist As String
        Public oField As Object

        ''' <summary>entity: a record, or the name of its type.</summary>
        Public Sub New(ByVal name As String, ByVal entity As Object)
            Me.Name = name
            a2TableName = name
            a2FieldDesc = If(TypeOf entity Is String, CStr(entity), TypeName(entity))
            oField = GetFieldDescriptor(name, a2FieldDesc, False, False)
            If oField IsNot Nothing Then
                Length = oField.Length
                sourceCriteria = oField.TableName
                defaultValueIfCriteriaNotExist = oField.ColumnName
            End If
        End Sub
    End Class

End Module

Friend NotInheritable Class StringTable
    Public Shared Function Lookup(ByVal id As Integer) As String
        Return "#" & id
    End Function
End Class

End Namespace
