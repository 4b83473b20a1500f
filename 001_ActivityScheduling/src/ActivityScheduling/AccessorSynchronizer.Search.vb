' Turns parallel, late-bound arrays of field names, values, logical operators, comparison
' operators and expression bytes into Act lookup criteria, then runs company or contact searches
' through CurrentFramework.Lookups. Each search resolves a field name to a criteria column through
' the helpers GetFieldDescriptor, GetColumnName, GetTableName or GetCriteriaColumns. It then
' normalises the value: operator codes 100 and 101 take ValueEnum 100 in place of the value, and
' some values are cut to the field's length. FindContactsByField builds one criterion and returns
' Nothing on any error without telling the user. FindCompanies and FindContacts list the failed
' criteria in a message box before returning Nothing.
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Lookups
Imports Act.Framework.Database
Imports System.ComponentModel

Imports PRIRALIN.DatabaseUtilities
Imports PRIRALIN.BatchExecutor
Imports PRIRALIN.CommonProcedures
Imports PRIRALIN.ErrorHandler
Imports PRIRALIN.Connect
Imports PRIRALIN.Forms
Imports PRIRALIN.Declarations
Imports PRIRALIN.Setup
Imports PRIRALIN.ProgressDialog
Imports PRIRALIN.ChildSelector2
Namespace ActivityScheduling
Partial Module AccessorSynchronizer

#Region "search Companies"

    ''' <summary>
    ''' Searches companies from parallel arrays indexed by FieldName, and Value, LogOp, Operators,
    ''' ValueExpressions and ColumnExpressions need at least as many entries. It returns Nothing,
    ''' without a message, if any field name is blank, and after showing the failed criteria if
    ''' the search throws.
    ''' </summary>
    Public Function FindCompanies( _
            ByVal FieldName As Object, _
            ByVal Value As Object, _
            ByVal LogOp As Object, _
            ByVal Operators As Object, _
            ByVal ValueExpressions As Object, _
            ByVal ColumnExpressions As Object, _
            Optional ByVal Sorting() As Act.Shared.Collections.SortCriteria = Nothing) As CompanyList

        Dim rVal As CompanyList
        Dim acc As Act.Framework.Lookups.CompanyLookup
        Dim CrArray() As Act.Framework.Lookups.Criteria
        ' critStr records the last step reached, so the failure message shows how far the search
        ' got.
        Dim critStr As String = ""
        Dim BPfn As String
        ' The array is sized before the Try, so a FieldName with no Length member throws to the
        ' caller instead of reaching the message box.
        ReDim CrArray(FieldName.Length - 1)
        Dim AndOr As String = ""
        Try
            critStr = "start"
            For i As Integer = 0 To FieldName.Length - 1

                critStr = "fname:" & FieldName(i)
                ' Returning here drops any criteria already built for earlier fields.
                If Trim(FieldName(i)) = "" Then
                    rVal = Nothing
                    Return rVal
                End If
                Dim cr As Act.Framework.Lookups.CriteriaColumn = Nothing
                Dim fn As String
                ' The table-and-column route is tried first. Any exception in it leaves cr as
                ' Nothing, so the field-descriptor route below runs instead.
                Try
                    fn = GetColumnName(FieldName(i), "CMP", False, False, False)
                    BPfn = GetTableName(FieldName(i), "CMP", False, False, False)
                    critStr = "fieldname:" & BPfn & ";this:" & fn & FieldName(i) & " "
                    cr = CurrentFramework.Lookups.GetCriteriaColumn(BPfn, fn, True)
                Catch ex As Exception
                    'ignore
                End Try
                If cr Is Nothing Then
                    cr = CurrentFramework.Lookups.GetCriteriaColumn(CType(GetFieldDescriptor(FieldName(i), "CMP", False, True), CompanyFieldDescriptor))
                End If
                critStr = "value:" & i & " "
                Dim os As Object
                ' Example: Operators(i) = 3 with Value(i) = "" sends ValueEnum 100 and rewrites
                ' the operator to 101 in the Operators array itself. Codes 100 and 101 are left
                ' unchanged whatever the value is.
                If Operators(i) = 100 Or Operators(i) = 101 Or CStr(Value(i)) = "" Then
                    os = CType(100, Act.Framework.Lookups.ValueEnum)
                    If Operators(i) <> 100 And Operators(i) <> 101 Then Operators(i) = CType(101, OperatorEnum)
                Else
                    os = Value(i)
                End If
                Dim dl As Integer = 0
                ' Reading the length is guarded, so a column whose descriptor can't be read keeps
                ' dl at 0 and its value goes through uncut.
                Try
                    If cr.FieldDescriptor.Length > 0 Then dl = cr.FieldDescriptor.Length
                Catch
                    'ignore
                End Try
                ' The value is cut to the field's length, so with dl = 5 the value "ABCDEFGH" is
                ' sent as "ABCDE". The empty-value marker is sent as it is.
                If dl > 0 And Not TypeOf os Is Act.Framework.Lookups.ValueEnum Then
                    CrArray(i) = New Criteria(CType(LogOp(i), LogicalOperator), CByte(ValueExpressions(i)), CByte(ColumnExpressions(i)), cr, CType(Operators(i), OperatorEnum), Mid(os.ToString, 1, dl))
                Else
                    CrArray(i) = New Criteria(CType(LogOp(i), LogicalOperator), CByte(ValueExpressions(i)), CByte(ColumnExpressions(i)), cr, CType(Operators(i), OperatorEnum), os)
                End If
            Next

            critStr = "lookupq"
            ' All criteria go to the lookup in one call, in array order, each joined by its own
            ' LogOp entry.
            acc = CurrentFramework.Lookups.LookupCompaniesReplace(CrArray)
            critStr = "lookupdone"
            If Sorting IsNot Nothing Then
                rVal = acc.GetCompanies(Sorting)
            Else
                ' With no Sorting given, results are ordered ascending by the single field
                ' GetFieldDescriptor returns for "CMP".
                Dim s(0) As Act.Shared.Collections.SortCriteria
                s(0) = New Act.Shared.Collections.SortCriteria(GetFieldDescriptor("CMP", "CMP", False, False), System.ComponentModel.ListSortDirection.Ascending)
                rVal = acc.GetCompanies(s)
            End If
        Catch ex As Exception

            ' The message is built from the caller's raw arguments, not from CrArray. It has one
            ' entry per slot, so a slot that was never filled is still listed.
            For i As Integer = 0 To CrArray.Length - 1
                Dim valDis As String
                If CStr(Value(i)) = "" Then
                    valDis = vbNullString
                Else
                    valDis = CStr(Value(i))
                End If
                AndOr = AndOr & " AND NOT -> " & i & " " & LogOp(i).ToString & " " & ValueExpressions(i) & " " & ColumnExpressions(i) & " " & FieldName(i) & " " & Operators(i).ToString & " " & valDis & "')"
            Next
            ' Err.Description is the text of the exception just caught, as the Visual Basic Err
            ' object holds it.
            MsgBox("More Info:" & Err.Description & "could not find records with the Criteria " & critStr & ChrW(13) & ChrW(10) & AndOr & " the entity has " & CrArray.Length, MsgBoxStyle.OkOnly)
            rVal = Nothing
            ' rVal was just set to Nothing, so the function ends with Nothing after the message is
            ' dismissed.
            Exit Function
        End Try

        Return rVal
    End Function

