Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Database

Namespace ActivityScheduling
    Partial Friend Module AccessorSynchronizer

        ' Field definitions, their settings and the database lock that changing them needs.
        Public Function GetFieldManager(ByVal framework As ActFramework) As FieldManager
            ' Each wrapper below passes straight through to one framework member. The other
            ' partial files reach fields, attributes, locks and templates through these wrappers
            ' instead of calling the framework directly.
            Return framework.Fields
        End Function

        ''' <summary>
        ''' recordType selects whose field definitions come back. Callers get it by passing a
        ''' RecordSource through ToRecordType.
        ''' </summary>
        Public Function GetFields(ByVal manager As FieldManager, ByVal recordType As RecordType) As FieldDescriptorCollection
            Return manager.GetFields(recordType)
        End Function

        Public Function GetField(ByVal fields As FieldDescriptorCollection, ByVal fieldName As Object) As FieldDescriptor
            ' fieldName arrives as Object and is converted with CStr, so the lookup is always by
            ' string key, not by position.
            Return fields(CStr(fieldName))
        End Function

        Public Function GetFieldCount(ByVal fields As FieldDescriptorCollection) As Integer
            Return fields.Count
        End Function

        Public Function GetFieldAt(ByVal fields As FieldDescriptorCollection, ByVal index As Integer) As FieldDescriptor
            ' Positional lookup, used by RenameField's fallback scan when the lookup by name
            ' yields no field.
            Return fields(index)
        End Function

        Public Function GetName(ByVal field As FieldDescriptor) As String
            Return field.Name
        End Function

        Public Function GetDisplayName(ByVal field As FieldDescriptor) As String
            Return field.DisplayName
        End Function

        Public Function GetAttributes(ByVal field As FieldDescriptor) As FieldAttributeCollection
            Return field.Attributes
        End Function

        ''' <summary>
        ''' GetCount, GetItem and SetItem take Object, so Count and the indexer are resolved at run
        ''' time. A value without them fails at the call, not at compile time.
        ''' </summary>
        Public Function GetCount(ByVal items As Object) As Integer
            Return items.Count
        End Function

        Public Function GetItem(ByVal items As Object, ByVal index As Integer) As Object
            Return items(index)
        End Function

        Public Sub SetItem(ByVal items As Object, ByVal index As Integer, ByVal value As Object)
            items(index) = value
        End Sub

        Public Function GetAttributeValue(ByVal attribute As DefaultValueAttribute) As String
            Return attribute.Value
        End Function

        Public Function GetDatabase(ByVal framework As ActFramework) As DatabaseManager
            Return framework.Database
        End Function

        ''' <summary>
        ''' Callers pair this with UnlockDatabase inside Try/Finally, so a failed save still
        ''' releases the lock.
        ''' </summary>
        Public Sub LockDatabase(ByVal database As DatabaseManager, ByVal reason As DatabaseLockReason)
            database.LockDatabase(reason)
        End Sub

        Public Sub UnlockDatabase(ByVal database As DatabaseManager)
            database.UnlockDatabase()
        End Sub

        ''' <summary>
        ''' Every definition change in these files is persisted through this call, with the database
        ''' lock held around it.
        ''' </summary>
        Public Sub SaveField(ByVal manager As FieldManager, ByVal field As FieldDescriptor)
            manager.UpdateField(field)
        End Sub

        Public Function GetTemplateManager(ByVal framework As ActFramework) As TemplateManager
            Return framework.Templates
        End Function

        Public Sub AddTemplate(ByVal manager As TemplateManager, ByVal template As FieldTemplate)
            manager.Add(template)
        End Sub

        ''' <summary>Gives the field a new display name.</summary>
        Public Sub ApplyFieldValue(ByVal field As FieldDescriptor, ByVal value As Object)
            ' RenameField calls this while holding the lock and saves the field afterwards. The
            ' rename alone is not persisted.
            field.Rename(CStr(value))
        End Sub

        ' A field's options, each changed and saved under the database lock.
        Public Sub SetUnique(ByVal fieldName As Object, ByVal source As RecordSource, ByVal value As Boolean)
            ' Each setter only describes its change. ChangeField does the lookup, the lock, the
            ' save and the unlock.
            ChangeField(fieldName, source, Sub(f) f.IsUnique = value)
        End Sub

        Public Sub SetIndexed(ByVal fieldName As Object, ByVal source As RecordSource, ByVal value As Boolean)
            ChangeField(fieldName, source, Sub(f) f.IsIndexed = value)
        End Sub

        Public Sub SetRequired(ByVal fieldName As Object, ByVal source As RecordSource, ByVal value As Boolean)
            ' The flag is stored inverted: value True sets AllowEmpty to False, so empty values
            ' are refused.
            ChangeField(fieldName, source, Sub(f) f.AllowEmpty = Not value)
        End Sub

        Public Sub SetComment(ByVal fieldName As Object, ByVal source As RecordSource, ByVal value As Object)
            ChangeField(fieldName, source, Sub(f) f.Comment = CStr(value))
        End Sub

        ''' <summary>Gives the field the pick list of that name.</summary>
        Public Sub SetCustomValue(ByVal fieldName As Object, ByVal source As RecordSource, ByVal value As Object)
            ChangeField(fieldName, source, Sub(f)
                                               ' A negative index means no pick-list attribute was
                                               ' found, so a new one is appended. Otherwise the
                                               ' found attribute is replaced in place and keeps its
                                               ' position.
                                               Dim index As Integer = f.Attributes.IndexOf(f.Attributes(GetType(PickListAttribute)))
                                               If index < 0 Then f.Attributes.Add(New PickListAttribute(CStr(value))) Else f.Attributes(index) = New PickListAttribute(CStr(value))
                                           End Sub)
        End Sub

        Private Sub ChangeField(ByVal fieldName As Object, ByVal source As RecordSource, ByVal change As Action(Of FieldDescriptor))
            ' The change is applied to the in-memory descriptor before locking. An exception from
            ' the lookup or the change therefore propagates without a lock having been taken.
            Dim field As FieldDescriptor = GetField(GetFields(GetFieldManager(CurrentFramework), ToRecordType(source)), fieldName)
            change(field)
            ' Same numeric lock reason as the other methods that update an existing field.
            LockDatabase(GetDatabase(CurrentFramework), CType(6, DatabaseLockReason))
            Try
                SaveField(GetFieldManager(CurrentFramework), field)
            Finally
                ' Runs even when the save throws, so the exception leaves the database unlocked.
                UnlockDatabase(GetDatabase(CurrentFramework))
            End Try
        End Sub

    End Module
End Namespace

Namespace DataAccess
    Friend Module ConnectionFactory

        ''' <summary>An open connection for the connection string, waiting timeout seconds to connect.</summary>
        Friend Function OpenConnection(ByVal connectionString As String, ByVal timeout As Integer) As SqlConnection
            ' SqlConnectionStringBuilder parses the string first. A malformed string throws here,
            ' before any connection exists.
            Dim builder As New SqlConnectionStringBuilder(connectionString)
            ' Only data source, application name, catalog, user, password and max pool size are
            ' taken from the builder and passed with timeout. Any other keyword in the string is
            ' not carried over.
            OpenConnection = Reporting.DiagnosticReport.getSQLConnection(builder.DataSource, builder.ApplicationName, builder.InitialCatalog, builder.UserID, builder.Password, timeout, builder.MaxPoolSize, "")
            ' Opened before returning, so the caller receives a live connection and is responsible
            ' for closing it.
            OpenConnection.Open()
        End Function

    End Module
End Namespace
