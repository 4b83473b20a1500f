' Stand-in for the CRM host program's records (not the host): each record keeps its field values
' by field name.
Imports Act.Framework

Namespace Act.Framework.MutableEntities
    Public MustInherit Class MutableEntity
        Friend ReadOnly Framework As ActFramework
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Protected Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        Public Property ID As Guid = Guid.NewGuid()
        Public MustOverride ReadOnly Property RecordType As RecordType

        Friend Shared Function Create(ByVal framework As ActFramework, ByVal kind As RecordType) As MutableEntity
            Select Case kind
                Case RecordType.Contact
                    Return New Contacts.Contact(framework)
                Case RecordType.Company
                    Return New Companies.Company(framework)
                Case RecordType.Group
                    Return New Groups.Group(framework)
                Case Else
                    Return New Opportunities.Opportunity(framework)
            End Select
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class Contact
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Contact
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class Company
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Company
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class Group
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Group
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Class Opportunity
        Inherits MutableEntities.MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Opportunity
    End Class
End Namespace
