Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Database

Namespace ActivityScheduling
Partial Module ActivityHelpers

    ''' <summary>
    ''' Looks up the field by fieldName among the descriptors of the record type chosen by context,
    ''' then scans its attributes for one whose runtime type name equals a fixed text. That
    ''' attribute's value is converted to text. If several match, the last one wins. If none
    ''' matches, the result stays "".
    ''' </summary>
    Public Function GetDefaultValue(ByVal fieldName As Object, ByVal context As ProcessContext) As String
        Dim index As Integer
        Dim entityType As RecordType
        Dim descriptor As FieldDescriptor
        Dim result As String
        Dim lastIndex As Integer

        index = 0
        entityType = GetRecordType(context)
        Dim descriptors As Object = GetFieldDescriptors(GetFields(CurrentFramework), entityType)
        descriptor = Nothing
        descriptor = GetDescriptor(descriptors, fieldName)
        result = ""
        ' The bound is taken once, before the loop. A field with no attributes gives -1, so the
        ' loop body never runs.
        lastIndex = GetAttributeCount(GetAttributes(descriptor)) - 1
        For index = 0 To lastIndex
            If GetAttribute(GetAttributes(descriptor), index).GetType().ToString() = GetText(10752) Then
                result = ValueToText(GetAttributeValue(GetAttribute(GetAttributes(descriptor), index)))
            End If
        Next
        Return result
    End Function


    ''' <summary>
    ''' Creates a field for the record type chosen by context. It then applies the optional settings
    ''' one by one. Each setting runs on its own, so one failing does not stop the others.
    ''' </summary>
    Public Function ApplyFieldSettings(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal kind As DataKind, ByVal allowEmpty As Boolean, ByVal primary As Boolean, ByVal history As Boolean, ByVal useList As Boolean, ByVal listName As Object, ByVal length As Integer, ByVal defaultValue As Object, ByVal displayFormat As Object, ByVal precision As Integer, ByVal scale As Integer) As Boolean
        Dim result As Boolean
        Dim entityType As RecordType
        Dim dataType As FieldDataType
        Dim isSimple As Boolean
        Dim selectedKind As DataKind
        Dim columnName As String
        Dim descriptor As FieldDescriptor
        Dim connection As SqlConnection
        Dim templateKind As DataKind
        Dim addressTemplate As AddressTemplate
        Dim phoneTemplate As PhoneTemplate

        entityType = GetRecordType(context)
        ' PhoneGroup is handed to ApplyPhoneField and returns True at once, before any type
        ' mapping or locking.
        If kind = DataKind.PhoneGroup Then
            ApplyPhoneField(fieldName, context)
            result = True
            Return result
        End If

        ' A kind that no case below names keeps the data type cast from 0 and is still treated as
        ' a simple field.
        dataType = CType(0, FieldDataType)
        isSimple = True
        selectedKind = kind
        Select Case selectedKind
            Case DataKind.Character
                dataType = FieldDataType.Character
            Case DataKind.Currency
                dataType = FieldDataType.Currency
            Case DataKind.Date
                dataType = FieldDataType.[Date]
            Case DataKind.DateTime
                dataType = FieldDataType.DateTime
            Case DataKind.Email
                dataType = FieldDataType.Email
            Case DataKind.InitialCaps
                dataType = FieldDataType.Initials
            Case DataKind.Lowercase
                dataType = FieldDataType.Lowercase
            Case DataKind.Memo
                dataType = FieldDataType.Memo
            Case DataKind.Decimal
                dataType = FieldDataType.[Decimal]
            Case DataKind.Number
                dataType = FieldDataType.Number
            Case DataKind.Phone
                dataType = FieldDataType.Phone
            Case DataKind.Picture
                dataType = FieldDataType.Picture
            Case DataKind.Time
                dataType = FieldDataType.Time
            Case DataKind.Uppercase
                dataType = FieldDataType.Uppercase
            Case DataKind.Url
                dataType = FieldDataType.URL
            Case DataKind.YesNo
                dataType = FieldDataType.YesNo
            Case DataKind.AnnualEvent
                dataType = FieldDataType.Annual
            ' Group kinds are created as templates rather than as plain field descriptors.
            Case DataKind.PhoneGroup, DataKind.AddressGroup
                isSimple = False
        End Select

        If Not isSimple Then
            ' The template path holds the lock only while the template is added, and the Finally
            ' releases it even when AddTemplate throws.
            LockDatabase(GetDatabase(CurrentFramework), CType(4, DatabaseLockReason))
            templateKind = kind
            Try
                If templateKind = DataKind.PhoneGroup Then
                    phoneTemplate = New PhoneTemplate(CStr(fieldName), entityType)
                    AddTemplate(GetTemplates(CurrentFramework), phoneTemplate)
                ElseIf templateKind = DataKind.AddressGroup Then
                    addressTemplate = New AddressTemplate(CStr(fieldName), entityType)
                    AddTemplate(GetTemplates(CurrentFramework), addressTemplate)
                End If
            Finally
                UnlockDatabase(GetDatabase(CurrentFramework))
            End Try
        Else
            columnName = fieldName
            ' The column name is fieldName with eight text fragments removed. A name that contains
            ' none of them keeps columnName equal to fieldName, and the SQL step below is then
            ' skipped.
            columnName = ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(fieldName, GetText(2420), ""), GetText(1646), ""), GetText(7622), ""), GetText(10844), ""), GetText(10850), ""), GetText(3668), ""), GetText(10856), ""), GetText(10862), "")
            descriptor = New FieldDescriptor(columnName, entityType, dataType)
            LockDatabase(GetDatabase(CurrentFramework), CType(4, DatabaseLockReason))

            Try
                Try
                    ' The length is applied only if the new descriptor already has a
                    ' LengthAttribute, and errors here are ignored. SetLength below applies it
                    ' again in any case.
                    Dim lengthAttr As New LengthAttribute(length)
                    For index As Integer = 0 To GetAttributeCount(GetAttributes(descriptor)) - 1
                        If TypeOf GetAttribute(GetAttributes(descriptor), index) Is LengthAttribute Then
                            SetAttribute(GetAttributes(descriptor), index, lengthAttr)
                        End If
                    Next
                Catch lengthError As Exception
                End Try

                SaveDescriptor(GetFields(CurrentFramework), descriptor)

            Catch saveError As Exception
                ' The lock is released on both failure paths here, because the Finally further
                ' down is never reached once this block throws. A message matching the fixed text
                ' also releases the context and raises a new exception with a fixed message. Any
                ' other error is rethrown with the original as its inner exception.
                If TextMatches(saveError.Message, GetText(10868)) Then
                    UnlockDatabase(GetDatabase(CurrentFramework))
                    ReleaseContext(context)
                    Throw New Exception(GetText(10938))
                End If
                UnlockDatabase(GetDatabase(CurrentFramework))
                Throw New Exception(saveError.Message, saveError)
            End Try

            Try
                ' The database lock taken before the save is still held here, and is released only
                ' in the Finally below. connection stays Nothing when the names match, which is
                ' why the Finally checks it before closing.
                If columnName <> CStr(fieldName) Then
                    connection = New SqlConnection(GetConnectionString())
                    OpenConnection(connection)
                    ChangeDatabase(connection, GetDatabaseName(CurrentFramework))
                    ' The command text is built from fieldName, columnName and the numeric value
                    ' of context. One text is replaced by another in both names before they are
                    ' joined into the command.
                    ExecuteCommand(New SqlCommand(GetText(10966) & ReplaceText(fieldName, GetText(2994), GetText(11050)) & GetText(11058) & ReplaceText(columnName, GetText(2994), GetText(11050)) & GetText(11108) & CStr(ToEnumValue(GetType(ProcessContext), context)) & GetText(11370), connection))
                End If
            Finally
                If connection IsNot Nothing Then CloseConnection(connection)
                UnlockDatabase(GetDatabase(CurrentFramework))
            End Try

            ' Every setting below is addressed by the original fieldName, not columnName. Any
            ' failure is swallowed, so the function can still return True when a setting was not
            ' applied.
            Try
                SetAllowEmpty(fieldName, context, allowEmpty)
            Catch ex As Exception
            End Try
            Try
                SetPrimary(fieldName, context, primary)
            Catch ex As Exception
            End Try
            Try
                SetHistory(fieldName, context, history)
            Catch ex As Exception
            End Try
            Try
                If useList Then
                    SetList(fieldName, context, listName)
                End If
            Catch ex As Exception
            End Try
            Try
                If CStr(defaultValue) <> "" Then
                    SetDefault(fieldName, context, defaultValue)
                End If
            Catch ex As Exception
            End Try
            Try
                ' An Integer always converts to a non-empty string, so SetLength always runs. A
                ' length of 0 is sent as 1, and 25 is sent as 25.
                If CStr(length) <> "" Then
                    If length = 0 Then
                        length = 1
                    End If
                    SetLength(fieldName, context, length)
                End If
            Catch ex As Exception
            End Try
            Try
                If CStr(displayFormat) <> "" Then
                    SetFormat(fieldName, context, displayFormat)
                End If
            Catch ex As Exception
            End Try
            Try
                ' Precision and scale are set only for Decimal and Number kinds. As Integers,
                ' their string checks always pass.
                If kind = DataKind.Decimal Or kind = DataKind.Number Then
                    If Not (CStr(precision) = "") And Not (CStr(scale) = "") Then
                        SetPrecision(fieldName, context, precision, scale)
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        ' Every path that does not throw ends here with True.
        result = True
        Return result
    End Function

    ''' <summary>
    ''' Renames a field of the record type chosen by context. It returns newValue on success, ""
    ''' when no field matches, or the text of an exception that escapes the rename.
    ''' </summary>
    Public Function RenameField(ByVal fieldName As Object, ByVal newValue As Object, ByVal context As ProcessContext) As String
        Dim lastIndex As Integer
        Dim index As Integer
        Dim result As String = ""
        Try
            Dim entityType As RecordType = GetRecordType(context)
            Dim descriptor As FieldDescriptor = Nothing
            ' A failed keyed lookup is ignored. It leaves descriptor as Nothing, so the search
            ' below runs.
            Try
                descriptor = GetDescriptor(GetFieldDescriptors(GetFields(CurrentFramework), entityType), fieldName)
            Catch lookupError As Exception
            End Try
            Try
                If descriptor Is Nothing Then
                    Dim descriptors As FieldDescriptorCollection = GetFieldDescriptors(GetFields(CurrentFramework), entityType)
                    lastIndex = GetCount(descriptors) - 1
                    ' The fallback compares fieldName with each descriptor's column name or
                    ' display name, and the first match wins.
                    For index = 0 To lastIndex
                        If GetColumnName(GetItem(descriptors, index)) = CStr(fieldName) Or GetDisplayName(GetItem(descriptors, index)) = CStr(fieldName) Then
                            descriptor = GetItem(descriptors, index)
                            Exit For
                        End If
                    Next
                End If
            Catch searchError As Exception
            End Try
            If descriptor IsNot Nothing Then
                ' Lock, rename and save run only when a descriptor was found. An exception from
                ' any of them turns the result into that exception's message.
                LockDatabase(GetDatabase(CurrentFramework), CType(6, DatabaseLockReason))
                SetFieldName(descriptor, newValue)
                SaveDescriptor(GetFields(CurrentFramework), descriptor)
                result = newValue
            End If
        Catch ex As Exception
            result = ex.Message
        End Try
        ' Unlock is attempted on every path, even when no lock was taken, and its errors are
        ' ignored.
        Try
            UnlockDatabase(GetDatabase(CurrentFramework))
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds an address template named fieldName for the record type chosen by context. The database
    ''' is locked only around the add, and the Finally unlocks it even if AddTemplate throws.
    ''' </summary>
    Public Function AddAddressTemplate(ByVal fieldName As Object, ByVal context As ProcessContext) As String
        Dim entityType As RecordType
        Dim template As AddressTemplate

        entityType = GetRecordType(context)
        template = New AddressTemplate(CStr(fieldName), entityType)
        LockDatabase(GetDatabase(CurrentFramework), CType(6, DatabaseLockReason))
        Try
            AddTemplate(GetTemplates(CurrentFramework), template)
        Finally
            UnlockDatabase(GetDatabase(CurrentFramework))
        End Try
        ' Returns fieldName unchanged and never reports whether a template with that name already
        ' existed.
        Return fieldName
    End Function
End Module
End Namespace
