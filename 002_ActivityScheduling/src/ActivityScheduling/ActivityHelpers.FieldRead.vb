Imports System.Data.SqlClient
Imports Act.Framework

Namespace ActivityScheduling
Partial Module ActivityHelpers

    ''' <summary>
    ''' Reads a field's value from a late-bound record. CustomData and CustomDate are short-cut by
    ''' the record's runtime type name. Otherwise a CatalogEntry is resolved, a chain of scalar
    ''' queries picks a lookup query keyed on the record's data value, and the descriptor's property
    ''' is read as a fallback. The result is then optionally turned into a string.
    ''' </summary>
    Public Function GetFieldValue(ByVal record As Object, ByVal fieldName As Object, Optional ByVal silent As Boolean = False, Optional ByVal skipBasicCheck As Boolean = False, Optional ByVal formatValue As Boolean = True) As Object
        Dim result As Object
        Dim lastLine As String
        Try
            ' lastLine holds the most recent step reached and is shown only in the error message
            ' box.
            lastLine = "Line 20680: Check not SQL Function"
            lastLine = "Line 20736: Dim fl As DynamicProperty = o.GetType.GetProperty(s)"
            ' This is the record's CLR type name, and the Select blocks below compare it with
            ' names such as "NVARCHAR". A type whose name matches none of them takes the Case Else
            ' branches.
            Dim dataType As String = record.GetType.Name
            lastLine = "Line 20842: Dim cf As New CatalogEntry(s, TypeName(o))"
            Dim entry As New EntryCatalog.CatalogEntry(CStr(fieldName), record)
            ' skipBasicCheck bypasses only this CustomData shortcut; the CustomDate check below
            ' still runs.
            If Not skipBasicCheck Then
                lastLine = "Line 20888: If s.ToUpper = CustomData & UCase(fl.Name) _"
                ' Every case here returns immediately, so nothing below runs for these names.
                ' CustomData and CustomDate are resolved at run time, and a missing member throws
                ' into the outer Catch.
                If CStr(fieldName) = "CustomData" Or CStr(fieldName) = dataType & "CustomData" Then
                    Select Case dataType
                        Case "IMAGEPINYIN"
                            result = record.CustomData.ToString
                            Return result
                        Case "IMAGELELPINYIN"
                            result = record.CustomData.ToString
                            Return result
                        Case "NVARCHAR"
                            result = record.CustomData.ToString
                            Return result
                        Case "NTEXT"
                            result = record.CustomDate.ToString
                            Return result
                        Case "VARCHAR"
                            result = record.CustomData.ToString
                            Return result
                        Case "DATETIME"
                            result = record.CustomData.ToString
                            Return result
                        Case "BIT"
                            result = record.CustomData.ToString
                            Return result
                        Case "DECIMAL", "NUMERIC"
                            result = record.CustomData.ToString
                            Return result
                        Case Else
                            result = record.CustomData.ToString
                            Return result
                    End Select
                End If
            End If
            ' Most cases read CustomDate, while VARCHAR and DATETIME read CustomData. In Case Else
            ' each read is tried in turn with its error swallowed, and if both fail the general
            ' path below runs.
            If CStr(fieldName) = "CustomDate" Then
                Select Case dataType
                    Case "IMAGEPINYIN"
                        result = record.CustomDate.ToString
                        Return result
                    Case "IMAGELELPINYIN"
                        result = record.CustomDate.ToString
                        Return result
                    Case "NVARCHAR"
                        result = record.CustomDate.ToString
                        Return result
                    Case "NTEXT"
                        result = record.CustomDate.ToString
                        Return result
                    Case "VARCHAR"
                        result = record.CustomData.ToString
                        Return result
                    Case "DATETIME"
                        result = record.CustomData.ToString
                        Return result
                    Case "BIT"
                        result = record.CustomDate.ToString
                        Return result
                    Case "DECIMAL", "NUMERIC"
                        result = record.CustomDate.ToString
                        Return result
                    Case Else
                        Try
                            result = record.CustomDate.ToString
                            Return result
                        Catch ex As Exception
                        End Try
                        Try
                            result = record.CustomData.ToString
                            Return result
                        Catch ex As Exception
                        End Try
                End Select
            End If
            Dim fieldType As String = ""
            Dim fieldValue As String = ""
            ' fieldType becomes a column name in the WHERE clause, and fieldValue is the value
            ' bound to @fieldValue. An unlisted type yields dataType followed by "CustomData".
            Select Case dataType
                Case "IMAGEPINYIN"
                    fieldType = "pinyin"
                    fieldValue = record.CustomData.ToString
                Case "IMAGELELPINYIN"
                    fieldType = "leldesc"
                    fieldValue = record.CustomData.ToString
                Case "NVARCHAR"
                    fieldType = "nvarchar"
                    fieldValue = record.CustomData.ToString
                Case "NTEXT"
                    fieldType = "ntext"
                    fieldValue = record.CustomDate.ToString
                Case "VARCHAR"
                    fieldType = "varchar"
                    fieldValue = record.CustomData.ToString
                Case "DATETIME"
                    fieldType = "datetime"
                    fieldValue = record.CustomData.ToString
                Case "BIT"
                    fieldType = "Boolean"
                    fieldValue = record.CustomData.ToString
                Case "DECIMAL", "NUMERIC"
                    fieldType = "numeric"
                    fieldValue = record.CustomData.ToString
                Case Else
                    fieldType = dataType & "CustomData"
                    fieldValue = record.CustomData.ToString
            End Select

            lastLine = "Line 20996: If Not (cf Is Nothing) Then"
            If Not (entry Is Nothing) Then
                lastLine = "Line 21036: cf = Me.MapDataTypeLength(cf)"
                ' The resolved entry's a2TableName, a2FieldDesc and oField feed the queries, the
                ' property fallback and the formatting below.
                entry = ResolveEntry(entry)
                lastLine = "Line 21086: cc = cf.oField.GetType.GetProperty(cf.a2FieldDesc)"
                Dim value As Object
                ' propInfo is called late-bound and is used only to read the value straight from
                ' the record when the queries give nothing.
                Dim propInfo As Object = GetFieldDescriptor(entry.a2TableName, entry.a2FieldDesc, False, False)
                Dim sourceName As String = ""
                Dim defaultName As String = ""
                Dim lookupColumn As String = ""
                Dim lookupTable As String = ""
                Dim lookupField As String = ""
                Dim lookupFilter As String = ""
                Dim lookupKey As String = ""

                ' The connection is disposed after Close on success and in the Catch on failure.
                Dim conn As New SqlClient.SqlConnection(GetConnectionString())

                Dim found As Object = Nothing
                Dim lookupValue As String = ""
                Try
                    conn.Open()
                    sourceName = StrToStr(New SqlCommand("SELECT " & Replace(entry.a2TableName, "", "") & " FROM " & dataType & "", conn).ExecuteScalar())
                    defaultName = StrToStr(New SqlCommand("SELECT " & Replace(entry.a2TableName, "", "") & " FROM " & dataType & "", conn).ExecuteScalar())

                    ' Strings from the entry replace the query results only when both results are
                    ' blank and the entry has both a criteria and a default. Doubled single
                    ' quotes, "*" and "+" are removed, so "a*b''c+d" becomes "abcd".
                    If Len(Trim(StrToStr(sourceName))) = 0 And Len(Trim(StrToStr(defaultName))) = 0 And Len(Trim(StrToStr(entry.sourceCriteria))) > 0 And Len(Trim(StrToStr(entry.defaultValueIfCriteriaNotExist))) > 0 Then

                        sourceName = Replace(entry.sourceCriteria, "''", "")
                        sourceName = Replace(sourceName, "*", "")
                        sourceName = Replace(sourceName, "+", "")

                        defaultName = Replace(entry.defaultValueIfCriteriaNotExist, "*", "")
                        defaultName = Replace(defaultName, "+", "")
                    End If

                    lookupColumn = StrToStr(New SqlCommand("SELECT " & sourceName & "", conn).ExecuteScalar())
                    lookupTable = StrToStr(New SqlCommand("SELECT " & lookupColumn & " FROM " & defaultName & "", conn).ExecuteScalar())
                    lookupTable = Replace(lookupTable, ", ", "")


                    ' The text is split at its first "+". For example, "Orders+Name" has "+" at
                    ' position 7, giving the field "Name" and the table "Orders+", which then
                    ' becomes "Orders". With no "+", InStr gives 0, so the field is the whole
                    ' string and the table is empty.
                    lookupField = Mid(lookupTable, InStr(lookupTable, "+") + 1, lookupTable.Length)
                    lookupTable = Mid(lookupTable, 1, InStr(lookupTable, "+"))
                    lookupTable = Replace(lookupTable, "+", "")


                    ' These three queries run the same text. lookupKey and lookupValue then have
                    ' every ", table+" removed.
                    lookupFilter = StrToStr(New SqlCommand("SELECT " & lookupColumn & " FROM " & defaultName & "", conn).ExecuteScalar())
                    lookupKey = StrToStr(New SqlCommand("SELECT " & lookupColumn & " FROM " & defaultName & "", conn).ExecuteScalar())
                    lookupKey = Replace(lookupKey, ", " & lookupTable & "+", "")

                    lookupValue = StrToStr(New SqlCommand("SELECT " & lookupColumn & " FROM " & defaultName & "", conn).ExecuteScalar())
                    lookupValue = Replace(lookupValue, ", " & lookupTable & "+", "")

                    ' A blank lookupValue falls back to fieldType as the column compared with
                    ' @fieldValue.
                    If Len(Trim(lookupValue)) = 0 Then lookupValue = fieldType

                    Dim lookupCommand As SqlCommand
                    ' A non-empty filter adds a second condition. Otherwise, a table that is
                    ' non-empty and different from sourceName is queried through lookupValue. If
                    ' the table is empty, as when there is no "+", the last form selects
                    ' defaultName from sourceName.
                    If Len(lookupFilter) > 0 Then

                        lookupCommand = New SqlCommand("SELECT " & lookupField & " FROM " & lookupTable & " WHERE " & fieldType & " = @fieldValue and " & lookupKey & " = " & lookupFilter & "", conn)
                    ElseIf lookupTable <> sourceName And Len(lookupTable) > 0 Then
                        lookupCommand = New SqlCommand("SELECT " & lookupField & " FROM " & lookupTable & " WHERE " & lookupValue & " = @fieldValue", conn)
                    Else
                        lookupCommand = New SqlCommand("SELECT " & defaultName & " FROM " & sourceName & " WHERE " & fieldType & " = @fieldValue", conn)
                    End If
                    ' Only the data value is a parameter; every table and column name above is
                    ' concatenated into the text.
                    lookupCommand.Parameters.AddWithValue("@fieldValue", fieldValue)
                    found = lookupCommand.ExecuteScalar()
                    conn.Close()

                    conn.Dispose()
                    ' DBNull becomes Nothing so that the property fallback below also runs for a
                    ' null result.
                    If (found Is DBNull.Value) Then
                        found = Nothing
                    End If
                Catch ex As Exception
                    ' On any query failure, the property is read directly. If propInfo is Nothing,
                    ' the late-bound call throws and found stays Nothing.
                    conn.Dispose()
                    found = Nothing
                    Try
                        found = propInfo.GetValue(record)
                    Catch ex1 As Exception
                    End Try
                End Try
                ' This fallback also covers a query that succeeded but returned Nothing or DBNull.
                If found Is Nothing And propInfo IsNot Nothing Then
                    Try
                        found = propInfo.GetValue(record)
                    Catch ex As Exception
                    End Try
                End If
                value = found
                lastLine = "Line 21362: If Not dd Is Nothing Then"
                If Not value Is Nothing Then
                    ' A blank value for a name containing "CustomDate" is replaced by
                    ' FormatText("'").
                    If InStr(CStr(fieldName), "CustomDate") > 0 And StrToStr(value) = "" Then
                        value = FormatText("'")
                    End If
                End If
                lastLine = "Line 21532: If bolFormat = True Then"
                ' With formatValue, Nothing becomes ""; without it, the raw object or Nothing is
                ' returned.
                If formatValue = True Then
                    If Not value Is Nothing Then
                        Dim fieldKind As Act.Framework.Database.FieldDataType = CType(entry.oField.DataType, Act.Framework.Database.FieldDataType)
                        Select Case fieldKind
                            ' Data types 10 to 13 are those GetClrType maps to DateTime; for them
                            ' a literal "&nbsp;" is returned as "".
                            Case 10 To 13
                                If value.ToString = "&nbsp;" Then
                                    result = ""
                                Else
                                    result = value.ToString
                                End If
                            Case Else
                                result = value.ToString
                        End Select
                    Else
                        result = ""
                    End If
                Else
                    result = value
                End If
            Else
                result = Nothing
            End If
            Return result
        Catch ex As Exception
            If Not silent Then
                ' After the message box the code falls through to the final Return Nothing, so the
                ' silent and non-silent paths both return Nothing.
                MsgBox("Error Message: " & Err.Description & vbCr & "Variable Value: " & CStr(fieldName) & ", " & record.GetType.ToString & vbCr & "Last line process: " & lastLine, MsgBoxStyle.OkOnly)
            Else
                Return Nothing
            End If
        End Try

        ' This is reached only after a non-silent error.
        Return Nothing
    End Function

End Module
End Namespace
