' Turns parallel per-row arrays from a filter grid (field description, search value, link byte,
' operator byte and two bracket bytes) into Act framework lookup criteria. BuildCriteria finds
' each row's column in one of two ways: by parsing tokens in the description, or, for "{fld"
' descriptions, by matching against the Contact columns that GetCriteriaColumns returns. It then
' normalises the search value and builds one Criteria per row. BuildGroupList does the same for
' group fields with a simpler value rule and runs the result through a GroupLookup. Every array is
' indexed by the same row number, so each must be at least as long as pdesc.
Imports Act
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.MetaData
Imports Act.Framework.Database

Namespace ActivityScheduling
Partial Module AccessorSynchronizer


    ''' <summary>
    ''' Builds one Criteria per row of pdesc, reading psearch, plink, pfnot, pbrack and pbrack2 at
    ''' the same index; an empty pdesc gives an empty array.
    ''' </summary>
    Public Function BuildCriteria(ByVal pdesc As Object, ByVal psearch As Object, ByVal plink As Object, ByVal pfnot As Object, ByVal pbrack As Object, _
                                ByVal pbrack2 As Object, _
                                Optional ByVal psort As Act.Shared.Collections.SortCriteria() = Nothing) As Framework.Lookups.Criteria()


        ' Rows whose value ends as the "Filter Criteria" marker are left Nothing here, so callers
        ' can receive gaps in this array.
        Dim Searchcriteria() As Framework.Lookups.Criteria
        Dim searchcrit As Framework.Lookups.CriteriaColumn
        ' Holds a label for the stage just reached, so the error message shows how far the loop
        ' got.
        Dim strok As String
        ' Collects a per-row dump of the inputs, used only in the error message.
        Dim strmsg As String

        strok = "Filter Criteria"
        strmsg = ""
        searchcrit = Nothing

        'Intialise the results array
        ReDim Searchcriteria(DirectCast(pdesc, Array).Length - 1)

        'Loop through each criteria to filter on and then search on
        Try
            strok = "Filter Data"
            For i As Integer = 0 To DirectCast(pdesc, Array).Length - 1
                Dim strsearch As Object
                'If I give the index of the row to get the criteria for, loop through a do one
                strok = "Get Value " & CStr(DirectCast(pdesc, Object())(i))
                ' Cleared each pass so a column found for the previous row cannot leak into this
                ' one.
                searchcrit = Nothing
                'Check if a value is found for type, common ones are first
                If Trim(CStr(DirectCast(pdesc, Object())(i))) = "" Then
                    ' A blank description in any row throws away every row already built, and the
                    ' caller gets Nothing instead of a partial array.
                    Return Nothing
                End If

                ' Descriptions that neither start nor end with "{fld" are resolved by parsing
                ' tokens; the others are matched against the list from GetCriteriaColumns below.
                If Not CStr(DirectCast(pdesc, Object())(i)).EndsWith("{fld") And Mid(CStr(DirectCast(pdesc, Object())(i)), 1, 4) <> "{fld" Then
                    Dim cdFound As Contacts.ContactFieldDescriptor
                    ' CType only succeeds if the parser returns a ContactFieldDescriptor or
                    ' Nothing; any other type throws and lands in the outer Catch.
                    cdFound = CType(ParseForTokens(CStr(DirectCast(pdesc, Object())(i)), "", False, True), Contacts.ContactFieldDescriptor)
                    If Not cdFound Is Nothing Then
                        searchcrit = CurrentFramework.Lookups.GetCriteriaColumn(cdFound)
                    End If
                    If searchcrit Is Nothing Then
                        Dim entityname, descname As String

                        ' Fallback when no descriptor was parsed: the first token is the entity
                        ' and the second the field, looked up by name.
                        entityname = ParseFirstToken(DirectCast(pdesc, Object())(i), "", True, False, False)
                        descname = ParseSecondToken(DirectCast(pdesc, Object())(i), "", True, False, False)

                        strok = "{fld:" & descname & "," & entityname
                        searchcrit = CurrentFramework.Lookups.GetCriteriaColumn(descname, entityname, True)
                    End If
                    strok = "Criteria " & i.ToString & "}"

                    ' Operators 100 and 101 take no user value, so ValueEnum 100 is sent whatever
                    ' psearch holds.
                    If DirectCast(pfnot, Byte())(i) = 100 Or DirectCast(pfnot, Byte())(i) = 101 Then
                        strsearch = CType(100, Lookups.ValueEnum)
                    Else
                        If Len(Trim(CStr(DirectCast(psearch, Object())(i)))) = 0 Then
                            strsearch = CType(100, Lookups.ValueEnum)
                            ' Operators 100 and 101 were handled above, so this always rewrites
                            ' the caller's pfnot array to 101. The Criteria built below then reads
                            ' that 101.
                            If DirectCast(pfnot, Byte())(i) <> 100 Then
                                DirectCast(pfnot, Byte())(i) = 101
                            End If
                        Else
                            ' Only rows resolved through a parsed descriptor get their value
                            ' converted; rows found by name fall to the marker value and are
                            ' skipped.
                            If Not cdFound Is Nothing Then
                                'this is a lookup field. so we will get the value enum 
                                ' ************************************************************************
                                '
                                ' This one proved to be quite an issue copying date from field to field
                                ' choose first option
                                '
                                ' ************************************************************************

                                If cdFound.DataType = CType(0, FieldDataType) Then
                                    ' CBool accepts True/False text and numbers, with non-zero as
                                    ' True; other text such as "yes" throws and ends the whole
                                    ' build in the Catch.
                                    If CBool(DirectCast(psearch, Object())(i)) Then
                                        strsearch = CType(1, Lookups.ValueEnum)
                                    Else
                                        strsearch = CType(2, Lookups.ValueEnum)
                                    End If
                                    ' If psearch is really a typed array such as String() seen
                                    ' through Object(), storing an enum throws
                                    ' ArrayTypeMismatchException, which is ignored here.
                                    Try
                                        'reset to actual value ready for display
                                        DirectCast(psearch, Object())(i) = strsearch
                                    Catch ex As Exception


                                    End Try

                                Else
                                    If TypeOf (DirectCast(psearch, Object())(i)) Is DateTime Or TypeOf (DirectCast(psearch, Object())(i)) Is Date Then
                                        strsearch = CType(DirectCast(psearch, Object())(i), DateTime).ToString()
                                    Else
                                        'this is the most difficult, for text if length = 1(in many ways) then wildcard it
                                        If TypeOf (DirectCast(psearch, Object())(i)) Is String Then
                                            'No Wild card as such in vbdotnet king of pseudo wildcard only if first char = ?
                                            'But we can lop off the last char(s) asin last letter if name is required
                                            If searchcrit.FieldDescriptor.Length > 0 Then
                                                ' Mid cuts the text to the field's length, for
                                                ' example Length 3 and "Jonathan" give "Jon";
                                                ' shorter text passes through whole.
                                                strsearch = Mid(CStr(DirectCast(psearch, Object())(i)), 1, searchcrit.FieldDescriptor.Length)
                                            Else
                                                strsearch = CStr(DirectCast(psearch, Object())(i))
                                            End If

                                        Else
                                            'For Numbers 
                                            If searchcrit.FieldDescriptor.Length > 0 Then
                                                strsearch = Mid(CStr(DirectCast(psearch, Object())(i)), 1, searchcrit.FieldDescriptor.Length)
                                            Else
                                                strsearch = CStr(DirectCast(psearch, Object())(i))
                                            End If

                                        End If
                                    End If
                                End If
                            Else
                                ' Marker value that the check after the If recognises, so no
                                ' Criteria is built for this row.
                                strsearch = "Filter Criteria"
                            End If
                        End If
                    End If
                Else
                    ' A row matches on either the column text or its display name. If nothing
                    ' matches, searchcrit stays Nothing.
                    Dim usercods() As Framework.Lookups.CriteriaColumn = GetCriteriaColumns()
                    For p As Integer = 0 To usercods.Length - 1
                        If GetValueAsString(Trim(usercods(p).ToString)) = GetValueAsString(DirectCast(pdesc, Object())(i)) _
                            Or GetValueAsString(Trim(usercods(p).FieldDescriptor.DisplayName)) = GetValueAsString(DirectCast(pdesc, Object())(i)) Then

                            searchcrit = usercods(p)
                            Exit For
                        End If
                    Next
                    ' Rows on this path keep the search value as plain text with no length cut and
                    ' no type handling.
                    strsearch = CStr(DirectCast(psearch, Object())(i))
                End If

                ' CStr of a ValueEnum gives its number, so only the marker string skips the row.
                If Not CStr(strsearch) = "Filter Criteria" Then
                    Searchcriteria(i) = New Framework.Lookups.Criteria( _
                                           CType(DirectCast(plink, Byte())(i), Framework.Lookups.LogicalOperator), _
                                           DirectCast(pbrack, Byte())(i), _
                                           DirectCast(pbrack2, Byte())(i), _
                                           searchcrit, _
                                           CType(DirectCast(pfnot, Byte())(i), Framework.Lookups.OperatorEnum), _
                                           strsearch)
                End If
            Next

            ' The last row has nothing after it to link to, so its operator is reset to 0. If that
            ' row was skipped (Nothing) or the array is empty, the error is swallowed and no reset
            ' happens.
            Try
                'deal with last link
                Searchcriteria(Searchcriteria.Length - 1).LogicalOperator = CType(0, Framework.Lookups.LogicalOperator)
            Catch
            End Try
            Return Searchcriteria
        Catch ex As Exception
            ' An array shorter than pdesc ends the list at the rows it has.
            Try
                ' Any failure while dumping rows, such as an index past a shorter array, just ends
                ' the dump at the rows already added.
                For i As Integer = 0 To Searchcriteria.Length - 1
                    strmsg = CStr(strmsg & "  {Search Crit: " & i.ToString & "    {Link Operator " & DirectCast(plink, Framework.Lookups.LogicalOperator())(i).ToString & "}  {Bracket1 " _
                        & CStr(DirectCast(pbrack, Byte())(i)) & "}  {Bracket2 " _
                        & CStr(DirectCast(pbrack2, Byte())(i)) & "} {" _
                        & DirectCast(DirectCast(pdesc, Object())(i), String) & "," & DirectCast(pfnot, Framework.Lookups.OperatorEnum())(i).ToString & "," & DirectCast(psearch, Object())(i) & "}" & vbCrLf)
                Next
            Catch
            End Try

            ' If the message box itself cannot be shown, the original exception is rethrown rather
            ' than the display error.
            Try
                MsgBox("Strange error: " & ex.Message & " Error - " & strok & vbCrLf & strmsg & vbCrLf & "Array Length " & Searchcriteria.Length & vbCrLf & ex.StackTrace)
            Catch ex2 As Exception
                Throw ex
            End Try

            ' After the message is shown, callers receive Nothing exactly as for a blank
            ' description.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the Contact columns whose text ends with "(Departed)" or "(  All )", in descriptor
    ''' order; the result is empty when none match.
    ''' </summary>
    Public Function GetCriteriaColumns() As Framework.Lookups.CriteriaColumn()
        Dim usercods() As Framework.Lookups.CriteriaColumn
        Dim tblcolheads1 As Framework.MetaData.Entity
        Dim myentityinfo As List(Of Framework.Lookups.CriteriaColumn)

        ' Looks up the Contact entity by its singular name; its field descriptors are the source
        ' list that gets filtered.
        tblcolheads1 = CType(EntityConfigurations.GetByNameSingular("Contact"), Framework.MetaData.Entity)
        'Load the info held in the selected table columns to the array

        usercods = GetEntityFieldDescriptors(CurrentFramework, tblcolheads1)

        myentityinfo = New List(Of Framework.Lookups.CriteriaColumn)

        For i As Integer = 0 To usercods.Length - 1
            If usercods(i).ToString.EndsWith("(Departed)") Or usercods(i).ToString.EndsWith("(  All )") Then
                myentityinfo.Add(usercods(i))
            End If
        Next
        Return myentityinfo.ToArray
    End Function

    ''' <summary>
    ''' Copies every element of the array into an ArrayList and hands it with the three trim flags
    ''' to ExtractFilterCriteria, returning that result. The CType needs an array with
    ''' reference-type elements, or it throws InvalidCastException.
    ''' </summary>
    Friend Function ToArrayList(ByVal pCritAndSort As Object, ByVal trimsrch As Boolean, ByVal trimtd As Boolean, ByVal trimcdl As Boolean) As Object
        'extract filtercriteria from the combined filter criteria/ entity sortcriteria Array
        Dim myArraylist As ArrayList
        myArraylist = New ArrayList
        For i As Integer = 0 To (DirectCast(pCritAndSort, Array).Length - 1)
            myArraylist.Add(CType(pCritAndSort, Object())(i))
        Next
        Return ExtractFilterCriteria(myArraylist, trimsrch, trimtd, trimcdl)
    End Function

    ''' <summary>
    ''' Builds criteria from the same parallel arrays as BuildCriteria and returns the sorted
    ''' GroupLookup result. Unlike BuildCriteria it builds every row, never resets the last link and
    ''' does not catch errors.
    ''' </summary>
    Public Function BuildGroupList( _
                 ByVal pdesc As Object, ByVal psearch As Object, _
                 ByVal plink As Object, ByVal pfnot As Object, ByVal pbrack As Object, _
                            ByVal pbrack2 As Object, _
                            Optional ByVal psort As Act.Shared.Collections.SortCriteria() = Nothing) As Groups.GroupList
        Dim Groups As Framework.Lookups.GroupLookup
        Dim Searchcriteria() As Framework.Lookups.Criteria
        Dim searchcrit As Framework.Lookups.CriteriaColumn
        Dim strgroup, strfieldnamedisp As String

        'Intialise the results array
        ReDim Searchcriteria(DirectCast(pdesc, Array).Length - 1)

        'Loop through each criteria to filter on and then search on

        For i As Integer = 0 To DirectCast(pdesc, Array).Length - 1
            'If I give the index of the row to get the criteria for, loop through a do one

            Dim intmaxlen As Integer
            ' The first token is the field display name and the second is the group, and they are
            ' passed to GetCriteriaColumn in reverse order.
            strfieldnamedisp = ParseFirstToken(DirectCast(pdesc, Object())(i), "", False, False, False)
            strgroup = ParseSecondToken(DirectCast(pdesc, Object())(i), "", False, False, False)
            ' A column that is not found is still passed on; the length read below tolerates it.
            searchcrit = CurrentFramework.Lookups.GetCriteriaColumn(strgroup, strfieldnamedisp, True)

            'Check if a value is found for type, common ones are first
            If Not CStr(DirectCast(psearch, Object())(i)) = "" Then
                ' -1 means no usable length was found, and the value is then passed unchanged.
                intmaxlen = -1
                ' A Nothing column makes the property read throw; the empty Catch leaves intmaxlen
                ' at -1. A Length of 0 also keeps -1.
                Try
                    'will ger an error but code desc length will be -1 if not available
                    If searchcrit.FieldDescriptor.Length > 0 Then
                        intmaxlen = searchcrit.FieldDescriptor.Length
                    End If
                Catch
                End Try

                If intmaxlen <= -1 Then
                    Searchcriteria(i) = New Framework.Lookups.Criteria( _
                                    CType(DirectCast(plink, Byte())(i), Framework.Lookups.LogicalOperator), _
                                    DirectCast(pbrack, Byte())(i), _
                                    DirectCast(pbrack2, Byte())(i), _
                                    searchcrit, _
                                    CType(DirectCast(pfnot, Byte())(i), Framework.Lookups.OperatorEnum), _
                                    DirectCast(psearch, Object())(i))
                Else
                    ' With a known length the value is cut to it, for example Length 5 and
                    ' "Smithson" give "Smith".
                    Searchcriteria(i) = New Framework.Lookups.Criteria( _
                                    CType(DirectCast(plink, Byte())(i), Framework.Lookups.LogicalOperator), _
                                    DirectCast(pbrack, Byte())(i), _
                                    DirectCast(pbrack2, Byte())(i), _
                                    searchcrit, _
                                    CType(DirectCast(pfnot, Byte())(i), Framework.Lookups.OperatorEnum), _
                                    Mid(CStr(DirectCast(psearch, Object())(i)), 1, intmaxlen))
                End If
            Else
                ' CStr of Nothing is "", so a missing value also counts as blank. A blank row
                ' always ends up with operator 100 or 101 and ValueEnum 100, whatever other
                ' operator was chosen.
                If DirectCast(pfnot, Byte())(i) = 100 Then
                    Searchcriteria(i) = New Framework.Lookups.Criteria( _
                                    CType(DirectCast(plink, Byte())(i), Framework.Lookups.LogicalOperator), _
                                    DirectCast(pbrack, Byte())(i), _
                                    DirectCast(pbrack2, Byte())(i), _
                                    searchcrit, _
                                    CType(100, Framework.Lookups.OperatorEnum), _
                                    CType(100, Framework.Lookups.ValueEnum))
                Else
                    Searchcriteria(i) = New Framework.Lookups.Criteria( _
                                    CType(DirectCast(plink, Byte())(i), Framework.Lookups.LogicalOperator), _
                                    DirectCast(pbrack, Byte())(i), _
                                    DirectCast(pbrack2, Byte())(i), _
                                    searchcrit, _
                                    CType(101, Framework.Lookups.OperatorEnum), _
                                    CType(100, Framework.Lookups.ValueEnum))
                End If
            End If

        Next


        ' Runs the lookup over all rows in array order, with links and brackets taken from the
        ' input bytes.
        Groups = New Framework.Lookups.GroupLookup(CurrentFramework, Searchcriteria)

        ' Both branches pass psort's value on to SortBy, Nothing included.
        If Not psort Is Nothing Then
            BuildGroupList = Groups.SortBy(psort)
        Else
            BuildGroupList = Groups.SortBy(Nothing)
        End If
    End Function


End Module
End Namespace
