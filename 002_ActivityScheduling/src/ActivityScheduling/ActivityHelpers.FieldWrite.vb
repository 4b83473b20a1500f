' Writes one value into a record field through a field descriptor object, choosing the path by the
' value itself and by how earlier attempts turned out. Blank or null input skips conversion and
' writes an empty value that depends on the field type. Other input goes through ConvertFieldValue
' and then either SetValue or an indexed Item write. When a write fails, the exception message
' picks a recovery: truncating to the catalog length, recasting the number, or registering a
' process context and retrying. The flag useSetValueOnly lives beyond a single call, so once an
' indexed write fails, later calls skip the indexed path.
Namespace ActivityScheduling
Partial Module ActivityHelpers
    ''' <summary>
    ''' Writes newValue into the field fieldDescriptor on targetRecord. A null fieldDescriptor does
    ''' nothing. When throwOnError is True, failures are rethrown to the caller instead of being
    ''' shown in message boxes.
    ''' </summary>
    Public Sub UpdateFieldValue(ByVal targetRecord As Object, ByVal fieldDescriptor As Object, ByRef newValue As Object, Optional ByVal throwOnError As Boolean = False)
        Dim msg As String
        Dim val As Object
        Dim context As ProcessContext
        ' Only the descriptor is checked for Nothing. A null targetRecord gets past this test and
        ' fails inside the descriptor calls instead.
        If Not fieldDescriptor Is Nothing Then
            msg = ""
            ' The method works on this copy and never assigns newValue, so the caller's variable
            ' keeps its value even though it is passed ByRef.
            val = newValue
            Try
                ' Each assignment to msg marks the stage reached so far. The outermost handler
                ' puts it into its message box, so a failure report shows how far the method got.
                msg = "D10327"
                ' Mapping Nothing to an empty string sends null input down the blanking branch
                ' below rather than into conversion.
                If val Is Nothing Then
                    val = ""
                End If
                msg = "D TimeStamp 00"
                If TypeOf val Is String Then
                    msg = "D TimeStamp 01"
                    '增加Act_Value為""或者null時以空代替
                    If val = " " Or val = "" Then
                        msg = "D TimeStamp 02"
                        Dim fieldType As Object = fieldDescriptor.FieldType
                        ' Each field type code gets a fixed sequence of writes. Some codes get "
                        ' ", then "", then Nothing, in that order; others get only Nothing or only
                        ' "". Code 0 gets False. A code with no branch writes nothing, but the
                        ' method still returns early.
                        If fieldType = CType(13, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, " ")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(15, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(1, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(8, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(10, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, " ")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(12, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, " ")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(9, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(16, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(2, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(3, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(5, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(7, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(17, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(14, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(11, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, " ")
                            fieldDescriptor.SetValue(targetRecord, "")
                            fieldDescriptor.SetValue(targetRecord, Nothing)
                        ElseIf fieldType = CType(4, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(6, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, "")
                        ElseIf fieldType = CType(0, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            fieldDescriptor.SetValue(targetRecord, False)
                        End If
                        ' The early return means blank input never reaches the failure recoveries
                        ' further down. Only the outer handler can report an exception raised by
                        ' these SetValue calls.
                        msg = "D end"
                        Return
                    End If
                End If
                Try
                    ' If conversion throws, val keeps the unconverted value and the write below
                    ' still goes ahead.
                    val = ConvertFieldValue(fieldDescriptor, val)
                Catch ex1 As Exception
                    Try
                        ' This box appears whether or not throwOnError is set and whatever the Fx
                        ' mode. The inner Try shows a second box if building the first message
                        ' itself throws.
                        MsgBox("Act_value:" & fieldDescriptor.FieldType.ToString & " error:" & ex1.Message, MsgBoxStyle.OkOnly)
                    Catch ex2 As Exception
                        MsgBox("D10327 EDIT [AddTimeStamp] Act_value:" & ex2.Message, MsgBoxStyle.OkOnly)
                    End Try
                End Try
                Try
                    ' The indexed path is taken only when TableName is exactly "TABLE_NAME" and
                    ' ColumnName is exactly "COLUMN_NAME". VB's And evaluates both CStr calls even
                    ' when the first comparison is False.
                    If Not (CStr(fieldDescriptor.TableName).Equals("TABLE_NAME") And CStr(fieldDescriptor.ColumnName).Equals("COLUMN_NAME")) Then
                        fieldDescriptor.SetValue(targetRecord, val)
                    Else
                        Try
                            ' The flag is never reset in this method. After it has been set, every
                            ' call that reaches this point uses SetValue.
                            If useSetValueOnly Then
                                fieldDescriptor.SetValue(targetRecord, val)
                            Else
                                Dim part As Object = fieldDescriptor.TableName.ToUpper
                                ' A table name not listed here is written through SetValue.
                                Select Case part
                                    Case "PART0"
                                        targetRecord.Item(0) = val
                                    Case "PART1"
                                        targetRecord.Item(1) = val
                                    Case "PART2"
                                        targetRecord.Item(2) = val
                                    Case "PART3"
                                        targetRecord.Item(3) = val
                                    Case "PART4"
                                        targetRecord.Item(4) = val
                                    Case "PART5"
                                        targetRecord.Item(5) = val
                                    Case "PART6"
                                        targetRecord.Item(6) = val
                                    Case "PART7"
                                        targetRecord.Item(7) = val
                                    Case Else
                                        fieldDescriptor.SetValue(targetRecord, val)
                                End Select
                            End If
                        Catch ex3 As Exception
                            ' Any failure in the indexed write switches all later calls to
                            ' SetValue, and this call retries through it. If that retry throws,
                            ' the exception goes to the ex4 handler.
                            useSetValueOnly = True
                            fieldDescriptor.SetValue(targetRecord, val)
                        End Try
                    End If
                Catch ex4 As Exception
                    Try
                        ' A message other than "FIELD_CONTEXT_REQUIRED" is treated as a size or
                        ' number problem. That message itself leads to the context registration in
                        ' the Else branch.
                        If Not ex4.Message.Equals("FIELD_CONTEXT_REQUIRED") Then
                            Try
                                '針對convert发生錯誤嘗試採用substring
                                Dim entry As New CatalogEntry(fieldDescriptor.Name.ToString, Trim(targetRecord.GetType.Name))
                                ' The catalog entry is keyed by the field name and the record's
                                ' runtime type name, and it is resolved only when NeedsResolve
                                ' says so.
                                If NeedsResolve(entry) Then entry = ResolveEntry(entry)
                                ' The string is cut to the entry's Length. For example, "ABCDEFG"
                                ' with Length 5 becomes "ABCDE". Mid returns the whole string when
                                ' Length is larger than the string.
                                fieldDescriptor.SetValue(targetRecord, Mid(CStr(val), 1, entry.Length))
                            Catch ex5 As Exception
                                ' nochk becomes True only when one of the numeric recasts below
                                ' succeeds. Otherwise the original failure is reported or
                                ' rethrown.
                                Dim nochk = False
                                If ex4.Message.Equals("INVALID_INTEGER") Then
                                    Try
                                        ' CInt uses banker's rounding. For example, "12.7" becomes
                                        ' 12.7 and then 13, and "12.5" becomes 12. A value that
                                        ' cannot be read as Double leaves nochk False.
                                        fieldDescriptor.SetValue(targetRecord, CInt(CDbl(val)))
                                        nochk = True
                                    Catch ex6 As Exception

                                    End Try
                                ElseIf ex4.Message.Equals("INVALID_DECIMAL") Then
                                    Try
                                        fieldDescriptor.SetValue(targetRecord, CDec(CDbl(val)))
                                        nochk = True
                                    Catch ex6 As Exception

                                    End Try
                                ElseIf ex4.Message.Equals("INVALID_NUMBER") Then
                                    Try
                                        ' The value is boxed before CInt, which gives the same
                                        ' banker's rounding as the INVALID_INTEGER case.
                                        fieldDescriptor.SetValue(targetRecord, CInt(CObj(CDbl(val))))
                                        nochk = True
                                    Catch ex6 As Exception

                                    End Try
                                End If
                                Try
                                    ' The box shows only when no recast succeeded and Fx mode is
                                    ' on. Its own failures are dropped by the empty handler.
                                    If Not nochk And IsFxMode() Then
                                        MsgBox("D10327 E ConvertToActLog:" & fieldDescriptor.FieldType.ToString & " Value=" & val & " ConvertToActLog" & " error: " & ex4.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Catch ex7 As Exception

                                End Try
                                ' The original ex4, not ex5, is thrown. It passes to the ex9
                                ' handler and then, through the nested rethrows, out to the
                                ' caller.
                                If Not nochk And throwOnError Then Throw ex4
                            End Try
                        Else
                            Try
                                ' The record's runtime type name, trimmed and upper-cased, selects
                                ' the context. An unmatched name leaves context at its default
                                ' value, and registration and the retry still go ahead.
                                Dim entityName As String = UCase(Trim(targetRecord.GetType.Name))
                                Select Case entityName
                                    Case "TYPE_0"
                                        context = ProcessContext.Contact
                                    Case "TYPE_1"
                                        context = ProcessContext.Company
                                    Case "TYPE_2"
                                        context = ProcessContext.Group
                                    Case "TYPE_3"
                                        context = ProcessContext.Opportunity
                                End Select
                                ' The FieldType's text is registered with the chosen context and
                                ' False, and then the write is tried exactly once more.
                                RegisterFieldContext(fieldDescriptor.FieldType.ToString, context, False)
                                fieldDescriptor.SetValue(targetRecord, val)
                            Catch ex8 As Exception
                                ' The rethrow is caught by the handler below, which reports it or
                                ' passes it on depending on throwOnError.
                                Throw ex8
                            End Try
                        End If
                    Catch ex9 As Exception
                        Try
                            ' With throwOnError False, failures appear only in Fx mode and are
                            ' otherwise dropped. With it True, each nested handler rethrows until
                            ' the outer handler passes the exception to the caller.
                            If Not throwOnError Then
                                If IsFxMode() Then
                                    MsgBox("D10327 D FieldType:" & fieldDescriptor.FieldType.ToString & " error:" & ex9.Message, MsgBoxStyle.OkOnly)
                                End If
                            Else
                                Throw ex9
                            End If
                        Catch ex10 As Exception
                            Try
                                If Not throwOnError Then
                                    If IsFxMode() Then
                                        MsgBox("D10327 D ConvertToActLog:" & val & " value" & " error: " & ex10.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Else
                                    Throw ex10
                                End If
                            Catch ex11 As Exception
                                If Not throwOnError Then
                                    If IsFxMode() Then
                                        MsgBox("D10327 error:" & ex11.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Else
                                    Throw ex11
                                End If
                            End Try
                        End Try
                    End Try
                End Try
            Catch ex As Exception
                If (Not throwOnError) Then
                    ' An exception whose message is "EXIT" ends the method silently in the
                    ' non-throwing mode, even in Fx mode.
                    If Not ex.Message.Equals("EXIT") Then
                        If (IsFxMode()) Then
                            MsgBox("D10327 [AddTimeStamp] error: " & msg & " error:" & ex.Message, MsgBoxStyle.OkOnly)
                        End If
                    End If
                Else
                    ' With throwOnError True, this is where every failure left unhandled by the
                    ' inner recoveries reaches the caller, except the conversion failure, which
                    ' was only shown in a box.
                    Throw ex
                End If
            End Try
        End If
    End Sub
End Module
End Namespace
