' Records finished work as history entries and books future activities in the host framework's
' activity calendar, optionally on behalf of a named user. The history method attaches a template
' file, fills in default contacts and links groups, companies and opportunities before saving. It
' returns the new history's ID, or on failure the progress text it has built. Both scheduling
' methods share one user list, loaded on first use and cached in a module field. They pick a
' delegated or ordinary template from the matched user and set its fields, then save it.
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Histories
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users

Namespace ActivityScheduling
	Partial Friend Module AccessorSynchronizer

		''' <summary>
		''' Holds the result of GetAllUsers after the first scheduling call and is reused by both
		''' scheduling methods for the module's lifetime, so users added later are not seen.
		''' </summary>
		Private _cachedDelegates As Object

		''' <summary>
		''' Returns a single string whose meaning depends on the outcome: the saved history's Guid
		''' in text form on success, or the accumulated report plus the error chain on any
		''' exception. Callers must tell the two apart themselves.
		''' </summary>
		Public Function CreateHistoryRecord(contacts As Object, templateFilePath As Object, historyDate As Date, regarding As Object, details As Object, historyTypeKey As Object, groups As Object, companies As Object, opportunities As Object, durationSeconds As Integer) As String
			Dim returnString As String
			Dim displayName As String
			Dim templateAttachment As Attachment
			Dim newHistory As History
			Dim historyId As Guid
			' The report grows step by step, so on failure it shows how far the method got before
			' the exception.
			Dim report As String = GetText(4616) & templateFilePath & GetText(4634)
			Try
				' A null history type is not rejected here; it is only noted in the report and
				' passed on to CreateHistory as is.
				Dim actType As HistoryType = GetHistoryType(GetHistoryManager(CurrentFramework), historyTypeKey)

				If (Not actType Is Nothing) Then
					report = report & GetText(4686) & GetHistoryTypeName(actType) & GetText(4634)
				Else
					report = report & GetText(4642)
				End If

				' set the template file as an attachment of the history
				displayName = GetFileName(templateFilePath)
				report = report & GetText(4710) & displayName & GetText(4634)
				' The template file becomes the history's attachment under its bare file name; its
				' length is read from disk for the report, so a missing file throws and ends in
				' the catch block.
				templateAttachment = CreateAttachment(GetSupplementalFileManager(CurrentFramework), CType(2, AttachmentMate), templateFilePath, displayName, False)
				report = report & GetText(4742) & FormatText(GetAttachmentName(templateAttachment)) & GetText(4776) & LengthToText(GetFileLength(New System.IO.FileInfo(DirectCast(templateFilePath, String)))) & GetText(4634)

				' A null or empty contact list falls back to a one-element list holding the
				' current user's own contact, so a history always has at least one contact.
				If (contacts Is Nothing) Then
					contacts = GetContactsById(GetContactManager(CurrentFramework), Nothing, New Guid() {GetUserContactId(GetCurrentUser(CurrentFramework))})
				ElseIf (GetCount(contacts) = 0) Then
					contacts = GetContactsById(GetContactManager(CurrentFramework), Nothing, New Guid() {GetUserContactId(GetCurrentUser(CurrentFramework))})
				End If
				report = report & GetText(4832) & ToText(GetCount(contacts)) & GetText(4634)

				' Null regarding and details texts become empty strings before they reach
				' CreateHistory.
				If regarding Is Nothing Then
					regarding = ""
				End If
				If details Is Nothing Then
					details = ""
				End If
				' The history's end time in the next statement is historyDate plus
				' durationSeconds, so a start of 10:00:00 with 90 seconds ends at 10:01:30.
				report = report & GetText(4870) & historyDate.ToString() & GetText(4634)

				' Build history
				newHistory = CreateHistory(GetHistoryManager(CurrentFramework), contacts, New Guid(), actType, False, historyDate, historyDate.AddSeconds(durationSeconds), regarding, details, templateAttachment)
				If (Not groups Is Nothing) Then
					If (GetCount(groups) > 0) Then
						AddGroups(newHistory, groups)
					End If
				End If

				If (Not companies Is Nothing) Then
					If (GetCount(companies) > 0) Then
						AddCompanies(newHistory, companies)
					End If
				End If

				If (Not opportunities Is Nothing) Then
					If (GetCount(opportunities) > 0) Then
						AddOpportunities(newHistory, opportunities)
					End If
				End If

				' The history must be saved before its ID is read and returned.
				SaveHistory(newHistory)

				historyId = GetHistoryId(newHistory)
				returnString = historyId.ToString()
			Catch ex As Exception
				' Walks the whole InnerException chain, appending each message and source, so
				' nested framework errors all appear in the returned text.
				report = report & GetErrorMessage(ex) & GetText(4634) & GetErrorSource(ex)
				Dim ie As Exception = ex
				While Not ie.InnerException Is Nothing
					report = report & GetErrorMessage(ie.InnerException) & GetText(4634) & GetErrorSource(ie.InnerException) & GetText(4634)
					ie = ie.InnerException
					Pause(50)
				End While
				returnString = report
			End Try
			Return returnString

		End Function

		''' <summary>
		''' Reports success as a Boolean and shows any error in a message box, unlike
		''' ScheduleActivity, which returns an ID and stays silent.
		''' </summary>
		Public Function TryScheduleActivity(contacts As Object, startTime As Date, endTime As Date, regarding As Object, details As Object, Optional isPrivate As Boolean = False, Optional ringAlarm As Boolean = False, Optional leadTime As Integer = 0, Optional location As String = "", Optional userName As String = "", Optional priority As String = "Medium", Optional colorArgb As Integer = -16777216) As Boolean
			Dim grantor As CalendarDelegateGrantor
			Dim priorityKey As String
			Dim result As Boolean
			Try
				Dim actTemplate As ActivityTemplate = Nothing
				Dim actUser As User = Nothing

				grantor = Nothing
				' The user list is fetched only when the shared cache is still empty.
				If (_cachedDelegates Is Nothing) Then
					_cachedDelegates = GetAllUsers(GetUserManager(CurrentFramework))
				End If
				' A user matches when the normalized login name or full name equals the normalized
				' userName; the first match wins and its delegate grantor is looked up.
				For Each actUser In CType(_cachedDelegates, User())
					If (NormalizeText(GetUserName(actUser)) = NormalizeText(userName) Or NormalizeText(GetUserFullName(actUser)) = NormalizeText(userName)) Then
						grantor = GetDelegateGrantor(GetCalendarDelegateManager(CurrentFramework), GetUserId(actUser))
						Exit For
					End If
				Next

				' Without a grantor, an ordinary template is used; with one, a delegated template
				' is built for the matched user, with regarding and times passed up front.
				If (grantor Is Nothing) Then
					actTemplate = CreateActivityTemplate(GetActivityManager(CurrentFramework))
				Else
					actTemplate = CreateDelegatedActivityTemplate(GetActivityManager(CurrentFramework), regarding, startTime, endTime, GetUserId(actUser))
				End If

				AddContacts(GetTemplateContacts(actTemplate), contacts)
				SetDetails(actTemplate, ToText(details))

				' Set the schedule
				SetStartTime(actTemplate, startTime)
				SetEndTime(actTemplate, endTime)
				SetRegarding(actTemplate, regarding)
				SetPrivate(actTemplate, isPrivate)

				' The lead time is applied only when ringAlarm is set; otherwise leadTime is
				' ignored.
				If (ringAlarm) Then
					SetAlarm(actTemplate, True)
					SetAlarmLeadTime(actTemplate, leadTime)
				End If

				SetLocation(actTemplate, location)

				' The normalized priority is compared with three known texts; any other value
				' leaves the template's default priority unchanged.
				priorityKey = NormalizeText(priority)
				If (priorityKey = GetText(4898)) Then
					SetPriority(actTemplate, GetPriority(GetActivityManager(CurrentFramework), CType(2, StandardActivityPriority)))
				ElseIf (priorityKey = GetText(4908)) Then
					SetPriority(actTemplate, GetPriority(GetActivityManager(CurrentFramework), CType(1, StandardActivityPriority)))
				ElseIf (priorityKey = GetText(4924)) Then
					SetPriority(actTemplate, GetPriority(GetActivityManager(CurrentFramework), CType(0, StandardActivityPriority)))
				End If

				SetColor(actTemplate, ColorFromArgb(colorArgb))
				SaveTemplate(actTemplate)
				result = True
			Catch ex As Exception
				MsgBox(GetErrorMessage(ex) & GetText(4936) & GetErrorSource(ex))
				result = False
			End Try
			Return result
		End Function

		''' <summary>
		''' Returns the saved template's ID, or Nothing when anything fails, with no message shown.
		''' It sets the activity type from activityType and the recurrence when one is given. It
		''' does not set priority or color.
		''' </summary>
		Public Function ScheduleActivity(contacts As Object, startTime As Date, endTime As Date, regarding As Object, details As Object, activityType As Object, Optional isPrivate As Boolean = False, Optional ringAlarm As Boolean = False, Optional leadTime As Integer = 0, Optional location As String = "", Optional userName As String = "", Optional recurrence As ActivityRecurSpec = Nothing) As System.Guid
			Dim grantor As CalendarDelegateGrantor
			Dim result As Guid
			Try
				Dim actTemplate As ActivityTemplate = Nothing
				Dim actUser As User = Nothing

				grantor = Nothing
				If (_cachedDelegates Is Nothing) Then
					_cachedDelegates = GetAllUsers(GetUserManager(CurrentFramework))
				End If
				For Each actUser In CType(_cachedDelegates, User())
					If (NormalizeText(GetUserName(actUser)) = NormalizeText(userName) Or NormalizeText(GetUserFullName(actUser)) = NormalizeText(userName)) Then
						grantor = GetDelegateGrantor(GetCalendarDelegateManager(CurrentFramework), GetUserId(actUser))
						Exit For
					End If
				Next

				If (grantor Is Nothing) Then
					actTemplate = CreateActivityTemplate(GetActivityManager(CurrentFramework))
				Else
					actTemplate = CreateDelegatedActivityTemplate(GetActivityManager(CurrentFramework), regarding, startTime, endTime, GetUserId(actUser))
				End If

				AddContacts(GetTemplateContacts(actTemplate), contacts)
				SetDetails(actTemplate, ToText(details))

				' Set the schedule
				SetStartTime(actTemplate, startTime)
				SetEndTime(actTemplate, endTime)
				SetRegarding(actTemplate, regarding)
				SetPrivate(actTemplate, isPrivate)
				SetActivityType(actTemplate, ToText(activityType))

				If (ringAlarm) Then
					SetAlarm(actTemplate, True)
					SetAlarmLeadTime(actTemplate, leadTime)
				End If

				' Location is set only when it has text after trimming, whereas
				' TryScheduleActivity always sets it.
				If (GetLength(TrimText(ToText(location))) > 0) Then
					SetLocation(actTemplate, location)
				End If

				If (Not recurrence Is Nothing) Then
					SetRecurrence(actTemplate, recurrence)
				End If

				SaveTemplate(actTemplate)
				result = GetTemplateId(actTemplate)
			Catch ex As Exception
				' Setting Nothing on a Guid yields its default value, which is what callers
				' receive on failure.
				result = Nothing
			End Try
			Return result
		End Function

	End Module

End Namespace
