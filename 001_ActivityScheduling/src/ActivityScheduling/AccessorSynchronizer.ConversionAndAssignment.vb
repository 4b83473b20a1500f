' Converts a raw value into the form a framework field expects, and assigns a user to an entity.
' ConvertToFieldType reads the field descriptor's data type through a late-bound property. It
' first screens out empty, null and unparsable input for that type, then dispatches on the type to
' one of the shared converters ToText, ToAmount, ToNumber or ToFlag, or to date parsing, and any
' failure yields Nothing. AssignUserToEntity picks a setter by the entity's runtime type name,
' writing either a group entity or the user's Guid, with a late-bound route for opportunities.
' Both methods take untyped arguments, so most member access is resolved at run time.
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities
Imports Act.Framework.Opportunities

Namespace ActivityScheduling
Partial Module AccessorSynchronizer

    ''' <summary>
    ''' Returns Nothing for empty input, for unparsable or out-of-range dates and for any thrown
    ''' exception. The e argument must expose the type property, and the status and text checks also
    ''' cast it to MutableEntityFieldDescriptor.
    ''' </summary>
    Public Function ConvertToFieldType(ByVal e, ByVal o) As Object

        Try
            Try

                ' The type property is read again for each comparison. Types other than 0, 10, 12
                ' and 13 treat Nothing, DBNull and an empty string as no value, so an empty input
                ' clears the field instead of reaching a converter.
                If (CallByName(e, GetString(12696), CallType.Get) <> CType(0, FieldDataType) And CallByName(e, GetString(12696), CallType.Get) <> CType(10, FieldDataType) And CallByName(e, GetString(12696), CallType.Get) <> CType(12, FieldDataType) And CallByName(e, GetString(12696), CallType.Get) <> CType(13, FieldDataType)) Then
                    If o Is Nothing Then
                        Return Nothing
                    Else
                        If TypeOf (o) Is DBNull Then
                            Return Nothing
                        Else
                            If TypeOf (o) Is String And o = "" Then
                                Return Nothing
                            Else

                                If TypeOf (o) Is String And o = String.Empty Then
                                    Return Nothing
                                End If
                            End If
                        End If
                    End If

                ElseIf CallByName(e, GetString(12696), CallType.Get) = CType(10, FieldDataType) Or CallByName(e, GetString(12696), CallType.Get) = CType(12, FieldDataType) Or CallByName(e, GetString(12696), CallType.Get) = CType(13, FieldDataType) Then
                    ' For date types, Nothing and values that CDate cannot parse return Nothing
                    ' here. A parsable value falls through to the range check in the Select below.
                    If o Is Nothing Then Return Nothing
                    Try
                        Dim checkedDate As Date = CDate(o)

                    Catch ex As Exception
                        Return Nothing
                    End Try
                ElseIf CallByName(e, GetString(12696), CallType.Get) = CType(0, FieldDataType) Then
                    ' Type 0 always returns here, with ToFlag's result or with False when ToFlag
                    ' throws, so bad input clears the flag rather than failing.
                    Try
                        Return ToFlag(o)
                    Catch ex As Exception
                        Return False
                    End Try
                ElseIf DirectCast(e, MutableEntityFieldDescriptor).Name = GetString(22808) And DirectCast(e, MutableEntityFieldDescriptor).Target = GetString(22830) Then

                    If TextMatches(ToText(o), GetString(6690)) Then
                        Return CType(0, OpportunityStatus)

                    ElseIf TextMatches(ToText(o), GetString(22864)) Then
                        Return CType(1, OpportunityStatus)
                    ElseIf TextMatches(ToText(o), GetString(22874)) Then
                        Return CType(2, OpportunityStatus)
                    ElseIf TextMatches(ToText(o), GetString(22886)) Then
                        Return CType(3, OpportunityStatus)
                    End If

                Else


                    If o Is Nothing Then
                        Return Nothing
                    Else
                        If TypeOf (o) Is DBNull Then
                            Return Nothing
                        Else
                            If TypeOf (o) Is String And o = "" Then
                                Return Nothing
                            Else

                                If TypeOf (o) Is String And o = String.Empty Then
                                    Return Nothing
                                End If
                            End If
                        End If
                    End If

                End If

            Catch ex As Exception

            End Try

            ' Exceptions in the screening block are swallowed, so execution reaches this dispatch
            ' unless a branch above returned. The type is read once more to pick the converter.
            Select Case CallByName(e, GetString(12696), CallType.Get)

                Case CType(13, FieldDataType)

                    Try


                        Dim d As Date = CDate(o)
                        ' And binds tighter than Or, so this rejects exactly day 1 of month 1 of
                        ' 1900, or any year after 2200. A value parsed in year 2201 gives Nothing,
                        ' while any day in year 1901 is returned as a Date.
                        If d.Day = 1 And d.Month = 1 And d.Year = 1900 Or d.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(o)
                        End If




                    Catch ex As Exception
                        Return Nothing
                    End Try


                Case CType(1, FieldDataType)
                    ' ToText is called again if the first attempt throws, and a second failure
                    ' reaches the outer handler and gives Nothing.
                    Try
                        If DirectCast(e, MutableEntityFieldDescriptor).Target = GetString(22906) And DirectCast(e, MutableEntityFieldDescriptor).Name = GetString(20480) Then
                            Return ToText(o)
                        Else
                            Return ToText(o)

                        End If
                    Catch ex As Exception
                        Return ToText(o)
                    End Try


                ' Types 8 and 9 both go through ToAmount.
                Case CType(8, FieldDataType)
                    Return ToAmount(o)
                Case CType(10, FieldDataType)
                    Try
                        Dim d As Date = CDate(o)
                        ' Same sentinel and upper-year rule as type 13.
                        If d.Day = 1 And d.Month = 1 And d.Year = 1900 Or d.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(o)
                        End If
                    Catch ex As Exception

                        Return Nothing
                    End Try


                Case CType(12, FieldDataType)
                    Try
                        Dim d As Date = CDate(o)
                        ' Same sentinel and upper-year rule as types 10 and 13.
                        If d.Day = 1 And d.Month = 1 And d.Year = 1900 Or d.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(o)
                        End If
                    Catch ex As Exception

                        Return Nothing
                    End Try


                Case CType(9, FieldDataType)
                    Return ToAmount(o)
                Case CType(16, FieldDataType)
                    ' Types 16, 2, 3 and 5 are converted with ToText, as are 17, 4, 6 and any
                    ' unlisted type.
                    Return ToText(o)

                Case CType(2, FieldDataType)
                    Return ToText(o)
                Case CType(3, FieldDataType)
                    Return ToText(o)
                Case CType(5, FieldDataType)
                    Return ToText(o)
                Case CType(7, FieldDataType)

                    Try

                        ' For the status field of the matching target, the text is compared with
                        ' four strings in turn and mapped to OpportunityStatus 0 to 3, and the
                        ' first match wins.
                        If DirectCast(e, MutableEntityFieldDescriptor).Name = GetString(22808) And DirectCast(e, MutableEntityFieldDescriptor).Target = GetString(22830) Then
                            If TextMatches(ToText(o), GetString(6690)) Then
                                Return CType(0, OpportunityStatus)

                            ElseIf TextMatches(ToText(o), GetString(22864)) Then
                                Return CType(1, OpportunityStatus)
                            ElseIf TextMatches(ToText(o), GetString(22874)) Then
                                Return CType(2, OpportunityStatus)
                            ElseIf TextMatches(ToText(o), GetString(22886)) Then
                                Return CType(3, OpportunityStatus)
                            End If

                            ' When no string matches, control leaves the Select and the method
                            ' ends at the final Return Nothing.
                            Exit Select
                        Else
                            ' Other fields of this type use ToNumber. If it throws, it is retried
                            ' once, and a second throw reaches the outer handler.
                            Return ToNumber(o)


                        End If
                    Catch ex As Exception
                        Return ToNumber(o)
                    End Try


                Case CType(17, FieldDataType)
                    Return ToText(o)
                Case CType(11, FieldDataType)
                    ' Type 11 parses without the range rule applied to types 10, 12 and 13. A
                    ' failed parse gives Nothing through the outer handler.
                    Return CDate(o)
                Case CType(4, FieldDataType)
                    Return ToText(o)
                Case CType(6, FieldDataType)
                    Return ToText(o)
                Case CType(0, FieldDataType)
                    Return ToFlag(o)
                Case Else
                    Return ToText(o)
            End Select

        Catch ex As Exception
            ' Any exception not caught inside a case, including a second failure of a retried
            ' converter, becomes Nothing.
            Return Nothing
        End Try


        Return Nothing
    End Function
    ''' <summary>
    ''' Only runtime type names that match a Case exactly are handled. Any other entity is left
    ''' unchanged. DirectCast throws if user is not a User.
    ''' </summary>
    Public Sub AssignUserToEntity(ByRef entity, ByVal user)


        ' The match uses the short runtime type name, so a subclass with a different name falls
        ' through with nothing assigned.
        Dim typeName As String = entity.GetType.Name
        Dim assignee = DirectCast(user, Act.Framework.Users.User)

        Select Case typeName


            Case "Contact"

                ' Contacts, companies and groups take the user object itself as their GroupEntity.
                Dim record = DirectCast(entity, Act.Framework.Contacts.Contact)
                record.GroupEntity = assignee
                Return

            Case "Company"
                Dim record = DirectCast(entity, Act.Framework.Companies.Company)
                record.GroupEntity = assignee

                Return

            Case "Group"

                Dim record = DirectCast(entity, Act.Framework.Groups.Group)
                record.GroupEntity = assignee
                Return


            Case "Note"

                ' Notes and histories store only the user's Guid, in AssignedFromGuid.
                Dim record = DirectCast(entity, Act.Framework.Notes.Note)
                record.AssignedFromGuid = assignee.Guid
                Return

            Case "History"

                Dim record = DirectCast(entity, Act.Framework.Histories.History)
                record.AssignedFromGuid = assignee.Guid
                Return

            Case "Opportunity"

                ' Declared As Object, so UpdateContactGuid is bound at run time.
                Dim opportunity As Object = DirectCast(entity, Act.Framework.Opportunities.Opportunity)

                Try
                    ' The primary call passes the user together with the result of
                    ' GetAssignmentValue.
                    opportunity.UpdateContactGuid(assignee, GetAssignmentValue())
                Catch ex As Exception
                    ' If that throws, a method named by GetString(22968) is invoked late-bound
                    ' with the user alone. A failure there is swallowed, so the sub returns
                    ' without signalling an error.
                    Try
                        CallByName(opportunity, GetString(22968), CallType.Method, assignee)
                    Catch ex2 As Exception

                    End Try
                End Try


        End Select

    End Sub


End Module
End Namespace
