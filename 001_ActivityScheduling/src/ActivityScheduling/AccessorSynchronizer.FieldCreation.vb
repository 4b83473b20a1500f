Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Database

Namespace ActivityScheduling
    Partial Friend Module AccessorSynchronizer

        ''' <summary>
        ''' Replaces each attribute whose run-time type name equals the GetString(13132) text with a
        ''' new DefaultValueAttribute holding CStr(value), then saves under the lock. If nothing
        ''' matches, the field is saved unchanged. Returns CStr(value), not a value read back from
        ''' the saved field.
        ''' </summary>
        Public Function SetDefaultValueAttribute(ByVal fieldName As Object, ByVal recordSource As RecordSource, ByVal value As Object) As String
            Dim fieldRecordType As RecordType
            Dim field As FieldDescriptor
            Dim defaultAttribute As DefaultValueAttribute
            Dim lastIndex As Integer
            Dim index As Integer

            fieldRecordType = ToRecordType(recordSource)
            Dim fields As Object = GetFields(GetFieldManager(CurrentFramework), fieldRecordType)
            field = Nothing
            field = GetField(fields, fieldName)
            ' For an attribute collection with no items, lastIndex is -1 and the loop body never
            ' runs.
            lastIndex = GetCount(GetAttributes(field)) - 1
            For index = 0 To lastIndex
                ' The string comparison of type names matches only that exact type, not
                ' subclasses.
                If GetItem(GetAttributes(field), index).GetType().ToString() = GetString(13132) Then
                    defaultAttribute = New DefaultValueAttribute(CStr(value))
                    SetItem(GetAttributes(field), index, defaultAttribute)
                End If
            Next
            LockDatabase(GetDatabase(CurrentFramework), CType(6, DatabaseLockReason))
            Try
                SaveField(GetFieldManager(CurrentFramework), field)
            Finally
                UnlockDatabase(GetDatabase(CurrentFramework))
            End Try
            Return CStr(value)
        End Function

        ''' <summary>
        ''' Uses the same type-name test as SetDefaultValueAttribute. Returns "" when no attribute
        ''' matches; when several match, the last one wins because the loop never exits early.
        ''' </summary>
        Public Function GetDefaultValue(ByVal fieldName As Object, ByVal recordSource As RecordSource) As String
            Dim index As Integer
            Dim fieldRecordType As RecordType
            Dim field As FieldDescriptor
            Dim value As String
            Dim lastIndex As Integer

            fieldRecordType = ToRecordType(recordSource)
            Dim fields As Object = GetFields(GetFieldManager(CurrentFramework), fieldRecordType)
            field = Nothing
            field = GetField(fields, fieldName)
            value = ""
            lastIndex = GetCount(GetAttributes(field)) - 1
            For index = 0 To lastIndex
                If GetItem(GetAttributes(field), index).GetType().ToString() = GetString(13132) Then
                    value = GetAttributeValue(CType(GetItem(GetAttributes(field), index), DefaultValueAttribute))
                End If
            Next
            Return value
        End Function

        ''' <summary>
        ''' Builds and saves a new field definition, renames its column through SQL when the name
        ''' had to be cleaned, then applies each option through its own setter. Phone and address
        ''' categories add a template instead. A failed save rethrows; otherwise the function
        ''' returns True.
        ''' </summary>
        Public Function CreateField(ByVal fieldName As Object, ByVal recordSource As RecordSource, ByVal category As TypeCategory, _
                ByVal isUnique As Boolean, ByVal isIndexed As Boolean, ByVal isRequired As Boolean, _
                ByVal useCustomValue As Boolean, ByVal customValue As Object, ByVal length As Integer, ByVal comment As Object, _
                ByVal defaultValue As Object, ByVal minimum As Integer, ByVal maximum As Integer) As Boolean
            Dim result As Boolean
            Dim fieldRecordType As RecordType
            Dim dataType As FieldDataType
            Dim isDataField As Boolean
            Dim columnName As String
            Dim field As FieldDescriptor
            Dim connection As SqlConnection
            Dim address As AddressTemplate
            Dim phone As PhoneTemplate

            fieldRecordType = ToRecordType(recordSource)
            ' Category 17 is handled entirely by AddPhoneTemplate and returns True before any lock
            ' is taken.
            If category = 17 Then
                AddPhoneTemplate(fieldName, recordSource)
                result = True
                Return result
            End If

            ' Categories 0–14 and 16 map to the FieldDataType of the same number, and 17 and 18
            ' mark template fields. Any other category, such as 15, keeps dataType 0 with
            ' isDataField True, so it is created as a type-0 data field.
            dataType = CType(0, FieldDataType)
            isDataField = True
            Select Case category
                Case 0
                    dataType = CType(0, FieldDataType)
                Case 1
                    dataType = CType(1, FieldDataType)
                Case 2
                    dataType = CType(2, FieldDataType)
                Case 3
                    dataType = CType(3, FieldDataType)
                Case 4
                    dataType = CType(4, FieldDataType)
                Case 5
                    dataType = CType(5, FieldDataType)
                Case 6
                    dataType = CType(6, FieldDataType)
                Case 7
                    dataType = CType(7, FieldDataType)
                Case 8
                    dataType = CType(8, FieldDataType)
                Case 9
                    dataType = CType(9, FieldDataType)
                Case 10
                    dataType = CType(10, FieldDataType)
                Case 11
                    dataType = CType(11, FieldDataType)
                Case 12
                    dataType = CType(12, FieldDataType)
                Case 13
                    dataType = CType(13, FieldDataType)
                Case 14
                    dataType = CType(14, FieldDataType)
                Case 16
                    dataType = CType(16, FieldDataType)
                Case 17, 18
                    isDataField = False
            End Select

            If isDataField Then
                columnName = CStr(fieldName)
                ' Removes each of eight GetString substrings from the name to form the column
                ' name. fieldName keeps the original text, and it is compared with columnName
                ' below.
                columnName = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(CStr(fieldName), GetString(4990), ""), GetString(4216), ""), GetString(148), ""), GetString(13224), ""), GetString(13230), ""), GetString(6220), ""), GetString(13236), ""), GetString(13242), "")
                field = New FieldDescriptor(columnName, fieldRecordType, dataType)
                ' On a failed save this lock is released in the Catch. On success it is released
                ' in the Finally of the next block.
                LockDatabase(GetDatabase(CurrentFramework), CType(4, DatabaseLockReason))
                Try
                    Try
                        ' Replaces any LengthAttribute the new descriptor already carries with one
                        ' of the requested length. Errors here are swallowed so the save still
                        ' runs.
                        Dim lengthAttribute As New LengthAttribute(length)
                        For index As Integer = 0 To GetCount(GetAttributes(field)) - 1
                            If TypeOf GetItem(GetAttributes(field), index) Is LengthAttribute Then
                                SetItem(GetAttributes(field), index, lengthAttribute)
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    SaveField(GetFieldManager(CurrentFramework), field)
                Catch ex As Exception
                    ' When the message contains the GetString(13248) text, the lock is released,
                    ' ImportRecords runs for the record source, and a fixed-message exception
                    ' replaces the original. Other errors are rethrown with the original as inner
                    ' exception.
                    If ex.Message.Contains(GetString(13248)) Then
                        UnlockDatabase(GetDatabase(CurrentFramework))
                        ImportRecords(recordSource)
                        Throw New Exception(GetString(13318))
                    End If
                    UnlockDatabase(GetDatabase(CurrentFramework))
                    Throw New Exception(ex.Message, ex)
                End Try

                Try
                    ' The SQL runs only when cleaning changed the name. If fieldName contains none
                    ' of the removed substrings, the two names match and no connection is opened.
                    If columnName <> CStr(fieldName) Then
                        connection = New SqlConnection(GetConnectionString())
                        connection.Open()
                        connection.ChangeDatabase(GetDatabaseName(CurrentFramework))
                        ' The command text is built by concatenation. In both names each
                        ' GetString(5546) occurrence becomes GetString(13430), and the record
                        ' source's enum name is inserted through ToText.
                        Dim command As New SqlCommand(GetString(13346) & Replace(CStr(fieldName), GetString(5546), GetString(13430)) & GetString(13438) & Replace(columnName, GetString(5546), GetString(13430)) & GetString(13488) & ToText([Enum].GetName(GetType(RecordSource), recordSource)) & GetString(13750), connection)
                        command.ExecuteNonQuery()
                    End If
                Finally
                    ' Closes the connection and releases the creation lock, whether or not the SQL
                    ' ran or failed.
                    If connection IsNot Nothing Then connection.Close()
                    UnlockDatabase(GetDatabase(CurrentFramework))
                End Try

                ' The options below run after the creation lock is released. Each setter does its
                ' own lookup by the original fieldName, locks and saves, and each failure is
                ' swallowed so the rest still apply.
                Try
                    SetUnique(fieldName, recordSource, isUnique)
                Catch ex As Exception
                End Try
                Try
                    SetIndexed(fieldName, recordSource, isIndexed)
                Catch ex As Exception
                End Try
                Try
                    SetRequired(fieldName, recordSource, isRequired)
                Catch ex As Exception
                End Try
                Try
                    If useCustomValue Then
                        SetCustomValue(fieldName, recordSource, customValue)
                    End If
                Catch ex As Exception
                End Try
                Try
                    If CStr(comment) <> "" Then
                        SetComment(fieldName, recordSource, comment)
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' CStr of an Integer is never empty, so this test always passes. A requested
                    ' length of 0 is raised to 1, so SetFieldLength saves length 1.
                    If CStr(length) <> "" Then
                        If length = 0 Then
                            length = 1
                        End If
                        SetFieldLength(fieldName, recordSource, length)
                    End If
                Catch ex As Exception
                End Try
                Try
                    If CStr(defaultValue) <> "" Then
                        SetDefaultValueAttribute(fieldName, recordSource, defaultValue)
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' Only categories 8 and 9 get a decimal precision, with minimum passed as size
                    ' and maximum as rightDigits. As with length, CStr of these Integers is never
                    ' empty.
                    If category = 8 Or category = 9 Then
                        If Not (CStr(minimum) = "") And Not (CStr(maximum) = "") Then
                            SetDecimalPrecision(fieldName, recordSource, minimum, maximum)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Else
                ' Template creation uses the same lock reason as data-field creation, and Finally
                ' releases it even when adding the template throws.
                LockDatabase(GetDatabase(CurrentFramework), CType(4, DatabaseLockReason))
                Try
                    Select Case category
                        Case 17
                            phone = New PhoneTemplate(CStr(fieldName), fieldRecordType)
                            AddTemplate(GetTemplateManager(CurrentFramework), phone)
                        Case 18
                            address = New AddressTemplate(CStr(fieldName), fieldRecordType)
                            AddTemplate(GetTemplateManager(CurrentFramework), address)
                    End Select
                Finally
                    UnlockDatabase(GetDatabase(CurrentFramework))
                End Try
            End If

            result = True
            Return result
        End Function

        ''' <summary>
        ''' Looks the field up by name first, ignoring errors. If that yields no field, it scans
        ''' every field and takes the first whose Name or DisplayName equals fieldName. Returns the
        ''' new name on success, "" when nothing matched, or the exception message on failure.
        ''' </summary>
        Public Function RenameField(ByVal fieldName As Object, ByVal value As Object, ByVal recordSource As RecordSource) As String
            Dim lastIndex As Integer
            Dim index As Integer
            Dim result As String = ""
            Try
                Dim fieldRecordType As RecordType = ToRecordType(recordSource)
                Dim field As FieldDescriptor = Nothing
                Try
                    field = GetField(GetFields(GetFieldManager(CurrentFramework), fieldRecordType), fieldName)
                Catch ex As Exception
                End Try
                Try
                    If field Is Nothing Then
                        Dim fields As FieldDescriptorCollection = GetFields(GetFieldManager(CurrentFramework), fieldRecordType)
                        lastIndex = GetFieldCount(fields) - 1
                        For index = 0 To lastIndex
                            If ToText(GetName(GetFieldAt(fields, index))) = CStr(fieldName) Or ToText(GetDisplayName(GetFieldAt(fields, index))) = CStr(fieldName) Then
                                field = GetFieldAt(fields, index)
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
                If field IsNot Nothing Then
                    ' There is no Finally here. The unlock after the outer Try runs on every path,
                    ' including when no field matched, and its own errors are swallowed.
                    LockDatabase(GetDatabase(CurrentFramework), CType(6, DatabaseLockReason))
                    ApplyFieldValue(field, value)
                    SaveField(GetFieldManager(CurrentFramework), field)
                    result = CStr(value)
                End If
            Catch ex As Exception
                ' A failure in the lock, rename or save is returned as message text instead of
                ' propagating to the caller.
                result = ex.Message
            End Try
            Try
                UnlockDatabase(GetDatabase(CurrentFramework))
            Catch ex As Exception
            End Try
            Return result
        End Function

    End Module
End Namespace
