Imports System.Data.SqlClient

Imports Act.Framework.Database

Namespace ActivityScheduling

    Partial Module AccessorSynchronizer

        ''' <summary>
        ''' Reads one field from a record as an object or text. It takes one of two shortcut paths
        ''' that return a property of the record chosen by its type name. Otherwise it resolves the
        ''' storage table and column through a chain of scalar queries on one connection. If the
        ''' query fails or finds nothing, it calls a late-bound method on the field descriptor.
        ''' Whatever the outcome, failures end in Nothing.
        ''' </summary>
        Public Function GetFieldValue(ByVal record As Object, _
                                         ByVal fieldName As Object, _
                                         Optional ByVal silent As Boolean = False, _
                                         Optional ByVal skipBasicCheck As Boolean = False, _
                                         Optional ByVal formatValue As Boolean = True) As Object

            ' Each step records its name here so the message box in the outer handler can say
            ' where the read stopped.
            Dim stage As String = ""

            Try

                stage = "Establishing variables."
                ' Runs before the record is inspected; any exception it raises goes to the same
                ' outer handler as every later step.
                EstablishVariables()
                stage = "Parsing dataset"
                ' The upper-cased runtime type name drives every Select Case below. A Nothing
                ' record throws here and is handled by the outer Catch.
                Dim typeName As String = UCase(record.GetType().Name)
                stage = "Parsing dataset"
                ' DirectCast needs fieldName to be a String or Nothing; any other type throws
                ' InvalidCastException before the later Convert.ToString calls, which would accept
                ' it.
                Dim fieldEntry As New ContactFieldTypes.ContactFieldEntry(DirectCast(fieldName, String), record)

                ' Callers pass skipBasicCheck to go straight to the raw or database lookup even
                ' when the field name would match the basic shortcut.
                If Not skipBasicCheck Then
                    stage = "Basic Check"
                    ' Or evaluates both comparisons. A match returns the record's own property for
                    ' its type as text, with no database access, and ToString on a Nothing
                    ' property throws into the outer handler.
                    If Convert.ToString(fieldName) = "" Or Convert.ToString(fieldName) = typeName & "" Then
                        Select Case typeName
                            Case ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case "", ""
                                Return CallByName(record, "", CallType.Get).ToString()
                            Case Else
                                Return CallByName(record, "", CallType.Get).ToString()
                        End Select
                    End If
                End If

                ' The "__RAW__" sentinel is checked whether or not skipBasicCheck is set, and it
                ' also bypasses the database path.
                If Convert.ToString(fieldName) = "__RAW__" Then
                    Select Case typeName
                        Case ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case "", ""
                            Return CallByName(record, "", CallType.Get).ToString()
                        Case Else
                            ' In Case Else the two properties are tried in turn, each in its own
                            ' Try. If both throw, execution leaves this Select without returning
                            ' and continues to the database lookup.
                            Try
                                Return CallByName(record, "", CallType.Get).ToString()
                            Catch ex As Exception
                            End Try
                            Try
                                Return CallByName(record, "", CallType.Get).ToString()
                            Catch ex As Exception
                            End Try
                    End Select
                End If

                ' These two values become the key filter of the final query: the column to match
                ' and the record's identifier as text.
                Dim idColumn As String = ""
                Dim recordId As String = ""

                Select Case typeName
                    Case ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case "", ""
                        idColumn = ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                    Case Else
                        ' Types not listed get a key column name built from their own upper-cased
                        ' type name.
                        idColumn = typeName & ""
                        recordId = CallByName(record, "", CallType.Get).ToString()
                End Select

                stage = ""
                ' An entry that fails validation skips all database work and the function returns
                ' Nothing at the end of the Try.
                If IsFieldEntryValid(fieldEntry) Then
                    stage = ""
                    fieldEntry = ResolveFieldEntry(fieldEntry)
                    stage = ""
                    Dim value As Object
                    ' The descriptor is fetched before any query so it can serve as the fallback
                    ' both in the Catch and after it.
                    Dim fieldDescriptor As Object = GetFieldDescriptor(fieldEntry.FieldName, fieldEntry.EntityName, False, False)
                    Dim tableName As String = ""
                    Dim columnName As String = ""
                    Dim tableId As String = ""
                    Dim sourceTable As String = ""
                    Dim sourceColumn As String = ""
                    Dim filterValue As String = ""
                    Dim filterColumn As String = ""
                    Dim connection As New SqlConnection(GetConnectionString())
                    Dim scalar As Object = Nothing
                    Dim keyColumn As String = ""

                    Try
                        connection.Open()
                        ' If no row comes back, CStr yields Nothing, which the Len(Trim(...)) test
                        ' below counts as length 0.
                        tableName = CStr(New SqlCommand("" & fieldEntry.FieldName.Replace("", "") & "" & typeName & "", connection).ExecuteScalar())
                        columnName = CStr(New SqlCommand("" & fieldEntry.FieldName.Replace("", "") & "" & typeName & "", connection).ExecuteScalar())
                        ' The entry's own table and column are used only when both queries came
                        ' back blank and the entry supplies both values; And evaluates all four
                        ' tests.
                        If Len(Trim(tableName)) = 0 And Len(Trim(columnName)) = 0 And Len(Trim(fieldEntry.TableName)) > 0 And Len(Trim(fieldEntry.ColumnName)) > 0 Then
                            tableName = fieldEntry.TableName.Replace("", "").Replace("", "").Replace("", "")
                            columnName = fieldEntry.ColumnName.Replace("", "").Replace("", "")
                        End If
                        tableId = CStr(New SqlCommand("" & tableName & "", connection).ExecuteScalar())
                        sourceTable = CStr(New SqlCommand("" & tableId & "" & columnName & "", connection).ExecuteScalar())
                        ' Replace on a Nothing result throws NullReferenceException, which sends
                        ' control to the descriptor fallback in the Catch.
                        sourceTable = sourceTable.Replace("", "")
                        ' The column is the text after the first separator found by InStr, and the
                        ' table is the text up to it. If the separator is absent, InStr gives 0,
                        ' so sourceColumn takes the whole text and sourceTable becomes empty.
                        sourceColumn = Mid(sourceTable, InStr(sourceTable, "") + 1, sourceTable.Length)
                        sourceTable = Mid(sourceTable, 1, InStr(sourceTable, "")).Replace("", "")
                        filterValue = CStr(New SqlCommand("" & tableId & "" & columnName & "", connection).ExecuteScalar())
                        filterColumn = CStr(New SqlCommand("" & tableId & "" & columnName & "", connection).ExecuteScalar())
                        filterColumn = filterColumn.Replace("" & sourceTable & "", "")
                        keyColumn = CStr(New SqlCommand("" & tableId & "" & columnName & "", connection).ExecuteScalar())
                        keyColumn = keyColumn.Replace("" & sourceTable & "", "")
                        ' Without a stored key column, the lookup through another table matches on
                        ' the record's own id column.
                        If Len(Trim(keyColumn)) = 0 Then
                            keyColumn = idColumn
                        End If
                        ' The query shape is chosen in order. A filter value means the source
                        ' table is filtered by record id and filter column. Otherwise a different,
                        ' non-empty source table is matched through keyColumn. Otherwise the
                        ' column is read straight from tableName.
                        If Len(filterValue) > 0 Then
                            scalar = New SqlCommand("" & sourceColumn & "" & sourceTable & "" & idColumn & "" & recordId & "" & filterColumn & "" & filterValue & "", connection).ExecuteScalar()
                        ElseIf sourceTable <> tableName And Len(sourceTable) > 0 Then
                            scalar = New SqlCommand("" & sourceColumn & "" & sourceTable & "" & keyColumn & "" & recordId & "", connection).ExecuteScalar()
                        Else
                            scalar = New SqlCommand("" & columnName & "" & tableName & "" & idColumn & "" & recordId & "", connection).ExecuteScalar()
                        End If
                        connection.Close()
                        connection.Dispose()
                        ' DBNull is turned into Nothing so the descriptor fallback below runs for
                        ' empty database values as well.
                        If scalar Is DBNull.Value Then
                            scalar = Nothing
                        End If
                    Catch ex As Exception
                        ' Any query failure disposes the connection and asks the descriptor's
                        ' late-bound method for the value, passing the record; a failure there
                        ' leaves scalar as Nothing.
                        connection.Dispose()
                        scalar = Nothing
                        Try
                            scalar = CallByName(fieldDescriptor, "", CallType.Method, record)
                        Catch ex2 As Exception
                        End Try
                    End Try

                    ' The fallback also runs when the queries succeeded but returned nothing, so
                    ' after a failed query the descriptor method can be called twice.
                    If scalar Is Nothing And fieldDescriptor IsNot Nothing Then
                        Try
                            scalar = CallByName(fieldDescriptor, "", CallType.Method, record)
                        Catch ex As Exception
                        End Try
                    End If

                    value = scalar
                    stage = ""
                    ' AndAlso guards Nothing, but the inner And means CStr(value) is evaluated for
                    ' any non-Nothing value, whatever the field name.
                    If value IsNot Nothing AndAlso (InStr(Convert.ToString(fieldName), "") > 0 And CStr(value) = "") Then
                        value = CDate("")
                    End If
                    stage = ""
                    ' With formatting, Nothing becomes an empty string and any other value its
                    ' ToString text. Without formatting, the raw value, possibly Nothing, is
                    ' returned.
                    If formatValue Then
                        If value IsNot Nothing Then
                            ' The data type is read late-bound from the entry's descriptor; a
                            ' failure here goes to the outer handler.
                            Dim dataType As FieldDataType = CType(CallByName(fieldEntry.Descriptor, "", CallType.Get), FieldDataType)
                            Select Case dataType
                                Case 10 To 13
                                    If value.ToString() = "" Then
                                        Return ""
                                    End If
                                    Return value.ToString()
                            End Select
                            Return value.ToString()
                        End If
                        Return ""
                    End If
                    Return value
                End If

                Return Nothing

            Catch ex As Exception

                ' Both branches end in Nothing. The non-silent branch first shows a message with
                ' the field name, record type and last stage, then reaches the final Return.
                If silent = False Then
                    MsgBox("" & CStr(Erl()) & "" & DirectCast(fieldName, String) & "" & record.GetType().ToString() & "" & stage, MsgBoxStyle.OkOnly)
                Else
                    Return Nothing
                End If
            End Try

            Return Nothing
        End Function

    End Module

End Namespace
