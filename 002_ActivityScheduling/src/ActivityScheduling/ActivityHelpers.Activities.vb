Imports System.IO
Imports Act.Framework.Activities
Imports Act.Framework.Contacts
Imports Act.Framework.Histories
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Act.Framework.Users

Namespace ActivityScheduling
Partial Module ActivityHelpers

    Public Function LookupText(ByVal id As Integer) As String
        Return "#" & id
    End Function

    ' The activity that SaveActivity created last.
    Private _lastCreatedActivity As Activity

    ' Default colour of a rendez-vous.
    Public ReadOnly ActRendezVousColor As Color = Color.Black

    Public Function CStrSafe(ByVal value As Object) As String
        Return StrToStr(value)
    End Function

    Public Function F_GetTexOnlyFileName(ByVal path As Object) As String
        Return IO.Path.GetFileName(CStr(path))
    End Function

    ''' <summary>A file size as text: bytes, KB or MB.</summary>
    Public Function FormatFileSize(ByVal size As Long) As String
        If size < 1024 Then Return size & " bytes"
        If size < 1048576 Then Return Format(size / 1024, "0.0") & " KB"
        Return Format(size / 1048576, "0.0") & " MB"
    End Function

    ''' <summary>The number of items of a list or an array.</summary>
    Public Function GetCount(ByVal items As Object) As Integer
        Return CType(items, ICollection).Count
    End Function

    ' Links a history with the records of a list before its Update.
    Public Sub AddHistoryGroups(ByVal history As History, ByVal groups As Object)
        history.LinkRecords(CType(groups, IEnumerable))
    End Sub

    Public Sub AddHistoryCompanies(ByVal history As History, ByVal companies As Object)
        history.LinkRecords(CType(companies, IEnumerable))
    End Sub

    Public Sub AddHistoryOpportunities(ByVal history As History, ByVal opportunities As Object)
        history.LinkRecords(CType(opportunities, IEnumerable))
    End Sub

    ''' <summary>Adds a contact, or every contact of a list or an array; Nothing adds none.</summary>
    Public Sub AddToContactList(ByVal target As ContactList, ByVal contacts As Object)
        If contacts Is Nothing Then Return
        If TypeOf contacts Is Contact Then
            target.Add(CType(contacts, Contact))
            Return
        End If
        For Each item As Contact In CType(contacts, IEnumerable)
            target.Add(item)
        Next
    End Sub

    ''' <summary>The owner a rendez-vous is created for: the user's ID.</summary>
    Public Function MapGetWhichOwner(ByVal user As User) As Guid
        Return user.ID
    End Function

    ''' <summary>The user whose display name or contact name this is; Nothing when there is none.</summary>
    Public Function FindUserByName(ByVal name As String) As User
        For Each candidate As User In CurrentFramework.Users.GetUsers()
            If ToBase(candidate.DisplayName) = ToBase(name) Or ToBase(candidate.ContactName) = ToBase(name) Then Return candidate
        Next
        Return Nothing
    End Function

    ''' <summary>The first contact whose field meets the value; Nothing when none does.</summary>
    Public Function FindContactByField(ByVal field As Object, ByVal value As Object, ByVal [operator] As OperatorEnum) As Contact
        Dim found As ContactList = FindContactsByField(field, value, [operator])
        If found Is Nothing OrElse found.Count = 0 Then Return Nothing
        Return found(0)
    End Function

    ''' <summary>SaveActivity, giving back the activity it created; Nothing when it failed.</summary>
    Public Function CreateActivityFromTemplate(ByVal contacts As Object, ByVal groups As Object, ByVal companies As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal activityType As Object, ByVal regarding As Object, ByVal isPrivate As Boolean, ByVal isMultiDay As Boolean, ByVal multiDayItems As Integer, ByVal details As String, ByVal calendarOwnerName As String, ByVal ownerName As String, ByVal isTimeless As Boolean, ByVal location As String, ByVal priority As String, ByVal ownerUser As User, ByVal calendarOwner As User, ByVal opportunities As OpportunityList, ByVal attachmentPath As String) As Activity
        If Not SaveActivity(contacts, groups, companies, startTime, endTime, activityType, regarding, isPrivate, isMultiDay, multiDayItems, details, calendarOwnerName, ownerName, isTimeless, location, priority, ownerUser, calendarOwner, opportunities, attachmentPath) Then Return Nothing
        Return _lastCreatedActivity
    End Function

End Module

''' <summary>Where a rendez-vous's attachment bytes are written before they are attached.</summary>
Friend NotInheritable Class connexionWeb
    Public Shared ReadOnly Property AttachementsTempStorage As String
        Get
            Return Path.GetTempPath()
        End Get
    End Property
End Class

End Namespace
