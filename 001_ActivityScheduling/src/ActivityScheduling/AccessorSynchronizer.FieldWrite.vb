' Writes one value into a record through a late-bound field descriptor, and tries several
' fallbacks when the write fails. Empty input, meaning Nothing, an empty string or the text '', is
' written as a type-specific clear and returns early. Any other value is converted, then written
' either directly or, for descriptors whose table and column names match "True" and "Boolean",
' through a nullable slot. A failed write is retried by truncating to the cached maximum length,
' by numeric coercion chosen from the error text, or by synchronizing a "Shadow field" and writing
' again. Failures show a message box in CompatibilityMode, or are rethrown when throwOnError is
' set, and HasFullNullSupport is module state that the nullable path may switch on for good.
Imports ActivityScheduling.ContactFieldTypes
Imports Act.Framework
Namespace ActivityScheduling
Partial Module AccessorSynchronizer

    ''' <summary>
    ''' A null descriptor returns at once. Although newValue is ByRef, it is only copied into
    ''' FieldValueTmp and never reassigned, so the caller's variable keeps its value.
    ''' </summary>
    Public Sub UpdateRecordField(ByVal targetRecord As Object, ByVal fieldDescriptor As Object, ByRef newValue As Object, Optional ByVal throwOnError As Boolean = False)
        ' Holds a label for the stage reached, which the outermost handler puts in its message.
        Dim sFieldType As String
        Dim FieldValueTmp As Object
        ' Set only when the record type name is one of four known names; otherwise it keeps its
        ' default value.
        Dim source As RecordSource
        If fieldDescriptor Is Nothing Then Return
        sFieldType = ""
        FieldValueTmp = newValue
        Try
            sFieldType = "FieldValue - Init"
            ' Nothing becomes an empty string so that it takes the clear path below.
            If FieldValueTmp Is Nothing Then FieldValueTmp = ""
            sFieldType = "FieldValue"
            If TypeOf FieldValueTmp Is String Then
                sFieldType = "FieldValue - String"
                ' Both an empty string and the two-character text '' count as empty.
                If FieldValueTmp = "''" Or FieldValueTmp = "" Then
                    sFieldType = "FieldValue - Empty"
                    ' Each numeric type code picks its own clearing write. A code that is not
                    ' listed writes nothing, but the method still returns below.
                    Select Case fieldDescriptor.FieldType

                        ' The three writes run in order. If one throws, the rest are skipped and
                        ' the outermost handler reports the error under the label "FieldValue -
                        ' Clear"; if all succeed, the field ends up holding Nothing.
                        Case CType(13, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "''")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(15, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(1, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        Case CType(8, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(10, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "''")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(12, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "''")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(9, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(16, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        Case CType(2, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        Case CType(3, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        Case CType(5, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        Case CType(7, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(17, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        Case CType(14, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(11, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "''")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        Case CType(4, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        Case CType(6, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ' This code is cleared by writing False rather than an empty value.
                        Case CType(0, Database.FieldDataType)
                            sFieldType = "FieldValue - Clear"
                            fieldDescriptor.SetValue(targetRecord, False)
                    End Select
                    sFieldType = "Field"
                    ' Empty values return here, so they never reach ConvertToFieldType or the retry
                    ' logic below.
                    Return
                End If
            End If
            ' A failed conversion always shows a message, whatever CompatibilityMode is, and the
            ' write then goes ahead with the unconverted value.
            Try
                FieldValueTmp = ConvertToFieldType(fieldDescriptor, FieldValueTmp)
            Catch ex As Exception
                Try
                    ' The inner Try covers a failure while reading the descriptor's Name, and
                    ' falls back to a message without the field name.
                    MsgBox("Cannot retrieve Field current Value [" & fieldDescriptor.Name.ToString() & "]" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly)
                Catch ex2 As Exception
                    MsgBox("Cannot retrieve Field current Value : " & ex2.Message, MsgBoxStyle.OkOnly)
                End Try
            End Try

            Try
                ' And, not AndAlso, so both CStr calls always run. Only descriptors matching both
                ' texts take the nullable branch.
                If Not (CStr(fieldDescriptor.TableName).Contains("True") And CStr(fieldDescriptor.ColumnName).Contains("Boolean")) Then
                    fieldDescriptor.SetValue(targetRecord, FieldValueTmp)
                Else
                    Try
                        ' Once HasFullNullSupport is true, every later call in this module writes
                        ' nullable fields straight through SetValue.
                        If HasFullNullSupport Then
                            fieldDescriptor.SetValue(targetRecord, FieldValueTmp)
                        Else
                            ' The nullable type's Name selects a NullableFieldValue slot from 0 to
                            ' 7; for example "Int32" writes slot 2. A name that is not listed
                            ' writes nothing and raises no error.
                            Select Case fieldDescriptor.GetFieldNullable.Name

                                Case "String"
                                    targetRecord.NullableFieldValue(0) = FieldValueTmp
                                Case "Int16"
                                    targetRecord.NullableFieldValue(1) = FieldValueTmp
                                Case "Int32"
                                    targetRecord.NullableFieldValue(2) = FieldValueTmp
                                Case "Int64"
                                    targetRecord.NullableFieldValue(3) = FieldValueTmp
                                Case "Single"
                                    targetRecord.NullableFieldValue(4) = FieldValueTmp
                                Case "Double"
                                    targetRecord.NullableFieldValue(5) = FieldValueTmp
                                Case "Decimal"
                                    targetRecord.NullableFieldValue(6) = FieldValueTmp
                                Case "DateTime"
                                    targetRecord.NullableFieldValue(7) = FieldValueTmp
                            End Select
                        End If
                    Catch exNull As Exception
                        ' The first failed slot write switches HasFullNullSupport on permanently
                        ' and retries with SetValue. If that retry throws, the exSet handler takes
                        ' it.
                        HasFullNullSupport = True
                        fieldDescriptor.SetValue(targetRecord, FieldValueTmp)
                    End Try
                End If
            Catch exSet As Exception
                Try
                    ' The message text decides the fallback. "Shadow field" errors are
                    ' synchronized and retried, and all others are truncated and retried.
                    If Not exSet.Message.Contains("Shadow field") Then
                        Try
                            ' The entry is keyed by field name and the lowercased record type
                            ' name. If it is cached, the cached item replaces it, so its MaxLength
                            ' is used; otherwise the new entry's own MaxLength applies.
                            Dim fieldEntry As New ContactFieldEntry(fieldDescriptor.Name.ToString(), targetRecord.GetType().Name.ToLower())
                            If IsFieldEntryCached(fieldEntry) Then fieldEntry = FindMatchingItem(fieldEntry)
                            ' Keeps the first MaxLength characters; for example "ABCDEFG" with
                            ' MaxLength 5 is written as "ABCDE".
                            fieldDescriptor.SetValue(targetRecord, Mid(CStr(FieldValueTmp), 1, fieldEntry.MaxLength))
                        Catch exTrunc As Exception
                            Dim handled As Boolean = False
                            ' The coercion is chosen from the original exSet message, not from
                            ' exTrunc. Val reads the leading number, so "12.7abc" gives 12.7,
                            ' which CInt rounds to 13.
                            If exSet.Message.Contains("Integer") Then
                                Try
                                    fieldDescriptor.SetValue(targetRecord, CInt(Val(FieldValueTmp)))
                                    handled = True
                                Catch exConv As Exception
                                End Try
                            ElseIf exSet.Message.Contains("Decimal number") Then
                                Try
                                    fieldDescriptor.SetValue(targetRecord, CDec(Val(FieldValueTmp)))
                                    handled = True
                                Catch exConv As Exception
                                End Try
                            ElseIf exSet.Message.Contains("Long") Then
                                Try
                                    ' The Long case passes the parsed number through ToLongValue
                                    ' before writing.
                                    fieldDescriptor.SetValue(targetRecord, ToLongValue(Val(FieldValueTmp)))
                                    handled = True
                                Catch exConv As Exception
                                End Try
                            End If
                            Try
                                ' A value that could not be converted is shown in CompatibilityMode,
                                ' and rethrown when throwOnError is set.
                                If Not handled And CompatibilityMode Then
                                    MsgBox("Cannot convert value for field [" & fieldDescriptor.Name.ToString() & "] value [" & FieldValueTmp & "] -" & vbCrLf & exSet.Message, MsgBoxStyle.OkOnly)
                                End If
                            Catch exMsg As Exception
                            End Try
                            ' The rethrown exSet passes through each nested report handler, each
                            ' rethrowing because throwOnError is set, until the outermost handler
                            ' rethrows it to the caller unchanged.
                            If Not handled And throwOnError Then Throw exSet
                        End Try
                    Else
                        Try
                            ' Trimmed, lowercased type names such as "contact" or "company" map to
                            ' a RecordSource before the field is synchronized.
                            Dim typeName As String = Trim(targetRecord.GetType().Name.ToLower())
                            Select Case typeName
                                Case "contact"
                                    source = RecordSource.Contact
                                Case "company"
                                    source = RecordSource.Company
                                Case "group"
                                    source = RecordSource.Group
                                Case "opportunity"
                                    source = RecordSource.Opportunity
                            End Select
                            SynchronizeField(fieldDescriptor.Name.ToString(), source, False)
                            ' Writes the converted value again after synchronization. A second
                            ' failure goes to the report handlers below.
                            fieldDescriptor.SetValue(targetRecord, FieldValueTmp)
                        Catch exShadow As Exception
                            ' Passes the failure on to the exReport handler.
                            Throw exShadow
                        End Try
                    End If
                Catch exReport As Exception
                    ' Three nested levels each either show a message or rethrow. A deeper level
                    ' takes over only when building the previous message fails, for example when
                    ' reading Name throws. With throwOnError off and CompatibilityMode off, the
                    ' error is dropped silently.
                    Try
                        If Not throwOnError Then
                            If CompatibilityMode Then
                                MsgBox("Error setting value for field [" & fieldDescriptor.Name.ToString() & "]" & vbCrLf & exReport.Message, MsgBoxStyle.OkOnly)
                            End If
                        Else
                            Throw exReport
                        End If
                    Catch exReport2 As Exception
                        Try
                            If Not throwOnError Then
                                If CompatibilityMode Then
                                    ' Joining FieldValueTmp into the text can itself throw for
                                    ' values that cannot become a string, which sends control to
                                    ' the last level.
                                    MsgBox("Error setting value [" & FieldValueTmp & "]" & vbCrLf & exReport2.Message, MsgBoxStyle.OkOnly)
                                End If
                            Else
                                Throw exReport2
                            End If
                        Catch exReport3 As Exception
                            If Not throwOnError Then
                                If CompatibilityMode Then
                                    MsgBox("Error setting value : " & exReport3.Message, MsgBoxStyle.OkOnly)
                                End If
                            Else
                                Throw exReport3
                            End If
                        End Try
                    End Try
                End Try
            End Try
        Catch ex As Exception
            ' Catches failures from the clear path and any exception rethrown from below. Errors
            ' containing "Recursive call not allowed" are never shown.
            If Not throwOnError Then
                If Not ex.Message.Contains("Recursive call not allowed") AndAlso CompatibilityMode Then
                    ' The label shows the last stage reached; for example, a non-empty string
                    ' whose handling escapes to here reports "FieldValue - String".
                    MsgBox("Error setting value - Field Type : [" & sFieldType & "]" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly)
                End If
            Else
                Throw ex
            End If
        End Try
    End Sub

End Module
End Namespace
