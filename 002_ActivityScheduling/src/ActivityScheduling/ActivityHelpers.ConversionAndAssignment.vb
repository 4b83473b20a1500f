' Converts raw values into the form a database field expects, and assigns a record manager to an
' entity, choosing the behaviour from runtime type information. ConvertFieldValue reads the
' descriptor's FieldDataType late-bound, first screens out empty input, then picks a conversion
' for each data type. Failures give Nothing, except the type-0 path, which gives False.
' ApplyRecordManager dispatches on the entity's class name and passes the user, or a key from
' GetManagerKey, to the matching setter. Both compare against texts from GetText, so those texts
' must match the framework's table, column and class names.
Namespace ActivityScheduling

    Partial Module ActivityHelpers

        ''' <summary>
        ''' o is used late-bound and must expose FieldDataType; s may be any value. The result is
        ''' boxed as Object, so callers get a String, Decimal, Date, Boolean, Integer,
        ''' OpportunityStatus or Nothing depending on the field type.
        ''' </summary>
        Function ConvertFieldValue(ByVal o As Object, ByVal s As Object) As Object

            Try

                ' Any exception raised by the screening checks below is swallowed, and conversion
                ' continues with the Select Case.
                Try

                    If o.FieldDataType <> CType(0, Act.Framework.Database.FieldDataType) _
                    And o.FieldDataType <> CType(10, Act.Framework.Database.FieldDataType) _
                    And o.FieldDataType <> CType(12, Act.Framework.Database.FieldDataType) _
                    And o.FieldDataType <> CType(13, Act.Framework.Database.FieldDataType) Then
                        ' For these field types, Nothing, DBNull and an empty string all mean no
                        ' value, so they return Nothing before any conversion is tried.
                        If s Is Nothing Then Return Nothing
                        If TypeOf s Is DBNull Then Return Nothing
                        If TypeOf s Is String And s = "" Then Return Nothing
                        If TypeOf s Is String And s = String.Empty Then Return Nothing

                    ElseIf o.FieldDataType = CType(10, Act.Framework.Database.FieldDataType) _
                    Or o.FieldDataType = CType(12, Act.Framework.Database.FieldDataType) _
                    Or o.FieldDataType = CType(13, Act.Framework.Database.FieldDataType) Then

                        If s Is Nothing Then Return Nothing
                        Try
                            ' This is only a parse check. DBNull, empty or unparsable input
                            ' throws, and the field is cleared by returning Nothing.
                            Dim checkedDate As Date = CDate(s)

                        Catch e As Exception
                            Return Nothing

                        End Try

                    ElseIf o.FieldDataType = CType(0, Act.Framework.Database.FieldDataType) Then

                        Try
                            ' This path always returns here: the converted flag, or False when the
                            ' conversion fails.
                            Return Convert.ToBoolean(s)

                        Catch ex8 As Exception
                            Return False

                        End Try

                    ElseIf CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).TableName = GetText(20484) _
                    And CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).ColumnName = GetText(20506) Then
                        If Convert.ToString(s).Equals(GetText(4188)) Then
                            Return Act.Framework.Opportunities.OpportunityStatus.Open
                        End If
                        If Convert.ToString(s).Equals(GetText(20540)) Then
                            Return Act.Framework.Opportunities.OpportunityStatus.ClosedWon
                        End If
                        If Convert.ToString(s).Equals(GetText(20550)) Then
                            Return Act.Framework.Opportunities.OpportunityStatus.ClosedLost
                        End If
                        If Convert.ToString(s).Equals(GetText(20562)) Then
                            Return Act.Framework.Opportunities.OpportunityStatus.Inactive
                        End If

                    Else

                        If s Is Nothing Then Return Nothing
                        If TypeOf s Is DBNull Then Return Nothing
                        If TypeOf s Is String And s = "" Then Return Nothing
                        If TypeOf s Is String And s = String.Empty Then Return Nothing

                    End If

                Catch ex0 As Exception
                End Try

                ' Each case converts s to the field's type. Conversions not wrapped in their own
                ' Try, such as CDec or CDate on text that is not a number or date, fall to the
                ' outer Catch and give Nothing.
                Select Case o.FieldDataType

                    Case CType(13, Act.Framework.Database.FieldDataType)

                        Try

                            Dim d As Date = CDate(s)

                            ' These two cases count as empty dates. For example, day 1, month 1,
                            ' year 1900 returns Nothing, and so does any date in year 2201.
                            If (d.Day = 1 And d.Month = 1 And d.Year = 1900) Or d.Year > 2200 Then Return Nothing
                            Return CDate(s)

                        Catch ex4 As Exception

                            Return Nothing

                        End Try

                    Case CType(1, Act.Framework.Database.FieldDataType)

                        Try

                            ' Every branch of this case ends in Convert.ToString(s), whichever
                            ' table and column match.
                            If CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).ColumnName = GetText(20582) _
                            And CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).TableName = GetText(18122) Then

                                Return Convert.ToString(s)

                            ElseIf CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).ColumnName = GetText(20582) _
                            And CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).TableName = GetText(18204) Then

                            End If

                            Return Convert.ToString(s)

                        Catch ex1 As Exception
                            Return Convert.ToString(s)
                        End Try

                    Case CType(8, Act.Framework.Database.FieldDataType)

                        Return CDec(s)

                    Case CType(10, Act.Framework.Database.FieldDataType)

                        Try
                            Dim d As Date = CDate(s)

                            ' This applies the same empty-date limits as the case for type 13.
                            If (d.Day = 1 And d.Month = 1 And d.Year = 1900) Or d.Year > 2200 Then Return Nothing
                            Return CDate(s)

                        Catch ex4 As Exception

                            Return Nothing

                        End Try

                    Case CType(12, Act.Framework.Database.FieldDataType)

                        Try
                            Dim d As Date = CDate(s)

                            ' This applies the same empty-date limits again, for type 12.
                            If (d.Day = 1 And d.Month = 1 And d.Year = 1900) Or d.Year > 2200 Then Return Nothing
                            Return CDate(s)

                        Catch ex4 As Exception

                            Return Nothing

                        End Try

                    Case CType(9, Act.Framework.Database.FieldDataType)

                        Return CDec(s)

                    Case CType(16, Act.Framework.Database.FieldDataType)

                        Return Convert.ToString(s)

                    Case CType(2, Act.Framework.Database.FieldDataType)

                        Return Convert.ToString(s)

                    Case CType(3, Act.Framework.Database.FieldDataType)

                        Return Convert.ToString(s)

                    Case CType(5, Act.Framework.Database.FieldDataType)

                        Return Convert.ToString(s)

                    Case CType(7, Act.Framework.Database.FieldDataType)

                        Try

                            ' On the column whose table and column names come from GetText, text
                            ' is mapped to an OpportunityStatus value. Text that matches none of
                            ' the four entries leaves the Select and reaches the final Return
                            ' Nothing.
                            If CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).TableName = GetText(20484) _
                            And CType(o, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).ColumnName = GetText(20506) Then

                                If Convert.ToString(s).Equals(GetText(4188)) Then
                                    Return Act.Framework.Opportunities.OpportunityStatus.Open

                                ElseIf Convert.ToString(s).Equals(GetText(20540)) Then
                                    Return Act.Framework.Opportunities.OpportunityStatus.ClosedWon

                                ElseIf Convert.ToString(s).Equals(GetText(20550)) Then
                                    Return Act.Framework.Opportunities.OpportunityStatus.ClosedLost

                                ElseIf Convert.ToString(s).Equals(GetText(20562)) Then
                                    Return Act.Framework.Opportunities.OpportunityStatus.Inactive

                                End If

                            Else

                                ' Any other type-7 field is converted to an Integer.
                                Return CInt(s)
                            End If

                        Catch ex As Exception
                            ' A failed CInt inside the Try is retried here. If it throws again,
                            ' the outer Catch returns Nothing.
                            Return CInt(s)
                        End Try

                    Case CType(17, Act.Framework.Database.FieldDataType)

                        Return Convert.ToString(s)

                    Case CType(11, Act.Framework.Database.FieldDataType)

                        ' Unlike the other date cases, this one applies no empty-date limits.
                        ' Unparsable input gives Nothing through the outer Catch.
                        Return CDate(s)

                    Case CType(4, Act.Framework.Database.FieldDataType)

                        Return Convert.ToString(s)

                    Case CType(6, Act.Framework.Database.FieldDataType)

                        Return Convert.ToString(s)

                    Case CType(0, Act.Framework.Database.FieldDataType)

                        Return Convert.ToBoolean(s)

                    Case Else

                        ' Unlisted field types fall back to their string form.
                        Return Convert.ToString(s)

                End Select

            Catch ex As Exception
                Return Nothing
            End Try

            ' This is reached only when a status-column value matches none of the mapped texts.
            Return Nothing
        End Function

        ''' <summary>
        ''' The target type is chosen by the lowercased, trimmed class name of entity. A type that
        ''' matches no case is left unchanged.
        ''' </summary>
        Sub ApplyRecordManager(ByRef entity As Object, ByVal user As Object)

            ' For the cases to match, the texts from GetText must already be in lowercase with no
            ' surrounding spaces.
            Dim typeName As String = Trim(LCase(entity.GetType.Name))
            ' Throws before any change is made if user is not a User.
            Dim u As Act.Framework.Users.User = CType(user, Act.Framework.Users.User)

            Select Case typeName

                Case GetText(1376)
                    SetRecordManager(CType(entity, Act.Framework.Contacts.Contact), u)

                Case GetText(9798)
                    SetRecordManager(CType(entity, Act.Framework.Companies.Company), u)

                Case GetText(9816)
                    SetRecordManager(CType(entity, Act.Framework.Groups.Group), u)

                Case GetText(16272) 'note
                    ' Notes and histories receive the key returned by GetManagerKey, while
                    ' contacts, companies and groups receive the User object itself.
                    SetNoteManager(CType(entity, Act.Framework.Notes.Note), GetManagerKey(u))

                Case GetText(16254)
                    SetHistoryManager(CType(entity, Act.Framework.Histories.History), GetManagerKey(u))

                Case GetText(10290)
                    Dim opportunity As Act.Framework.Opportunities.Opportunity = CType(entity, Act.Framework.Opportunities.Opportunity)

                    Try
                        ' The method is invoked by name with the user and today's date, with no
                        ' time part. Any exception moves on to the single-argument method below.
                        CallByName(opportunity, GetText(6170), CallType.Method, u, Now.Date)
                    Catch ex2 As Exception
                        Try
                            ' If this fallback also throws, the error is swallowed and the
                            ' opportunity is left unchanged.
                            CallByName(opportunity, GetText(20644), CallType.Method, u)
                        Catch ex22 As Exception
                        End Try
                    End Try

            End Select
        End Sub

    End Module

End Namespace
