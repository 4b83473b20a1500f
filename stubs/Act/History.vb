' Stand-in for the CRM host program's histories, notes, activities and products (not the host):
' plain records kept beside the others. Written from this project's calls.
Imports Act.Framework.MutableEntities

Namespace Act.Framework
    Partial Public Class ActFramework
        Public ReadOnly Property Histories As New Histories.HistoryManager(Me)
        Public ReadOnly Property Notes As New Notes.NoteManager(Me)
        Public ReadOnly Property Activities As New Activities.ActivityManager(Me)
        Public ReadOnly Property Products As New Products.ProductManager(Me)

        ''' <summary>Adds a new record linked with every record in the lists given.</summary>
        Friend Function AddRecord(ByVal entity As MutableEntity, ByVal ParamArray lists() As IEnumerable) As MutableEntity
            Records(entity.RecordType).Add(entity)
            For Each list As IEnumerable In lists
                entity.LinkRecords(list)
            Next
            Return entity
        End Function
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class History
        Inherits MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.History

        Public Function GetContacts(ByVal sort As Object) As Contacts.ContactList
            Return New Contacts.ContactList(Linked(Of Contacts.Contact)())
        End Function
    End Class

    Public Class HistoryType
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class HistoryManager
        Inherits EntityManager(Of History)
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub

        Public Function GetHistoryType(ByVal name As String) As HistoryType
            Return New HistoryType(name)
        End Function

        ''' <summary>A history linked with the contacts, companies and groups given; Update saves its fields.</summary>
        Public Function CreateHistory(ByVal contacts As Object, ByVal owner As Object, ByVal type As HistoryType, ByVal isPrivate As Boolean, ByVal startTime As Date, ByVal endTime As Date, ByVal regarding As Object, ByVal details As Object, ByVal attachment As Object) As History
            Dim history As History = DirectCast(Framework.AddRecord(New History(Framework), DirectCast(contacts, IEnumerable)), History)
            history.Pending("Type") = type.Name
            history.Pending("Start") = startTime
            history.Pending("End") = endTime
            history.Pending("Regarding") = regarding
            history.Pending("Details") = details
            history.Pending("Attachment") = If(attachment Is Nothing, "", CType(attachment, SupplementalFiles.Attachment).FileName)
            Return history
        End Function
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Class Note
        Inherits MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Note

        Public Function GetContacts(ByVal sort As Object) As Contacts.ContactList
            Return New Contacts.ContactList(Linked(Of Contacts.Contact)())
        End Function

        Public Function GetNoteContacts(ByVal sort As Object) As Contacts.ContactList
            Return New Contacts.ContactList(Linked(Of Contacts.Contact)())
        End Function
    End Class

    Public Class NoteType
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class NoteManager
        Inherits EntityManager(Of Note)
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub

        Public Function GetNoteTypes() As NoteType()
            Return {New NoteType("Note")}
        End Function

        ''' <summary>A note linked with the records in the lists given; Update saves its fields.</summary>
        Public Function CreateNote(ByVal noteDate As Date, ByVal text As String, ByVal isPrivate As Boolean, ByVal ParamArray links() As IEnumerable) As Note
            Dim note As Note = DirectCast(Framework.AddRecord(New Note(Framework), links), Note)
            note.Pending("Date") = noteDate
            note.Pending("Regarding") = text
            note.Pending("Private") = isPrivate
            Return note
        End Function
    End Class
End Namespace

Namespace Act.Framework.Activities
    Public Class Activity
        Inherits MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Activity

        Public Function GetActivityContacts(ByVal sort As Object) As Contacts.ContactList
            Return New Contacts.ContactList(Linked(Of Contacts.Contact)())
        End Function
    End Class

    Public Class ActivityManager
        Private ReadOnly _framework As ActFramework
        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        ''' <summary>
        ''' Only this one record is removed; the accessor and deleteSeries arguments are ignored,
        ''' whereas in the host deleteSeries chooses whether every occurrence of a recurring
        ''' activity is deleted.
        ''' </summary>
        Public Sub Delete(ByVal activity As Activity, ByVal accessor As ActivityAccessors.ActivityAccessor, ByVal deleteSeries As Boolean)
            _framework.Delete(activity)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.ActivityAccessors
    Public Interface IAccessorInfoAccess
    End Interface

    Public Class ActivityAccessor
        Public Sub New(ByVal userID As Guid, ByVal userName As String, ByVal info As IAccessorInfoAccess)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Products
    Public Class Product
        Inherits MutableEntity
        Friend Sub New(ByVal framework As ActFramework)
            MyBase.New(framework)
        End Sub
        Public Overrides ReadOnly Property RecordType As RecordType = RecordType.Product
    End Class

    Public Class ProductManager
        Private ReadOnly _framework As ActFramework
        Friend Sub New(ByVal framework As ActFramework)
            _framework = framework
        End Sub

        Public Sub Delete(ByVal products() As Product)
            For Each product As Product In products
                _framework.Delete(product)
            Next
        End Sub
    End Class
End Namespace
