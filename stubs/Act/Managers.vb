' Stand-in for the CRM host program's record managers (not the host): they find, relate, delete
' and share the in-memory records that ActFramework loaded. Written from this project's calls.
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.MutableEntities
Imports Act.Framework.Opportunities
Imports Act.Framework.Users

Namespace Act.Framework
    Partial Public Class ActFramework
        Public ReadOnly Property Users As New UserManager(Me)
        Public ReadOnly Property Contacts As New ContactManager(Me)
        Public ReadOnly Property Companies As New CompanyManager(Me)
        Public ReadOnly Property Groups As New GroupManager(Me)
        Public ReadOnly Property Opportunities As New OpportunityManager(Me)

        Friend Function All(Of T As MutableEntity)(ByVal kind As RecordType) As IEnumerable(Of T)
            Return Records(kind).Cast(Of T)()
        End Function

        Friend Function ByID(Of T As MutableEntity)(ByVal kind As RecordType, ByVal ids() As Guid) As IEnumerable(Of T)
            Return All(Of T)(kind).Where(Function(e) Array.IndexOf(ids, e.ID) >= 0)
        End Function

        Friend Sub Delete(ByVal entity As MutableEntity)
            Records(entity.RecordType).Remove(entity)
            For Each list As List(Of MutableEntity) In Records.Values
                For Each other As MutableEntity In list
                    other.Links.Remove(entity)
                Next
            Next
        End Sub
    End Class

    ''' <summary>Work shared by the record managers: delete and limited access.</summary>
    Public MustInherit Class EntityManager(Of T As MutableEntity)
        Protected ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        Public Sub Delete(ByVal entity As T)
            Framework.Delete(entity)
        End Sub

        Public Function GetAccessors(ByVal entity As T) As Accessor()
            Return Array.ConvertAll(entity.AccessorNames(), Function(n) New Accessor(n))
        End Function

        Public Sub SetAccessors(ByVal entity As T, ByVal accessors() As Accessor)
            entity.Pending(MutableEntity.AccessField) = String.Join("|", accessors.Where(Function(a) a IsNot Nothing).Select(Function(a) a.Name))
        End Sub
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Public Class Accessor
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Partial Public MustInherit Class MutableEntity
        Friend Const AccessField As String = "Limited Access"
        Friend Const ManagerField As String = "Record Manager"
        ' Records this one is linked with (a contact's groups, a group's members, ...).
        Friend ReadOnly Links As New List(Of MutableEntity)

        Friend Function AccessorNames() As String()
            Return CStr(If(GetValue(AccessField), "")).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Friend Function GetValue(ByVal name As String) As Object
            Dim value As Object = Nothing
            If Not Pending.TryGetValue(name, value) Then Values.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>Links this record with every record in the list.</summary>
        Public Sub LinkRecords(ByVal records As IEnumerable)
            If records Is Nothing Then Return
            For Each other As MutableEntity In records
                Links.Add(other)
                other.Links.Add(Me)
            Next
        End Sub

        Friend Function Linked(Of T As MutableEntity)() As IEnumerable(Of T)
            Return Links.OfType(Of T)()
        End Function

        Public Property RecordManager As User
            Get
                Return Framework.FindUser(CStr(GetValue(ManagerField)))
            End Get
            Set(ByVal value As User)
                Pending(ManagerField) = value.UserName
            End Set
        End Property

        Public ReadOnly Property RecordManagerName As String
            Get
                Return CStr(GetValue(ManagerField))
            End Get
        End Property

        Public ReadOnly Property ManageUserID As Guid
            Get
                Dim user As User = RecordManager
                Return If(user Is Nothing, Guid.Empty, user.ID)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return CStr(GetValue(RecordType.ToString()))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Users
    Public Class UserManager
        Private ReadOnly _framework As ActFramework
        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        Public Function GetUser(ByVal id As Guid) As User
            Return _framework.UserList.Find(Function(u) u.ID = id)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class ContactManager
        Inherits EntityManager(Of Contact)
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub

        ''' <summary>The current user's own contact record: the contact named as the user.</summary>
        Public Function GetMyRecord() As Contact
            Return Framework.All(Of Contact)(RecordType.Contact).FirstOrDefault(Function(c) String.Equals(c.ToString(), Framework.CurrentUser.UserName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The contact itself, the contacts of a company or group, or all contacts.</summary>
        Public Function GetContactList(ByVal source As Object) As ContactList
            If TypeOf source Is Contact Then Return New ContactList({DirectCast(source, Contact)})
            If TypeOf source Is Company Then Return DirectCast(source, Company).GetContacts(Nothing)
            If TypeOf source Is MutableEntity Then Return New ContactList(DirectCast(source, MutableEntity).Linked(Of Contact)())
            Return New ContactList(Framework.All(Of Contact)(RecordType.Contact))
        End Function

        Public Function GetContactsByID(ByVal sort As Object, ByVal ids() As Guid) As ContactList
            Return New ContactList(Framework.ByID(Of Contact)(RecordType.Contact, ids))
        End Function

        Public Function GetContactAccessors(ByVal contact As Contact) As Accessor()
            Return GetAccessors(contact)
        End Function

        Public Sub SetContactAccessors(ByVal contact As Contact, ByVal accessors() As Accessor)
            SetAccessors(contact, accessors)
        End Sub

        ''' <summary>Every user can be given access.</summary>
        Public Function GetAvailableAccessors() As Accessor()
            Return Framework.UserList.Select(Function(u) New Accessor(u.UserName)).ToArray()
        End Function
    End Class
End Namespace

Namespace Act.Framework.Companies
    Partial Public Class Company
        ''' <summary>The contacts whose Company field names this company.</summary>
        Public Function GetContacts(ByVal filter As Object) As Contacts.ContactList
            Return New Contacts.ContactList(Framework.All(Of Contacts.Contact)(RecordType.Contact).Where(Function(c) String.Equals(CStr(c.GetValue("Company")), ToString(), StringComparison.OrdinalIgnoreCase)))
        End Function
    End Class

    Public Class CompanyManager
        Inherits EntityManager(Of Company)
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub

        Public Function GetCompany(ByVal contact As Contact) As Company
            Return Framework.All(Of Company)(RecordType.Company).FirstOrDefault(Function(c) String.Equals(c.ToString(), CStr(contact.GetValue("Company")), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetCompaniesByID(ByVal sort As Object, ByVal ids() As Guid) As CompanyList
            Return New CompanyList(Framework.ByID(Of Company)(RecordType.Company, ids))
        End Function

        ''' <summary>The company of a contact, or the companies a record is linked with.</summary>
        Public Function GetCompanyList(ByVal entity As Object) As CompanyList
            If TypeOf entity Is Contact Then Return New CompanyList(New Company() {GetCompany(DirectCast(entity, Contact))}.Where(Function(c) c IsNot Nothing))
            Return New CompanyList(DirectCast(entity, MutableEntity).Linked(Of Company)())
        End Function

        Public Function GetCompanyAccessors(ByVal company As Company) As Accessor()
            Return GetAccessors(company)
        End Function

        Public Sub SetCompanyAccessors(ByVal company As Company, ByVal accessors() As Accessor)
            SetAccessors(company, accessors)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class GroupManager
        Inherits EntityManager(Of Group)
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub

        Public Function GetGroups(ByVal contact As Contact, ByVal sort As Object) As GroupList
            Return New GroupList(contact.Linked(Of Group)())
        End Function

        Public Function GetGroupsByContact(ByVal contact As Contact, ByVal sort As Object) As GroupList
            Return GetGroups(contact, sort)
        End Function

        Public Function GetGroupList(ByVal entity As Object) As GroupList
            Return New GroupList(DirectCast(entity, MutableEntity).Linked(Of Group)())
        End Function

        Public Function GetGroupsByID(ByVal sort As Object, ByVal ids() As Guid) As GroupList
            Return New GroupList(Framework.ByID(Of Group)(RecordType.Group, ids))
        End Function

        Public Function GetGroupAccessors(ByVal group As Group) As Accessor()
            Return GetAccessors(group)
        End Function

        Public Sub SetGroupAccessors(ByVal group As Group, ByVal accessors() As Accessor)
            SetAccessors(group, accessors)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Partial Public Class Opportunity
        Public Function GetCompanies(ByVal sort As Object) As Companies.CompanyList
            Return New Companies.CompanyList(Linked(Of Company)())
        End Function

        ''' <summary>The companies of the opportunity's contacts.</summary>
        Public Function GetRelatedCompanies(ByVal companies As Companies.CompanyManager) As Companies.CompanyList
            Return New Companies.CompanyList(Linked(Of Contact)().Select(Function(c) companies.GetCompany(c)).Where(Function(c) c IsNot Nothing).Distinct())
        End Function
    End Class

    Public Class OpportunityManager
        Inherits EntityManager(Of Opportunity)
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub

        ''' <summary>Opportunities are locked while in use; the stand-in keeps no lock.</summary>
        Public Sub Unlock(ByVal opportunity As Opportunity)
        End Sub

        Public Function GetOpportunityList(ByVal opportunities() As Opportunity) As OpportunityList
            Return New OpportunityList(opportunities)
        End Function

        Public Function GetOpportunities(ByVal entity As Object) As OpportunityList
            If entity Is Nothing Then Return New OpportunityList(Framework.All(Of Opportunity)(RecordType.Opportunity))
            Return New OpportunityList(DirectCast(entity, MutableEntity).Linked(Of Opportunity)())
        End Function

        Public Function GetOpportunitiesByID(ByVal sort As Object, ByVal ids() As Guid) As OpportunityList
            Return New OpportunityList(Framework.ByID(Of Opportunity)(RecordType.Opportunity, ids))
        End Function

        Public Function GetOpportunityAccessors(ByVal opportunity As Opportunity) As Accessor()
            Return GetAccessors(opportunity)
        End Function

        Public Sub SetOpportunityAccessors(ByVal opportunity As Opportunity, ByVal accessors() As Accessor)
            SetAccessors(opportunity, accessors)
        End Sub
    End Class
End Namespace
