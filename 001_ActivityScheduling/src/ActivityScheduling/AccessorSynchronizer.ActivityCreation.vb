' Both functions build a new activity through the Act framework's CurrentFramework, link it to
' records and save it, returning True on success. Any exception in the outer Try shows a message
' box with the message and stack trace and returns False. Each function first picks the owning
' user, creates the activity with Activities.Add and adds contacts as regarding IDs. It then
' copies the remaining fields and links companies, groups and opportunities before calling Save.
' CreateActivity can also write attachment bytes to a new file under CurrentApplicationPath.
' CreateScheduledActivity accepts untyped lists and falls back to the current user's own contact
' when no contact is given.
Imports System.Drawing

Namespace ActivityScheduling
Partial Module AccessorSynchronizer


#Region "Add Activity"
    ''' <summary>
    ''' contacts is enumerated without a null check, so Nothing or a non-enumerable value throws
    ''' inside the Try and the function returns False.
    ''' </summary>
    Public Function CreateActivity(ByVal contacts As Object, ByVal startdate As Date, ByVal enddate As Date, _
                                ByVal subject As Object, ByVal description As Object, _
                                Optional ByVal enableNotification As Boolean = False, _
                                Optional ByVal createseries As Boolean = False, _
                                Optional ByVal reminderminutes As Integer = 0, _
                                Optional ByVal securityLevel As String = "", _
                                Optional ByVal positivefeedback As Boolean = False, _
                                Optional ByVal priority As String = "Low", _
                                Optional ByVal location As String = "", _
                                Optional ByVal scheduledForUser As String = "", _
                                Optional ByVal SupplementalFilenameRetrievalData As Byte() = Nothing, _
                                Optional ByVal SupplementalFilename As String = "", _
                                Optional ByVal colr As Color = Nothing, _
                                Optional ByVal oCompanies As Act.Framework.Companies.CompanyList = Nothing, _
                                Optional ByVal oGroups As Act.Framework.Groups.GroupList = Nothing, _
                                Optional ByVal oOpportunities As Act.Framework.Opportunities.OpportunityList = Nothing _
                                ) As Boolean

        Try
            ' An omitted colr arrives as the default Color value, which equals Nothing here and
            ' becomes black.
            If colr = Nothing Then
                colr = Color.Black
            End If

            Dim currentUser As Act.Framework.Users.User = CurrentFramework.CurrentUser

            ' A blank name keeps the logged-in user as owner. The first user whose trimmed
            ' ToString equals the trimmed name wins, and no match also keeps the logged-in user.
            If scheduledForUser <> "" Then
                For i As Integer = 0 To CurrentFramework.Users.GetUsers().Length - 1
                    If Trim(CurrentFramework.Users.GetUsers()(i).ToString) = Trim(scheduledForUser) Then
                        currentUser = CurrentFramework.Users.GetUsers()(i)
                        Exit For
                    End If
                Next
            End If

            Dim newActivity As Act.Framework.Activities.ActivityTemplate
            ' The owner ID is fixed only here. The dates and subject passed here are assigned
            ' again below.
            newActivity = CurrentFramework.Activities.Add(subject, startdate, enddate, currentUser.ID)

            For Each contact As Act.Framework.Contacts.Contact In contacts
                Call newActivity.RegardingIDs.Add(contact)
            Next
            newActivity.Description = FixLineFeeds(description)
            newActivity.StartDate = startdate
            newActivity.EndDate = enddate
            newActivity.Subject = subject
            newActivity.EnableNotifications = enableNotification
            newActivity.PositiveFeedback = positivefeedback
            newActivity.Priority = CurrentFramework.Activities.GetPriority(priority)
            newActivity.Location = location
            If createseries Then
                newActivity.OccursRepeatedly = True
                newActivity.DurationDays = reminderminutes
            End If
            newActivity.SecurityLevel = securityLevel
            newActivity.Color = colr

            If SupplementalFilenameRetrievalData IsNot Nothing Then
                ' Only the file-name part of SupplementalFilename is kept, so any directory in it
                ' is dropped. The characters / : * ? " < > | are removed, the name is joined to
                ' CurrentApplicationPath, and doubled backslashes are collapsed.
                Dim retrievalString As String = Replace(CurrentApplicationPath & "\" & _
                    Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(System.IO.Path.GetFileName(SupplementalFilename), _
                    "/", ""), ":", ""), "*", ""), "?", ""), """", ""), "<", ""), ">", ""), "|", ""), "\\", "\")
                ' The extension is the text from the name's last dot, e.g. "C:\App\report.pdf"
                ' splits into "C:\App\report" and ".pdf"; a name without a dot has none.
                Dim filestub As String = Mid(retrievalString, 1, Len(retrievalString) - Len(System.IO.Path.GetExtension(retrievalString)))
                Dim filext As String = System.IO.Path.GetExtension(retrievalString)
                Dim increment As Integer = 0
                ' This finds an unused name. If "report.pdf" exists it tries "report_1.pdf", then
                ' "report_2.pdf", and so on. It stops after 100000 tries, so the last candidate is
                ' used even if it exists.
                While (System.IO.File.Exists(retrievalString) And increment < 100000)
                    increment += 1
                    retrievalString = filestub & "_" & CStr(increment) & filext
                End While
                ' The file is written before Save, so it stays on disk even if a later step throws
                ' and the function returns False.
                System.IO.File.WriteAllBytes(retrievalString, SupplementalFilenameRetrievalData)
                ' The attachment points at the written path, while the unmodified
                ' SupplementalFilename is passed as its name.
                Dim attachment As Act.Framework.SupplementalFiles.Attachment = CurrentFramework.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.File, retrievalString, SupplementalFilename, False)
                newActivity.Attachment = attachment
            End If

            ' Lists that are Nothing or empty are skipped, so the Add calls only ever receive at
            ' least one item.
            If Not oCompanies Is Nothing Then
                If oCompanies.Count > 0 Then newActivity.AddCompanies(oCompanies)
            End If

            If Not oGroups Is Nothing Then
                If oGroups.Count > 0 Then newActivity.AddGroups(oGroups)
            End If

            ' Failures while linking opportunities are swallowed, so the activity is still saved
            ' without them.
            Try
                If Not oOpportunities Is Nothing Then
                    If oOpportunities.Count > 0 Then
                        newActivity.AddOpportunities(oOpportunities)
                    End If
                End If
            Catch ex As Exception
            End Try

            newActivity.Save()
            Return True
        Catch ex As Exception
            ' Errors reach the user only through this modal box; callers see just False.
            MsgBox(ex.Message & " -- " & ex.StackTrace, MsgBoxStyle.OkOnly)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The list parameters are typed Object, so Count and the Add calls on them are resolved at run
    ''' time. A value without those members throws and returns False. colr is an ARGB integer
    ''' converted below.
    ''' </summary>
    Public Function CreateScheduledActivity(ByVal contacts As Object, ByVal oCompanies As Object, ByVal oGroups As Object, ByVal oOpportunities As Object, ByVal startdate As Date, ByVal enddate As Date, _
                                ByVal subject As Object, ByVal description As Object, _
                                Optional ByVal enableNotification As Boolean = False, _
                                Optional ByVal createseries As Boolean = False, _
                                Optional ByVal reminderminutes As Integer = 0, _
                                Optional ByVal securityLevel As String = "", _
                                Optional ByVal positivefeedback As Boolean = False, _
                                Optional ByVal priority As String = "Low", _
                                Optional ByVal location As String = "", _
                                Optional ByVal scheduledForUser As String = "", _
                                Optional ByVal colr As Integer = -16777216) As Boolean

        Try

            Dim currentUser As Act.Framework.Users.User = CurrentFramework.CurrentUser

            If scheduledForUser <> "" Then
                For i As Integer = 0 To CurrentFramework.Users.GetUsers().Length - 1
                    If Trim(CurrentFramework.Users.GetUsers()(i).ToString) = Trim(scheduledForUser) Then
                        currentUser = CurrentFramework.Users.GetUsers()(i)
                        Exit For
                    End If
                Next
            End If

            Dim newActivity As Act.Framework.Activities.ActivityTemplate
            newActivity = CurrentFramework.Activities.Add(subject, startdate, enddate, currentUser.ID)

            ' Unlike CreateActivity, contacts may be Nothing here.
            If Not contacts Is Nothing Then
                For Each contact As Act.Framework.Contacts.Contact In contacts
                    Call newActivity.RegardingIDs.Add(contact)
                Next
            End If

            ' With no regarding contact, the logged-in user's own contact is used, not the
            ' scheduledForUser owner. If that lookup fails the error is ignored and the activity
            ' is saved with no contacts.
            If newActivity.RegardingIDs.Count = 0 Then
                Try
                    newActivity.RegardingIDs.Add(CurrentFramework.Contacts.GetContactsByID(Nothing, New Guid() {CurrentFramework.CurrentUser.ContactID})(0))
                Catch ex As Exception
                End Try
            End If


            newActivity.Description = FixLineFeeds(description)
            newActivity.StartDate = startdate
            newActivity.EndDate = enddate
            newActivity.Subject = subject
            newActivity.EnableNotifications = enableNotification
            newActivity.PositiveFeedback = positivefeedback
            newActivity.Priority = CurrentFramework.Activities.GetPriority(priority)
            newActivity.Location = location
            If createseries Then
                newActivity.OccursRepeatedly = True
                newActivity.DurationDays = reminderminutes
            End If
            newActivity.SecurityLevel = securityLevel

            If Not oCompanies Is Nothing Then
                If oCompanies.Count > 0 Then newActivity.AddCompanies(oCompanies)
            End If

            If Not oGroups Is Nothing Then
                If oGroups.Count > 0 Then newActivity.AddGroups(oGroups)
            End If

            Try
                If Not oOpportunities Is Nothing Then
                    If oOpportunities.Count > 0 Then
                        newActivity.AddOpportunities(oOpportunities)
                    End If
                End If
            Catch ex As Exception
            End Try

            ' A failed color conversion is ignored and the activity keeps whatever color it
            ' already had.
            Try
                newActivity.Color = Color.FromArgb(colr)
            Catch ex As Exception
            End Try

            ' Every step above has either succeeded or been swallowed, so only Save or an earlier
            ' unguarded step can turn the result into False.
            newActivity.Save()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message & " -- " & ex.StackTrace, MsgBoxStyle.OkOnly)
            Return False
        End Try

    End Function
#End Region
End Module
End Namespace
