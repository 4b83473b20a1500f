Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.Opportunities

Namespace PRIRALIN
Partial Public Class ActionEvaluator

    'A history of the contacts, linked with the companies, groups and opportunities given
    Private Sub AddHistoryRecord(ByVal contacts As ContactList, ByVal type As HistoryType, ByVal subject As String, ByVal startDate As Date, ByVal endDate As Date, ByVal details As String, ByVal companies As CompanyList, ByVal groups As GroupList, ByVal opportunities As OpportunityList)
        ' The history is linked to each list before Update is called, and Update is the only save
        ' step in this method.
        Dim history As History = Current.Histories.CreateHistory(contacts, Nothing, type, False, startDate, endDate, subject, details, Nothing)
        history.LinkRecords(companies)
        history.LinkRecords(groups)
        history.LinkRecords(opportunities)
        history.Update()
    End Sub

    'A note of the contacts, linked with the groups, companies and opportunities given
    Private Sub AddNoteRecord(ByVal contacts As ContactList, ByVal groups As GroupList, ByVal companies As CompanyList, ByVal opportunities As OpportunityList, ByVal noteDate As Date, ByVal subject As String, ByVal createdBy As Guid, ByVal isPrivate As Boolean)
        ' The note is saved by calling Update directly on the result of CreateNote.
        Current.Notes.CreateNote(noteDate, subject, isPrivate, contacts, groups, companies, opportunities).Update()
    End Sub

    'Records named by a ";"-separated list of IDs; Nothing for an empty list
    Private Function ResolveContacts(ByVal ids As String) As ContactList
        ' Len of Nothing is 0, so both a Nothing and an empty string return Nothing without any
        ' lookup.
        If Len(ids) = 0 Then Return Nothing
        Return Current.Contacts.GetContactsByID(Nothing, ParseIDs(ids))
    End Function

    ''' <summary>
    ''' Works like ResolveContacts: empty or Nothing text gives Nothing, and otherwise each parsed
    ''' ID is passed to the group lookup.
    ''' </summary>
    Private Function ResolveGroups(ByVal ids As String) As GroupList
        If Len(ids) = 0 Then Return Nothing
        Return Current.Groups.GetGroupsByID(Nothing, ParseIDs(ids))
    End Function

    Private Function ResolveCompanies(ByVal ids As String) As CompanyList
        If Len(ids) = 0 Then Return Nothing
        Return Current.Companies.GetCompaniesByID(Nothing, ParseIDs(ids))
    End Function

    Private Function ResolveOpportunities(ByVal ids As String) As OpportunityList
        If Len(ids) = 0 Then Return Nothing
        Return Current.Opportunities.GetOpportunitiesByID(Nothing, ParseIDs(ids))
    End Function

    Private Function ParseIDs(ByVal ids As String) As Guid()
        ' RemoveEmptyEntries drops only zero-length pieces, so "x;;y;" yields two pieces. A piece
        ' of spaces is kept, becomes empty after Trim, and makes New Guid throw, as any non-GUID
        ' text does. One bad entry therefore fails the whole conversion.
        Return Array.ConvertAll(ids.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries), Function(id) New Guid(Trim(id)))
    End Function

End Class
End Namespace
