' Stand-in for the CRM host program's records (not the host): each record keeps its field values
' by field name.
Imports Act.Framework

Namespace Act.Framework.MutableEntities
    Partial Public MustInherit Class MutableEntity
        Friend ReadOnly Framework As ActFramework
        ' Saved values; field writes wait in Pending until Update saves them.
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Pending As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Protected Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        Public Property ID As Guid = Guid.NewGuid()
        Public MustOverride ReadOnly Property RecordType As RecordType

        Public Sub Update()
            For Each pair As KeyValuePair(Of String, Object) In Pending
                Values(pair.Key) = pair.Value
            Next
            Pending.Clear()
        End Sub

        Friend Shared Function Create(ByVal framework As ActFramework, ByVal kind As RecordType) As MutableEntity
            Select Case kind
                Case RecordType.Contact
                    Return New Contacts.Contact(framework)
                Case RecordType.Company
                    Return New Companies.Company(framework)
                Case RecordType.Group
                    Return New Groups.Group(framework)
                Case RecordType.Opportunity
                    Return New Opportunities.Opportunity(framework)
                Case RecordType.History
                    Return New Histories.History(framework)
                Case RecordType.Note
                    Return New Notes.Note(framework)
                Case RecordType.Activity
                    Return New Activities.Activity(framework)
                Case Else
                    Return New Products.Product(framework)
            End Select
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Partial Public Class Contact
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Contact
    End Class

    Public Class ContactList
        Inherits System.Collections.ObjectModel.Collection(Of Contact)
        Public Sub New()
        End Sub
        Public Sub New(ByVal items As IEnumerable(Of Contact))
            MyBase.New(New List(Of Contact)(items))
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Companies
    Partial Public Class Company
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Company
    End Class

    Public Class CompanyList
        Inherits System.Collections.ObjectModel.Collection(Of Company)
        Public Sub New()
        End Sub
        Public Sub New(ByVal items As IEnumerable(Of Company))
            MyBase.New(New List(Of Company)(items))
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Groups
    Partial Public Class Group
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Group
    End Class

    Public Class GroupList
        Inherits System.Collections.ObjectModel.Collection(Of Group)
        Public Sub New()
        End Sub
        Public Sub New(ByVal items As IEnumerable(Of Group))
            MyBase.New(New List(Of Group)(items))
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Partial Public Class Opportunity
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Opportunity

        ' Its name field is not named after its record type.
        Public Overrides Function ToString() As String
            Return CStr(GetValue("Opportunity Name"))
        End Function
    End Class

    Public Class OpportunityList
        Inherits System.Collections.ObjectModel.Collection(Of Opportunity)
        Public Sub New()
        End Sub
        Public Sub New(ByVal items As IEnumerable(Of Opportunity))
            MyBase.New(New List(Of Opportunity)(items))
        End Sub
    End Class
End Namespace
