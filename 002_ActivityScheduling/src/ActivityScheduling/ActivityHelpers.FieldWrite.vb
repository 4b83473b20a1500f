Namespace ActivityScheduling
Partial Module ActivityHelpers
    ''' <summary>
    ''' Writes v into field s on record o. A null s does nothing. When an is True, failures are
    ''' rethrown to the caller instead of being shown in message boxes.
    ''' </summary>
    Public Sub UpdateFieldValue(ByVal o As Object, ByVal s As Object, ByRef v As Object, Optional ByVal an As Boolean = False)
        Dim msg As String
        Dim val As Object
        Dim context As ProcessContext
        If Not s Is Nothing Then
            ' msg records the last step reached, so the outer handler can report where the failure
            ' happened.
            msg = ""
            val = v
            Try
                msg = "D10327"
                ' A null value is treated as an empty string, so it takes the blank-write path
                ' below.
                If val Is Nothing Then
                    val = ""
                End If
                msg = "D TimeStamp 00"
                If TypeOf val Is String Then
                    msg = "D TimeStamp 01"
                    '增加Act_Value為""或者null時以空代替
                    If val = " " Or val = "" Then
                        msg = "D TimeStamp 02"
                        Dim fieldType As Object = s.FieldType
                        ' Each data type gets its own blank form. A type not listed here writes
                        ' nothing but still returns.
                        If fieldType = CType(13, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            ' These three writes run in order, so the field ends as Nothing if
                            ' none of them throws. If one throws, the rest are skipped and the
                            ' outer handler reports the step "D TimeStamp 10 Char".
                            s.SetValue(o, " ")
                            s.SetValue(o, "")
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(15, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(1, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(8, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(10, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, " ")
                            s.SetValue(o, "")
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(12, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, " ")
                            s.SetValue(o, "")
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(9, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(16, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(2, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(3, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(5, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(7, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(17, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(14, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(11, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, " ")
                            s.SetValue(o, "")
                            s.SetValue(o, Nothing)
                        ElseIf fieldType = CType(4, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(6, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, "")
                        ElseIf fieldType = CType(0, Act.Framework.Database.FieldDataType) Then
                            msg = "D TimeStamp 10 Char"
                            s.SetValue(o, False)
                        End If
                        msg = "D end"
                        ' Blank values return here without conversion.
                        Return
                    End If
                End If
                Try
                    ' A failed conversion is only reported. val keeps its unconverted value, and
                    ' the write below still runs.
                    val = ConvertFieldValue(s, val)
                Catch ex1 As Exception
                    Try
                        MsgBox("Act_value:" & s.FieldType.ToString & " error:" & ex1.Message, MsgBoxStyle.OkOnly)
                    Catch ex2 As Exception
                        MsgBox("D10327 EDIT [AddTimeStamp] Act_value:" & ex2.Message, MsgBoxStyle.OkOnly)
                    End Try
                End Try
                Try
                    ' Only this table and column pair takes the indexed path. Every other field is
                    ' written through SetValue.
                    If Not (CStr(s.TableName).Equals("TABLE_NAME") And CStr(s.ColumnName).Equals("COLUMN_NAME")) Then
                        s.SetValue(o, val)
                    Else
                        Try
                            ' useSetValueOnly outlives this call. After one indexed write fails,
                            ' every later call goes straight to SetValue.
                            If useSetValueOnly Then
                                s.SetValue(o, val)
                            Else
                                Dim part As Object = s.TableName.ToUpper
                                ' A table name not listed here is written through SetValue.
                                Select Case part
                                    Case "PART0"
                                        o.Item(0) = val
                                    Case "PART1"
                                        o.Item(1) = val
                                    Case "PART2"
                                        o.Item(2) = val
                                    Case "PART3"
                                        o.Item(3) = val
                                    Case "PART4"
                                        o.Item(4) = val
                                    Case "PART5"
                                        o.Item(5) = val
                                    Case "PART6"
                                        o.Item(6) = val
                                    Case "PART7"
                                        o.Item(7) = val
                                    Case Else
                                        s.SetValue(o, val)
                                End Select
                            End If
                        Catch ex3 As Exception
                            useSetValueOnly = True
                            s.SetValue(o, val)
                        End Try
                    End If
                Catch ex4 As Exception
                    Try
                        ' FIELD_CONTEXT_REQUIRED is handled by registering a context and retrying.
                        ' Any other failure first retries with a truncated value.
                        If Not ex4.Message.Equals("FIELD_CONTEXT_REQUIRED") Then
                            Try
                                '針對convert发生錯誤嘗試採用substring
                                Dim entry As New CatalogEntry(s.Name.ToString, CStr(Trim(o.GetType.Name)))
                                If NeedsResolve(entry) Then entry = ResolveEntry(entry)
                                ' Mid is 1-based, so "ABCDEFG" with entry.Length 5 is written as
                                ' "ABCDE".
                                s.SetValue(o, Mid(CStr(val), 1, entry.Length))
                            Catch ex5 As Exception
                                Dim nochk = False
                                ' The numeric retries run only if truncation also failed, and they
                                ' depend on the first write's error message. CInt rounds halves to
                                ' even: "12.5" becomes 12 and "13.5" becomes 14.
                                If ex4.Message.Equals("INVALID_INTEGER") Then
                                    Try
                                        s.SetValue(o, CInt(CDbl(val)))
                                        nochk = True
                                    Catch ex6 As Exception

                                    End Try
                                ElseIf ex4.Message.Equals("INVALID_DECIMAL") Then
                                    Try
                                        s.SetValue(o, CDec(CDbl(val)))
                                        nochk = True
                                    Catch ex6 As Exception

                                    End Try
                                ElseIf ex4.Message.Equals("INVALID_NUMBER") Then
                                    Try
                                        s.SetValue(o, CInt(CObj(CDbl(val))))
                                        nochk = True
                                    Catch ex6 As Exception

                                    End Try
                                End If
                                Try
                                    ' nochk is True only when a numeric retry succeeded, which
                                    ' suppresses the message.
                                    If Not nochk And IsFxMode() Then
                                        MsgBox("D10327 E ConvertToActLog:" & s.FieldType.ToString & " Value=" & val & " ConvertToActLog" & " error: " & ex4.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Catch ex7 As Exception

                                End Try
                                If Not nochk And an Then Throw ex4
                            End Try
                        Else
                            Try
                                Dim entityName As String = CStr(UCase(CStr(Trim(o.GetType.Name))))
                                ' For an unlisted record type, context keeps the enum's default
                                ' value before it is registered.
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
                                RegisterFieldContext(s.FieldType.ToString, context, False)
                                s.SetValue(o, val)
                            Catch ex8 As Exception
                                ' The rethrow is caught by the handler below, which reports it or
                                ' passes it on depending on an.
                                Throw ex8
                            End Try
                        End If
                    Catch ex9 As Exception
                        Try
                            ' With an False, failures appear only in Fx mode and are otherwise
                            ' dropped. With an True, each nested handler rethrows until the outer
                            ' handler passes the exception to the caller.
                            If Not an Then
                                If IsFxMode() Then
                                    MsgBox("D10327 D FieldType:" & s.FieldType.ToString & " error:" & ex9.Message, MsgBoxStyle.OkOnly)
                                End If
                            Else
                                Throw ex9
                            End If
                        Catch ex10 As Exception
                            Try
                                If Not an Then
                                    If IsFxMode() Then
                                        MsgBox("D10327 D ConvertToActLog:" & val & " value" & " error: " & ex10.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Else
                                    Throw ex10
                                End If
                            Catch ex11 As Exception
                                If Not an Then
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
                If (Not an) Then
                    ' An "EXIT" message is never shown, so it can be used to stop without a
                    ' message box.
                    If Not ex.Message.Equals("EXIT") Then
                        If (IsFxMode()) Then
                            MsgBox("D10327 [AddTimeStamp] error: " & msg & " error:" & ex.Message, MsgBoxStyle.OkOnly)
                        End If
                    End If
                Else
                    Throw ex
                End If
            End Try
        End If
    End Sub
End Module
End Namespace
