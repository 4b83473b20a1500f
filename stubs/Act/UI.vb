' Stand-in for the CRM host program's application object (not the host), as the host hands it
' to an add-in.
Namespace Act.UI
    Public Class ActApplication
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            ActFramework = framework
        End Sub

        Public ReadOnly Property ActFramework As Act.Framework.ActFramework
        Public ReadOnly Property ApplicationState As New ApplicationState
    End Class

    ''' <summary>The records the user has looked up in the host, by record type.</summary>
    Public Class ApplicationState
        Public Property CurrentContactLookup As Act.Framework.Contacts.ContactList
        Public Property CurrentCompanyLookup As Act.Framework.Companies.CompanyList
        Public Property CurrentGroupLookup As Act.Framework.Groups.GroupList
        Public Property CurrentOpportunityLookup As Act.Framework.Opportunities.OpportunityList
    End Class
End Namespace
