' Queries activities and opportunities through the framework's managers for the current framework.
' GetActivitiesInDateRange turns optional parallel field/value arrays into in-filters and always
' adds one fixed filter on field 40. It fetches activities sorted ascending on field 46 over a
' window padded by two days on each side. It then keeps those whose combined date-and-time span
' overlaps the requested range and returns them as a sorted ActivityList, or Nothing if anything
' throws. FindMatchingOpportunities loads every opportunity and drops each one for which any
' name/value comparison evaluates true.
Imports Act.Framework.Activities
Imports Act.Framework.Opportunities

Namespace ActivityScheduling
    Partial Friend Module AccessorSynchronizer

        ''' <summary>
        ''' fields and values are read as parallel arrays: values(i) is cast to an Array holding the
        ''' accepted values for fields(i).
        ''' </summary>
        Public Function GetActivitiesInDateRange(ByVal startDate As DateTime, ByVal endDate As DateTime, _
                                                 Optional ByVal fields() As ActivityField = Nothing, _
                                                 Optional ByVal values() As Object = Nothing) As ActivityList
            Dim result As ActivityList
            Dim index As Integer
            Dim foundActivities As ActivityList
            Dim fieldItem As ActivityField
            Dim currentActivity As Activity
            Dim sortField As ActivityFieldDescriptor
            Dim sortCriteria As ActivitySortCriteria
            Dim inRange() As Activity
            Dim inRangeCount As Integer
            Dim collected() As Activity
            Dim lastField As ActivityFieldDescriptor
            Dim defaultField As ActivityFieldDescriptor
            Dim startText As String
            Dim endText As String
            Dim activityStart As DateTime
            Dim activityEnd As DateTime
            Dim previous() As Activity
            Try
                Dim descriptors() As ActivityFieldDescriptor = Nothing
                Dim filters() As ActivityInFilterCriteria = Nothing

                ' With no fields given, the fixed field-40 filter accepting bytes 0 and 1 is the
                ' only filter.
                If fields Is Nothing Then
                    filters = New ActivityInFilterCriteria(0) {}
                    defaultField = New ActivityFieldDescriptor(CType(40, ActivityField))
                    filters(0) = New ActivityInFilterCriteria(defaultField, New Byte() {0, 1})
                Else
                    descriptors = New ActivityFieldDescriptor(fields.Length - 1) {}
                    For Each fieldItem In fields
                        descriptors(index) = New ActivityFieldDescriptor(fieldItem)
                        index += 1
                    Next
                    ' The filter array has one more slot than there are descriptors. With 2 fields
                    ' it has 3 slots, the loop fills 0 and 1, and index finishes at 2, where the
                    ' fixed filter is stored below.
                    filters = New ActivityInFilterCriteria(descriptors.Length) {}
                    For index = 0 To filters.Length - 2
                        filters(index) = New ActivityInFilterCriteria(descriptors(index), CType(values(index), Array))
                    Next
                    lastField = New ActivityFieldDescriptor(CType(40, ActivityField))
                    filters(index) = New ActivityInFilterCriteria(lastField, New Byte() {0, 1})
                End If

                sortField = New ActivityFieldDescriptor(CType(46, ActivityField))
                sortCriteria = New ActivitySortCriteria(sortField, System.ComponentModel.ListSortDirection.Ascending)

                ' The fetch window is two days wider on each side than requested, and the exact
                ' overlap test further down trims the extra activities.
                foundActivities = GetActivities(GetActivityManager(CurrentFramework), sortCriteria, filters, _
                                        startDate.AddDays(-2), endDate.AddDays(2))

                ' inRange is sized for every fetched activity, so slots past inRangeCount stay
                ' Nothing and are skipped when collecting.
                inRange = New Activity(GetListCount(foundActivities) - 1) {}
                For index = 0 To GetListCount(foundActivities) - 1
                    ' Unless the start-time text compares equal to resource string 11968, the
                    ' activity's own start and end time texts are used. Otherwise both take
                    ' resource string 11980.
                    If CompareText(ToText(GetStartTimeText(GetListItem(foundActivities, index))), GetString(11968), False) <> 0 Then
                        startText = GetStartTimeText(GetListItem(foundActivities, index))
                        endText = GetEndTimeText(GetListItem(foundActivities, index))
                    Else
                        startText = GetString(11980)
                        endText = GetString(11980)
                    End If

                    ' The start date is formatted with resource 12006, joined to the time text
                    ' with resource 3904, and parsed back, so the compared value carries the time
                    ' of day.
                    activityStart = ToDateValue(ConcatText(FormatValue(GetStartTime(GetListItem(foundActivities, index)), GetString(12006)), GetString(3904), startText))
                    activityEnd = ToDateValue(ConcatText(FormatValue(GetEndTime(GetListItem(foundActivities, index)), GetString(12006)), GetString(3904), endText))

                    ' The overlap test is inclusive at both ends: an activity ending exactly at
                    ' startDate's ticks, or starting exactly at endDate's ticks, is kept.
                    If activityEnd.Ticks >= startDate.Ticks AndAlso activityStart.Ticks <= endDate.Ticks Then
                        inRange(inRangeCount) = CType(GetListItem(foundActivities, index), Activity)
                        inRangeCount += 1
                    End If
                Next

                ' A lone Nothing slot marks the empty state; the first activity replaces it. If
                ' none comes, that slot is left out and the list is empty.
                collected = New Activity(0) {}
                collected(0) = Nothing

                If inRange Is Nothing Then
                    Return Nothing
                End If

                For Each currentActivity In inRange
                    If currentActivity IsNot Nothing Then
                        ' The placeholder slot is overwritten first, and each later activity grows
                        ' the array by one and copies the earlier entries in order.
                        If collected.Length = 1 And collected(0) Is Nothing Then
                            collected(0) = currentActivity
                        Else
                            previous = collected
                            collected = New Activity(previous.Length) {}
                            For index = 0 To previous.Length - 1
                                collected(index) = previous(index)
                            Next
                            collected(index) = currentActivity
                        End If
                    End If
                Next

                ' If nothing was collected, an empty array is passed so the list is empty rather
                ' than holding a Nothing entry. The list keeps the same ascending field-46 sort.
                result = New ActivityList(If(collected(0) Is Nothing, New Activity() {}, collected), sortField, System.ComponentModel.ListSortDirection.Ascending)
            Catch ex As Exception
                ' Any exception, including one while building filters from fields and values,
                ' makes the function return Nothing instead of throwing.
                result = Nothing
            End Try
            Return result
        End Function

        ''' <summary>
        ''' fieldNames and fieldValues are cast to parallel Object arrays. They are only consulted
        ''' when both are non-Nothing; otherwise every opportunity is returned.
        ''' </summary>
        Public Function FindMatchingOpportunities(ByVal fieldNames As Object, ByVal fieldValues As Object) As Opportunity()
            Dim matchingList As System.Collections.ArrayList
            Dim opportunities As OpportunityList
            Dim currentOpportunity As Opportunity
            Dim isMatch As Boolean
            Dim index As Integer
            Dim result() As Opportunity

            matchingList = New System.Collections.ArrayList()
            opportunities = GetOpportunities(GetOpportunityManager(CurrentFramework), Nothing)
            isMatch = True

            For Each currentOpportunity In opportunities
                ' isMatch is reset for each opportunity so an earlier exclusion does not carry
                ' over.
                isMatch = True
                If fieldNames IsNot Nothing And fieldValues IsNot Nothing Then
                    For index = 0 To CType(fieldNames, Array).Length - 1
                        ' A single comparison evaluating true excludes the opportunity. The loop
                        ' still runs through the remaining names.
                        If IsTrue(EvaluateComparison(CompareObjects(GetFieldValue(currentOpportunity, CType(fieldNames, Object())(index), False, False, True), _
                                                                     CType(fieldValues, Object())(index), False))) Then
                            isMatch = False
                        End If
                    Next
                End If
                If isMatch Then
                    matchingList.Add(currentOpportunity)
                End If
            Next

            ' With no matches the upper bound is -1, which yields an empty array rather than
            ' Nothing.
            result = New Opportunity(matchingList.Count - 1) {}
            For index = 0 To matchingList.Count - 1
                result(index) = CType(matchingList(index), Opportunity)
            Next
            Return result
        End Function

    End Module
End Namespace