#End Region


#Region "search Ppl"

    ''' <summary>
    ''' Matches contacts on one field against one value, using operator 3 unless another is given.
    ''' Any exception, including a field that can't be resolved, gives Nothing with no message.
    ''' </summary>
    Public Function FindContactsByField(ByVal FieldName As Object, ByVal Value As Object, _
               Optional ByVal SearchOperator As OperatorEnum = CType(3, OperatorEnum)) As Act.Framework.Contacts.ContactList

        Dim CrArray() As Act.Framework.Lookups.Criteria
        Dim vstring As Object
        Dim dateValue As Date
        Try
            Dim myCR As Act.Framework.Lookups.CriteriaColumn

            ' The name is first tried as a column under "lu.audit.date". Only if that gives
            ' Nothing is it resolved as a contact field descriptor.
            myCR = CurrentFramework.Lookups.GetCriteriaColumn("lu.audit.date", FieldName, False)
            If myCR Is Nothing Then
                myCR = CurrentFramework.Lookups.GetCriteriaColumn(GetFieldDescriptor(FieldName, "COM", False, False))
            End If

            ' With operator 100 or 101, Value is ignored and ValueEnum 100 is sent.
            If SearchOperator = CType(100, OperatorEnum) Or SearchOperator = CType(101, OperatorEnum) Then
                vstring = CType(100, ValueEnum)
            ElseIf CType(GetFieldDescriptor(FieldName, "COM", False, False), ContactFieldDescriptor).ACTFieldType = CType(0, FieldDataType) Then
                If CBool(Value) Then
                    vstring = CType(1, ValueEnum)
                Else
                    vstring = CType(2, ValueEnum)
                End If
                Value = vstring
            ElseIf TypeOf Value Is System.DateTime Then
                dateValue = CDate(Value)
                ' Dates become text in year-month-day order with a 24-hour time, so seconds are
                ' kept and fractions of a second are dropped.
                vstring = dateValue.ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf TypeOf Value Is String Then
                vstring = Value
            Else
                vstring = CStr(Value)
            End If

            ' The single criterion uses logical operator 0 and 0 for both expression bytes.
            CrArray = {New Act.Framework.Lookups.Criteria( _
              CType(0, LogicalOperator), _
             0, 0, _
             myCR, _
             SearchOperator, _
             vstring)}

            FindContactsByField = CurrentFramework.Lookups.LookupContactsReplace(CrArray, True, True).GetContacts(Nothing)

        Catch ex As Exception
            FindContactsByField = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Contact counterpart of FindCompanies, taking the same parallel arrays. It adds a direct ID
    ''' lookup, matches names starting with "-" against every criteria column, and converts values
    ''' by field type. A field it can't resolve is skipped rather than ending the search.
    ''' </summary>
    Public Function FindContacts( _
          ByVal FieldName As Object, _
          ByVal Value As Object, _
          ByVal LogOp As Object, _
          ByVal Operators As Object, _
          ByVal ValueExpressions As Object, _
          ByVal ColumnExpressions As Object, _
          Optional ByVal Sorting() As Act.Shared.Collections.SortCriteria = Nothing) As Act.Framework.Contacts.ContactList

        Dim rVal As Act.Framework.Contacts.ContactList
        Dim acc As Act.Framework.Lookups.ContactLookup
        Dim crastr3 As String
        Dim CrArray() As Act.Framework.Lookups.Criteria
        Dim cr As Act.Framework.Lookups.CriteriaColumn
        Dim critStr As String
        critStr = ""
        cr = Nothing
        ' There is one slot per field name. A field that yields no criterion leaves its slot
        ' Nothing, and that Nothing is passed to the lookup.
        ReDim CrArray(FieldName.Length - 1)
        crastr3 = ""
        Try
            ' When the only field name is "cid" in any letter case, Value(0) is parsed as a Guid
            ' and contacts are fetched by ID. A value that is not a Guid leaves rVal unset, so
            ' Nothing comes back with no message.
            If FieldName.Length = 1 AndAlso Replace(LCase(CStr(FieldName(0))), "Guid", "") = "cid" Then
                Dim myID As New Guid
                Dim tryID As Boolean = False
                Try
                    myID = New Guid(Value(0).ToString)
                    tryID = True
                Catch ex As Exception
                    'ignore
                End Try
                If tryID Then
                    rVal = CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {myID})
                End If
            Else
                critStr = "start"
                For i As Integer = 0 To FieldName.Length - 1

                    critStr = "fname:" & FieldName(i).ToString
                    If Trim(FieldName(i).ToString) = "" Then
                        rVal = Nothing
                        Return rVal
                    End If
                    cr = Nothing

                    ' Guid values are replaced by their text in the caller's Value array. A
                    ' Nothing value throws here and ends in the failure message.
                    If Value(i).GetType Is GetType(Guid) Then Value(i) = Value(i).ToString

                    Dim oS As Object
                    ' Ordinary names resolve through the contact field descriptor first. Only if
                    ' that gives no column are the table and column names tried.
                    If Not FieldName(i).ToString.StartsWith("-") And Mid(FieldName(i).ToString, 1, 4) <> "" Then
                        Dim dBP As Act.Framework.Contacts.ContactFieldDescriptor = Nothing
                        dBP = CType(GetFieldDescriptor(FieldName(i).ToString, "COM", False, True), ContactFieldDescriptor)
                        If dBP IsNot Nothing Then
                            cr = CurrentFramework.Lookups.GetCriteriaColumn(dBP)
                        End If
                        Dim fn As String, BPfn As String
                        If cr Is Nothing Then
                            fn = GetColumnName(FieldName(i), "COM", True, False, False).ToString
                            BPfn = GetTableName(FieldName(i), "COM", True, False, False).ToString
                            critStr = "fieldname:" & BPfn & ";this:" & fn
                            cr = CurrentFramework.Lookups.GetCriteriaColumn(BPfn, fn, True)
                        End If
                        critStr = "value:" & i & " "

                        ' Example: operator 3 with value "  " becomes operator 101 with ValueEnum
                        ' 100, written back into the Operators array.
                        If Operators(i) = 100 Or Operators(i) = 101 Then
                            oS = CType(100, Act.Framework.Lookups.ValueEnum)
                        ElseIf Len(Trim(Value(i).ToString)) = 0 Then
                            oS = CType(100, Act.Framework.Lookups.ValueEnum)
                            If Operators(i) <> 100 Then
                                Operators(i) = CType(101, OperatorEnum)
                            End If
                        Else
                            Dim fd As Act.Framework.Contacts.ContactFieldDescriptor = dBP
                            If fd IsNot Nothing Then
                                ' Field type 0 maps CBool(Value) to ValueEnum 1 or 2. The write
                                ' back into Value is guarded, so a value that can't be stored
                                ' doesn't stop the search.
                                If fd.ACTFieldType = CType(0, FieldDataType) Then
                                    If CBool(Value(i)) Then
                                        oS = CType(1, Act.Framework.Lookups.ValueEnum)
                                    Else
                                        oS = CType(2, Act.Framework.Lookups.ValueEnum)
                                    End If
                                    Try
                                        Value(i) = oS
                                    Catch ex As Exception
                                        'ignore
                                    End Try
                                ElseIf fd.ACTFieldType = CType(10, FieldDataType) Or fd.ACTFieldType = CType(12, FieldDataType) Then
                                    If TypeOf Value(i) Is System.DateTime Or TypeOf Value(i) Is Date Then
                                        oS = CDate(Value(i)).ToString
                                    ElseIf TypeOf Value(i) Is String Then
                                        If cr.FieldDescriptor.Length > 0 Then
                                            oS = Mid(CStr(Value(i)), 1, cr.FieldDescriptor.Length)
                                        Else
                                            oS = CStr(Value(i))
                                        End If
                                    ElseIf cr.FieldDescriptor.Length > 0 Then
                                        oS = Mid(CStr(Value(i)), 1, cr.FieldDescriptor.Length)
                                    Else
                                        oS = Value(i).ToString
                                    End If
                                Else
                                    oS = Value(i).ToString
                                End If
                            Else
                                ' With no field descriptor the value is empty, so no criterion is
                                ' built for this field below.
                                oS = ""
                            End If
                        End If

                    Else

                        ' Names starting with "-" are matched, with the "-" included and case
                        ' ignored, against each column's name or display name; the first match
                        ' wins. The value is passed on as text without conversion.
                        Dim allCols() As Act.Framework.Lookups.CriteriaColumn = GetCriteriaColumns()
                        For ix As Integer = 0 To allCols.Length - 1
                            If LCase(CStr(allCols(ix).Column.Name)) = LCase(CStr(FieldName(i))) Or _
                                LCase(CStr(allCols(ix).FieldDescriptor.DisplayName)) = LCase(CStr(FieldName(i))) Then
                                cr = allCols(ix)
                                Exit For
                            End If
                        Next
                        oS = Value(i).ToString

                    End If
                    ' A criterion is built only when a column was found and the value text is
                    ' non-empty. ValueEnum values count as non-empty.
                    If cr IsNot Nothing AndAlso oS.ToString <> "" Then
                        CrArray(i) = New Act.Framework.Lookups.Criteria( _
                          CType(LogOp(i), LogicalOperator), _
                         CByte(ValueExpressions(i)), _
                          CByte(ColumnExpressions(i)), _
                          cr, _
                          CType(Operators(i), OperatorEnum), _
                          oS)
                    End If
                Next

                Try
                    ' The last slot's logical operator is forced to 0. This is guarded because
                    ' that slot may be Nothing or the array may be empty.
                    CrArray(CrArray.Length - 1).LogicalOperator = CType(0, LogicalOperator)
                Catch
                    'ignore
                End Try
                critStr = "lookupq"
                acc = CurrentFramework.Lookups.LookupContactsReplace(CrArray, True, True)
                critStr = "lookupdone"

                If Sorting IsNot Nothing Then
                    rVal = acc.GetContacts(Sorting)
                Else
                    rVal = acc.GetContacts(Nothing)
                End If
                For i As Integer = 0 To CrArray.Length - 1
                    crastr3 = CStr(crastr3 & " AND NOT -> " & i & " " & LogOp(i).ToString & " " & ValueExpressions(i) & " " & ColumnExpressions(i) & " " & FieldName(i) & " " & Operators(i).ToString & " " & Value(i) & " " & ChrW(13) & ChrW(10))
                Next
            End If
        Catch ex As Exception

            For i As Integer = 0 To CrArray.Length - 1
                crastr3 = CStr(crastr3 & " AND NOT -> " & i & " " & LogOp(i).ToString & " " & ValueExpressions(i) & " " & ColumnExpressions(i) & " " & FieldName(i) & " " & Operators(i).ToString & " " & Value(i) & " " & ChrW(13) & ChrW(10))
            Next
            ' If the message box itself fails, the original exception is rethrown to the caller
            ' instead of Nothing being returned.
            Try
                MsgBox("More Info:" & ex.Message _
                        & "could not find records with the Criteria " & critStr _
                        & ChrW(13) & ChrW(10) _
                        & crastr3 _
                        & " the entity has " & CrArray.Length _
                        & "Stack Trace:" & ex.StackTrace _
                        , MsgBoxStyle.OkOnly)
            Catch ex2 As Exception
                Throw ex
            End Try
            ' After the message, the caller gets Nothing, the same result as a blank field name or
            ' an unparsable ID.
            rVal = Nothing
            Exit Function
        End Try

        Return rVal
    End Function

#End Region

End Module
End Namespace
