Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.Opportunities
Imports System.ComponentModel


Namespace ActivityScheduling
Partial Module ActivityHelpers

	''' <summary>
	''' Returns the List of Activitites specified by the
	''' System.DateTime arguments.
	''' </summary>
	''' <param name="startDate">The start of the time range</param>
	''' <param name="endDate">The end of the time range</param>
	Public Function GetActivitiesBetween(ByVal startDate As Date, ByVal endDate As Date, Optional ByVal fields As ActivityField() = Nothing, Optional ByVal values As Object() = Nothing) As ActivityList
		Try
			Dim descriptors As ActivityFieldDescriptor() = Nothing
			Dim criteria As ActivityInFilterCriteria() = Nothing
			Dim index As Integer

			If fields Is Nothing Then
				ReDim criteria(0)
				Dim linkDescriptor As New ActivityFieldDescriptor(ActivityField.LinkActivityId)
				criteria(0) = New ActivityInFilterCriteria(linkDescriptor, New Byte() {0, 1})
			Else
				ReDim descriptors(fields.Length - 1)
				For Each field As ActivityField In fields
					descriptors(index) = New ActivityFieldDescriptor(field)
					index += 1
				Next

				' One slot more than the field count, so the link filter always goes last. values
				' must hold at least as many entries as fields, each castable to Array.
				ReDim criteria(descriptors.Length)
				For index = 0 To criteria.Length - 2
					criteria(index) = New ActivityInFilterCriteria(descriptors(index), CType(values(index), Array))
				Next

				Dim linkFieldDescriptor As New ActivityFieldDescriptor(ActivityField.LinkActivityId)
				' After the loop, index equals criteria.Length - 1. For example, with 2 fields
				' criteria has 3 slots, the loop fills 0 and 1, and this fills 2.
				criteria(index) = New ActivityInFilterCriteria(linkFieldDescriptor, New Byte() {0, 1})
			End If

			'Sort By Due Date, Ascending
			Dim sortDescriptor As ActivityFieldDescriptor = New ActivityFieldDescriptor(ActivityField.DueDate)
			Dim sortCriteria As ActivitySortCriteria = New ActivitySortCriteria(sortDescriptor, ListSortDirection.Ascending)

			'Limit Date Range
			'Add 2 days to either side to compensate for 
			'time zone differences
			Dim activities As ActivityList = CType(CurrentFramework.Activities.GetActivities(sortCriteria, criteria, startDate.AddDays(-2), endDate.AddDays(2)), ActivityList)

			Dim found As Activity()
			' Sized to the fetched count. Unused trailing slots stay Nothing and are skipped
			' below.
			ReDim found(activities.Count - 1)
			Dim foundCount As Integer
			Dim startText As String
			Dim endText As String
			Dim activityStart As Date
			Dim activityEnd As Date
			For index = 0 To activities.Count - 1
				'Get Its Time
				If CStr(activities(index).StartTime) <> "" Then
					startText = CStr(activities(index).StartTime)
					endText = CStr(activities(index).EndTime)
				Else
					startText = ""
					endText = ""
				End If

				activityStart = CDate(Format(activities(index).StartDate, "") & "" & startText)
				activityEnd = CDate(Format(activities(index).EndDate, "") & "" & endText)

				'Filter out by exact time
				If activityEnd.Ticks < startDate.Ticks Then
					Continue For
				End If
				If activityStart.Ticks > endDate.Ticks Then
					Continue For
				End If

				'Put it in the array
				found(foundCount) = CType(activities(index), Activity)
				foundCount = foundCount + 1
			Next

			'Create Array with no members
			Dim result As Activity()
			ReDim result(0)
			result(0) = Nothing

			If Not found Is Nothing Then
				For Each item As Activity In found
					If item Is Nothing Then
						Continue For
					End If

					' result starts as one Nothing slot that the first item replaces. If nothing
					' passes, that slot is left out and the list is empty.
					If result.Length = 1 And result(0) Is Nothing Then
						result(0) = item
					Else
						Dim previous As Activity() = result
						ReDim result(previous.Length)
						For index = 0 To previous.Length - 1
							result(index) = previous(index)
						Next
						' After the copy loop, index equals previous.Length, the new last slot.
						result(index) = item
					End If
				Next

				Return New ActivityList(If(result(0) Is Nothing, New Activity() {}, result), sortDescriptor, ListSortDirection.Ascending)
			End If

		Catch ex As Exception
			' Any failure returns Nothing, so callers must check for it.
			Return Nothing
		End Try

		Return Nothing

	End Function

	''' <summary>
	''' Returns the Opportunities whose field values equal the given values.
	''' </summary>
	Public Function CollectMatchingOpportunities(ByVal fieldNames As Object, ByVal fieldValues As Object) As Opportunity()

		'Prepare an ArrayList
		Dim matches As ArrayList = New ArrayList
		' Loads every opportunity and filters in memory.
		Dim opportunities As OpportunityList = CType(CurrentFramework.Opportunities.GetOpportunities(Nothing), OpportunityList)

		Dim isMatch As Boolean = True
		Dim index As Integer

		For Each entry As Opportunity In opportunities
			isMatch = True

			' If either argument is Nothing, every opportunity matches.
			If fieldNames IsNot Nothing And fieldValues IsNot Nothing Then
				For index = 0 To CType(fieldNames, Array).Length - 1
					If Not (GetFieldValue(entry, CType(fieldNames, Object())(index), False, False, True) = CType(fieldValues, Object())(index)) Then
						isMatch = False
					End If
				Next
			End If

			If isMatch Then
				matches.Add(entry)
			End If
		Next

		Dim result() As Opportunity
		' With no matches this gives an empty array.
		ReDim result(matches.Count - 1)

		For index = 0 To matches.Count - 1
			result(index) = CType(matches(index), Opportunity)
		Next

		Return result

	End Function

End Module
End Namespace
