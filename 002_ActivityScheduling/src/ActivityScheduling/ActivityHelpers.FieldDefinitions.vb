Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Database

Namespace ActivityScheduling
Partial Module ActivityHelpers

    ''' <summary>The record type of a kind of record (activities: 4).</summary>
    Public Function GetRecordType(ByVal context As ProcessContext) As RecordType
        ' Activity is mapped by name; every other context is converted by its underlying number,
        ' so this relies on the two enums numbering their members the same way.
        If context = ProcessContext.Activity Then Return RecordType.Activity
        Return CType(context, RecordType)
    End Function

    ' The framework's parts, one call each, as the field definitions name them.
    Public Function GetFields(ByVal framework As ActFramework) As FieldManager
        ' This and the wrappers below each forward one framework or ADO.NET call and add no
        ' checks. A Nothing argument fails inside them with a NullReferenceException.
        Return framework.Fields
    End Function

    Public Function GetFieldDescriptors(ByVal fields As FieldManager, ByVal recordType As RecordType) As FieldDescriptorCollection
        Return fields.GetFields(recordType)
    End Function

    Public Function GetDescriptor(ByVal descriptors As FieldDescriptorCollection, ByVal name As Object) As FieldDescriptor
        ' The name is converted with CStr, so any object can be passed as the key. The lookup is
        ' by field name, whereas GetItem looks up by position.
        Return descriptors(CStr(name))
    End Function

    Public Function GetItem(ByVal descriptors As FieldDescriptorCollection, ByVal index As Integer) As FieldDescriptor
        Return descriptors(index)
    End Function

    Public Function GetDisplayName(ByVal descriptor As FieldDescriptor) As String
        Return descriptor.DisplayName
    End Function

    Public Function GetColumnName(ByVal descriptor As FieldDescriptor) As String
        Return descriptor.ColumnName
    End Function

    Public Function GetAttributes(ByVal descriptor As FieldDescriptor) As FieldAttributeCollection
        Return descriptor.Attributes
    End Function

    Public Function GetAttributeCount(ByVal attributes As FieldAttributeCollection) As Integer
        Return attributes.Count
    End Function

    Public Function GetAttribute(ByVal attributes As FieldAttributeCollection, ByVal index As Integer) As Attribute
        Return attributes(index)
    End Function

    Public Sub SetAttribute(ByVal attributes As FieldAttributeCollection, ByVal index As Integer, ByVal attribute As Attribute)
        ' This only replaces the entry in the in-memory collection; the stored field changes only
        ' when the descriptor is passed to SaveDescriptor or SaveLocked.
        attributes(index) = attribute
    End Sub

    Public Function GetAttributeValue(ByVal attribute As DefaultValueAttribute) As String
        Return attribute.Value
    End Function

    Public Function ValueToText(ByVal value As Object) As String
        ' StrToStr is also the normaliser GetFieldValue applies to every scalar its queries
        ' return.
        Return StrToStr(value)
    End Function

    Public Sub SaveDescriptor(ByVal fields As FieldManager, ByVal descriptor As FieldDescriptor)
        ' Unlike SaveLocked, this takes no database lock, so a caller that needs one must wrap it
        ' in LockDatabase and UnlockDatabase itself.
        fields.UpdateField(descriptor)
    End Sub

    Public Function GetDatabase(ByVal framework As ActFramework) As DatabaseManager
        Return framework.Database
    End Function

    Public Sub LockDatabase(ByVal database As DatabaseManager, ByVal reason As DatabaseLockReason)
        ' Each lock should be paired with UnlockDatabase in a Finally, as SaveLocked does, so a
        ' failed step cannot leave the database locked.
        database.LockDatabase(reason)
    End Sub

    Public Sub UnlockDatabase(ByVal database As DatabaseManager)
        database.UnlockDatabase()
    End Sub

    Public Function GetTemplates(ByVal framework As ActFramework) As TemplateManager
        Return framework.Templates
    End Function

    Public Sub AddTemplate(ByVal templates As TemplateManager, ByVal template As FieldTemplate)
        templates.Add(template)
    End Sub

    Public Function GetDatabaseName(ByVal framework As ActFramework) As String
        Return framework.DatabaseName
    End Function

    Public Sub OpenConnection(ByVal connection As SqlConnection)
        connection.Open()
    End Sub

    Public Sub ChangeDatabase(ByVal connection As SqlConnection, ByVal name As String)
        connection.ChangeDatabase(name)
    End Sub

    Public Sub ExecuteCommand(ByVal command As SqlCommand)
        command.ExecuteNonQuery()
    End Sub

    Public Sub CloseConnection(ByVal connection As SqlConnection)
        connection.Close()
    End Sub

    Public Function ReplaceText(ByVal text As Object, ByVal find As String, ByVal replacement As String) As String
        Return Replace(CStr(text), find, replacement)
    End Function

    Public Function TextMatches(ByVal text As String, ByVal part As String) As Boolean
        ' String.Contains is case-sensitive and throws if either argument is Nothing.
        Return text.Contains(part)
    End Function

    Public Function ToEnumValue(ByVal type As Type, ByVal value As Object) As Object
        ' Enum.ToObject does not check that the number is a defined member, so an unknown value
        ' still converts.
        Return [Enum].ToObject(type, value)
    End Function

    ''' <summary>Forgets the cached field entries, so they are read again.</summary>
    Public Sub ReleaseContext(ByVal context As ProcessContext)
        ' Clearing the cache makes FindMatchingEntry return Nothing until CachedEntries is filled
        ' again, because looping over a Nothing array throws and that exception is caught there.
        CachedEntries = Nothing
    End Sub

    ' The settings of a new field, by the setters that change them.
    Public Function ApplyPhoneField(ByVal fieldName As Object, ByVal context As ProcessContext) As String
        ' These setters return whatever the helper they delegate to returns, unchanged.
        Return AddPhoneTemplate(fieldName, context)
    End Function

    Public Function SetDefault(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal value As Object) As String
        Return ApplyDefaultValue(fieldName, context, value)
    End Function

    Public Function SetLength(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal length As Integer) As Integer
        Return SetFieldLength(fieldName, context, length)
    End Function

    Public Function SetFormat(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal mask As Object) As String
        Return ApplyMask(fieldName, context, mask)
    End Function

    Public Function SetPrecision(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal places As Integer, ByVal scale As Integer) As Integer
        Return ApplyDecimalPrecision(fieldName, context, places, scale)
    End Function

    Public Sub SetAllowEmpty(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal value As Boolean)
        ' Each Boolean setter fetches a fresh descriptor by name for the context's record type,
        ' changes one property, and then saves it under the database lock.
        Dim descriptor As FieldDescriptor = CurrentFramework.Fields.GetFields(GetRecordType(context))(CStr(fieldName))
        descriptor.AllowEmpty = value
        SaveLocked(descriptor)
    End Sub

    Public Sub SetPrimary(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal value As Boolean)
        Dim descriptor As FieldDescriptor = CurrentFramework.Fields.GetFields(GetRecordType(context))(CStr(fieldName))
        descriptor.IsPrimary = value
        SaveLocked(descriptor)
    End Sub

    Public Sub SetHistory(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal value As Boolean)
        Dim descriptor As FieldDescriptor = CurrentFramework.Fields.GetFields(GetRecordType(context))(CStr(fieldName))
        descriptor.KeepsHistory = value
        SaveLocked(descriptor)
    End Sub

    ''' <summary>Gives the field the pick list of that name, in place of the one it has.</summary>
    Public Sub SetList(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal listName As Object)
        Dim descriptor As FieldDescriptor = CurrentFramework.Fields.GetFields(GetRecordType(context))(CStr(fieldName))
        ' The loop runs backwards so that RemoveAt does not shift entries not yet visited. For
        ' example, with [A, P1, B, P2], i=3 removes P2 and i=1 removes P1, leaving [A, B] before
        ' the new list is added. The field therefore ends up with exactly one PickListAttribute.
        For i As Integer = descriptor.Attributes.Count - 1 To 0 Step -1
            If TypeOf descriptor.Attributes(i) Is PickListAttribute Then descriptor.Attributes.RemoveAt(i)
        Next
        descriptor.Attributes.Add(New PickListAttribute(CStr(listName)))
        SaveLocked(descriptor)
    End Sub

    Private Sub SaveLocked(ByVal descriptor As FieldDescriptor)
        ' If UpdateField throws, the Finally still unlocks. If LockDatabase itself throws, the Try
        ' is never entered, so UnlockDatabase is not called.
        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
        Try
            CurrentFramework.Fields.UpdateField(descriptor)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try
    End Sub

    ''' <summary>Gives the field a new display name.</summary>
    Public Sub SetFieldName(ByVal descriptor As FieldDescriptor, ByVal newName As Object)
        ' There is no lock or UpdateField call here, unlike the other setters, so any saving is
        ' left to the caller.
        descriptor.Rename(CStr(newName))
    End Sub

End Module
End Namespace

Namespace ConnectionHelper
    ''' <summary>
    ''' Builds connections that bypass the connection pool for short-lived use.
    ''' </summary>
    Friend NotInheritable Class DbPoolAccess
        ''' <summary>An open connection of its own, outside the pool, with that connect timeout in seconds.</summary>
        Public Shared Function GetTemporaryNonPooledConnection(ByVal connectionString As String, ByVal timeoutSeconds As Integer) As SqlConnection
            Dim login As New SqlConnectionStringBuilder(connectionString)
            ' Only the data source, application name, catalog, user, password and max pool size
            ' are carried over from the parsed string. Any other setting in the original string is
            ' not passed on, and "Pooling=False" keeps this connection out of the pool.
            Dim connection As SqlConnection = DataAccess.GetSqlConnection(login.DataSource, login.ApplicationName, login.InitialCatalog, login.UserID, login.Password, timeoutSeconds, login.MaxPoolSize, "Pooling=False")
            connection.Open()
            ' The connection is returned already open, and the caller owns it and must close it.
            Return connection
        End Function
    End Class
End Namespace
