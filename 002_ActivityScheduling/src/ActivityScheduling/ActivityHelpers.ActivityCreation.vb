' Two functions build and save an activity in the framework's local company. Each one picks an
' owning user, creates an activity template through CreateAct, links contacts and copies the
' scheduling fields. It can also attach companies, groups and opportunities, and it calls Save
' last. CreateActRendezVous takes typed lists, a Color and an optional file, which it writes to
' the temporary attachments folder before turning it into an attachment.
' CreateActivityForRecipients takes untyped lists and an ARGB integer colour, and links the local
' user's own contact when no contact is given. Both show any failure in a message box and return
' False instead of throwing.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports Act.Shared
Imports PRIRALIN.BOBase

Imports PRIRALIN.BOMisc
Imports Act.Framework
Imports System.Data.SqlClient
Imports Act.Framework.Supports
Imports Act.Framework.Users
Imports Act.Framework.BackOffice
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports System.IO.Directory
Imports Act.Framework.Web
Imports Act.Shared.Web
Imports System.Net.Mail
Imports System.Drawing

Namespace ActivityScheduling
Partial Module ActivityHelpers


   Public Function CreateActRendezVous(ByVal contacts As Object, ByVal DateDeLaTache As Date, ByVal DateDAchevement As Date, ByVal Objet As Object, ByVal SiteProprietaire As Object, Optional ByVal Effectuee As Boolean = False, Optional ByVal ALaDated As Boolean = False, Optional ByVal AuBout As Integer = 0, Optional ByVal Detail As String = "", Optional ByVal Rappel As Boolean = False, Optional ByVal Priorite As String = "Low", Optional ByVal Opportunite As String = "", Optional ByVal AdministrateurReference As String = "", Optional ByVal filedata() As Byte = Nothing, Optional ByVal filedescription As String = "", Optional ByVal ActionColor As Color = Nothing, Optional ByVal actCompanies As Act.Framework.Companies.CompanyList = Nothing, Optional ByVal actGroups As Act.Framework.Groups.GroupList = Nothing, Optional ByVal actOpportunities As Act.Framework.Opportunities.OpportunityList = Nothing) As Boolean

      Try

         ' Color is a structure, so an omitted argument arrives as Color.Empty; that and an
         ' explicit Color.Empty both fall back to ActRendezVousColor.
         If (ActionColor = Nothing) Then
            ActionColor = ActRendezVousColor
         End If
         ' The local user owns the activity unless a user reference is supplied and found below.
         Dim UtilisateurAuquelAttacherLaTacheCible As Act.Framework.Users.User
         UtilisateurAuquelAttacherLaTacheCible = CType(CurrentFramework.LocalUser, Act.Framework.Users.User)

         'by setting WhichOwner = admin people reference, this sets it to
         'NOT the currently logged on user BUT the admin person reference field
         'in the company used to login
         '

         'find by reference admin user selected
         If AdministrateurReference <> "" Then

            ' Takes the first user whose trimmed Reference equals the trimmed argument, so " X1 "
            ' matches "X1"; with no match the local user stays the owner.
            For i = 0 To CurrentFramework.Users.GetUsers().Length - 1
               If Trim(CurrentFramework.Users.GetUsers()(i).Reference) = Trim(AdministrateurReference) Then
                  UtilisateurAuquelAttacherLaTacheCible = CurrentFramework.Users.GetUsers()(i)
                  Exit For
               End If
            Next

         End If


         Dim act As Act.Framework.Activities.ActivityTemplate
         ' The owner handed to CreateAct is the chosen user mapped through MapGetWhichOwner.
         act = CurrentFramework.LocalCompany.CreateAct(Objet, DateDeLaTache, DateDAchevement, MapGetWhichOwner(UtilisateurAuquelAttacherLaTacheCible))

         ' Each element must be a Contact; a Nothing list or an element of another type throws,
         ' and the function returns False with nothing saved.
         For Each Contact As Act.Framework.Contacts.Contact In contacts
            act.Links.Add(Contact)
         Next

         act.Location = CStr(SiteProprietaire)
         act.StartTime = DateDeLaTache
         act.EndTime = DateDAchevement
         act.Subject = Objet
         act.Done = Effectuee
         act.Reminder = Rappel
         ' The priority text is translated by GetPlannedFor into the value the activity stores.
         act.PlannedFor = CurrentFramework.LocalCompany.GetPlannedFor(Priorite)
         act.Reference = Opportunite
         ' NotifyBefore takes AuBout only when ALaDated is True; otherwise AuBout is ignored and
         ' Notify keeps its default.
         If (ALaDated) Then
            act.Notify = True
            act.NotifyBefore = AuBout
         End If
         act.Note = Detail
         act.ForeColor = ActionColor

         If (filedata IsNot Nothing) Then
            'le code ci-dessous prépare le nom de fichier temporaire qui va être stocké dans le attachement extensions
            Dim tempStrage As String = Replace(connexionWeb.AttachementsTempStorage & "" & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Path.GetFileName(Trim(filedescription)), "", ""), "", ""), "", ""), "", ""), "", ""), "", ""), "", ""), "", ""), "", "")
            ' The extension is the text from the name's last dot. For "C:\tmp\report.pdf", filename2 is
            ' "C:\tmp\report" and filename3 is ".pdf", so a clash gives "C:\tmp\report(file1.pdf".
            ' A name without a dot has no extension.
            Dim filename2 As String = Mid(tempStrage, 1, Len(tempStrage) - Len(Path.GetExtension(tempStrage)))
            ' Each clash tries the next counter, so with report.pdf and report(file1.pdf both
            ' present the file is written as report(file2.pdf.
            Dim filename3 As String = Path.GetExtension(tempStrage)
            Dim i As Integer = 0
            ' The search stops at the first free name or after 100000 tries, and the bytes are
            ' then written to the last name tried.
            Do While System.IO.File.Exists(tempStrage) And (i < 100000)
               i += 1
               tempStrage = filename2 & "(file" & CStr(i) & filename3
            Loop
            System.IO.File.WriteAllBytes(tempStrage, filedata)

            Dim att As Act.Framework.SupplementalFiles.Attachment
            ' The attachment is built from the copy just written, with the caller's description
            ' passed alongside the path.
            att = CurrentFramework.SupplementalFiles.CreateAttachmentFromFile(Global.Act.Framework.SupplementalFiles.AttachmentMate.Action, tempStrage, filedescription, False)
            act.Attachment = att
         End If

         ' Missing or empty lists leave the activity's companies and groups as CreateAct set them.
         If (actCompanies IsNot Nothing) AndAlso (actCompanies.Count > 0) Then
            act.Companies = actCompanies
         End If
         If (actGroups IsNot Nothing) AndAlso (actGroups.Count > 0) Then
            act.Groups = actGroups
         End If
         ' InvokeLink is a late-bound call resolved at run time; any error from it is swallowed,
         ' so the activity is still saved without the opportunity links.
         Try
            If (actOpportunities IsNot Nothing) AndAlso (actOpportunities.Count > 0) Then
               CObj(act).InvokeLink(actOpportunities)
            End If
         Catch ue As Exception
         End Try
         ' Save comes after every field is set; if an earlier step throws, no activity is saved,
         ' though a temporary file already written stays on disk.
         act.Save()

         Return True

      Catch ex As Exception
         ' The message box shows the error text and its source before False is returned.
         MsgBox(ex.Message & vbCrLf & ex.Source)
         Return False
      End Try

   End Function


   ''' <summary>
   ''' Follows the same steps as CreateActRendezVous but has no file attachment; the lists arrive as
   ''' Object and the colour as an ARGB integer whose default, -16777216 (hex FF000000), gives
   ''' opaque black.
   ''' </summary>
   Public Function CreateActivityForRecipients(ByVal contacts As Object, ByVal actCompanies As Object, ByVal actGroups As Object, ByVal actOpportunities As Object, ByVal DateDeLaTache As Date, ByVal DateDAchevement As Date, ByVal Objet As Object, ByVal SiteProprietaire As Object, Optional ByVal Effectuee As Boolean = False, Optional ByVal ALaDated As Boolean = False, Optional ByVal AuBout As Integer = 0, Optional ByVal Detail As String = "", Optional ByVal Rappel As Boolean = False, Optional ByVal Priorite As String = "Low", Optional ByVal Opportunite As String = "", Optional ByVal AdministrateurReference As String = "", Optional ByVal ActionColor As Integer = -16777216) As Boolean
      Try
         Dim UtilisateurAuquelAttacherLaTacheCible As Act.Framework.Users.User
         UtilisateurAuquelAttacherLaTacheCible = CType(CurrentFramework.LocalUser, Act.Framework.Users.User)

         'by setting WhichOwner = admin people reference, this sets it to
         'NOT the currently logged on user BUT the admin person reference field
         'in the company used to login
         '

         'find by reference admin user selected
         If AdministrateurReference <> "" Then
            For i = 0 To CurrentFramework.Users.GetUsers().Length - 1
               If Trim(CurrentFramework.Users.GetUsers()(i).Reference) = Trim(AdministrateurReference) Then
                  UtilisateurAuquelAttacherLaTacheCible = CurrentFramework.Users.GetUsers()(i)
                  Exit For
               End If
            Next
         End If

         Dim act As Act.Framework.Activities.ActivityTemplate
         act = CurrentFramework.LocalCompany.CreateAct(Objet, DateDeLaTache, DateDAchevement, MapGetWhichOwner(UtilisateurAuquelAttacherLaTacheCible))
         ' Unlike CreateActRendezVous, a Nothing contacts list is allowed here.
         If contacts IsNot Nothing Then
            For Each Contact As Act.Framework.Contacts.Contact In contacts
               act.Links.Add(Contact)
            Next
         End If
         ' With no contact linked, the activity is linked to the first contact SelectMates returns
         ' for the local user's ContactID; if that lookup fails or finds nothing, the error is
         ' ignored and the activity is saved unlinked.
         If act.Links.Count = 0 Then
            Try
               act.Links.Add(CurrentFramework.LocalCompanyWide.SelectMates(Nothing, New Guid() {CurrentFramework.LocalUser.ContactID})(0))
            Catch ex As Exception
            End Try
         End If

         act.Location = CStr(SiteProprietaire)
         act.StartTime = DateDeLaTache
         act.EndTime = DateDAchevement
         act.Subject = Objet
         act.Done = Effectuee
         act.Reminder = Rappel
         act.PlannedFor = CurrentFramework.LocalCompany.GetPlannedFor(Priorite)
         act.Reference = Opportunite
         If (ALaDated) Then
            act.Notify = True
            act.NotifyBefore = AuBout
         End If
         act.Note = Detail

         ' Each list is cast to its typed list to read the count; an object of another type raises
         ' an invalid cast, and the function returns False.
         If (actCompanies IsNot Nothing) AndAlso (CType(actCompanies, Act.Framework.Companies.CompanyList).Count > 0) Then
            act.Companies = actCompanies
         End If
         If (actGroups IsNot Nothing) AndAlso (CType(actGroups, Act.Framework.Groups.GroupList).Count > 0) Then
            act.Groups = actGroups
         End If

         Try
            If (actOpportunities IsNot Nothing) AndAlso (CType(actOpportunities, Act.Framework.Opportunities.OpportunityList).Count > 0) Then
               CObj(act).InvokeLink(actOpportunities)
            End If
         Catch ue As Exception
         End Try

         Try
            ' The colour conversion is wrapped so that a failure leaves the colour as CreateAct
            ' set it instead of stopping the save.
            act.ForeColor = System.Drawing.Color.FromArgb(ActionColor)
         Catch ex As Exception
         End Try

         act.Save()

         Return True

      Catch ex As Exception
         MsgBox(ex.Message & vbCrLf & ex.Source)
         Return False
      End Try

   End Function


End Module
End Namespace
