' Stand-in for the CRM host program (not the host): the record members and session services
' that the project's field and lookup helpers call.
Imports System.ComponentModel
Imports Act.Framework.MutableEntities

Namespace Act.Framework
    ''' <summary>The stand-in keeps no session: there is none to hand out.</summary>
    Public NotInheritable Class Sessions
        Public Shared Function GetCurrentSession() As Object
            Return Nothing
        End Function
    End Class

    ''' <summary>The stand-in keeps no signed-in identity; its connection string is on ActFramework.</summary>
    Public NotInheritable Class Identity
        Public Shared Function GetUser() As Object
            Throw New NotSupportedException("The stand-in keeps no signed-in identity.")
        End Function
    End Class

    Public NotInheritable Class Serialization
        ''' <summary>The exception's type and the first line of its stack trace.</summary>
        Public Shared Function GetMinimalStackTrace(ByVal ex As Exception) As String
            Dim trace As String = If(ex.StackTrace, "")
            Return ex.GetType().Name & ": " & trace.Split(ControlChars.Lf)(0).Trim()
        End Function
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Partial Public MustInherit Class MutableEntity
        ' A record's own slots for custom text and a custom date.
        Public Property CustomData As String = ""
        Public Property CustomDate As Date
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Partial Public Class Contact
        ' The contact's full name, and its name parts.
        Public Property Deleted As String
        Public ReadOnly Property Context As New ContactNameParts
    End Class

    Partial Public Class ContactManager
        Public Function GetContactFieldDescriptors() As ContactFieldDescriptor()
            Return Framework.FieldList.OfType(Of ContactFieldDescriptor)().ToArray()
        End Function
    End Class

    Public Class ContactNameParts
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Class Stage
        Public Property Name As String
    End Class

    ''' <summary>The stand-in has no sales processes, so it has no stages.</summary>
    Public NotInheritable Class Stages
        Public Shared Function Stages(ByVal session As Object) As ArrayList
            Return New ArrayList
        End Function
    End Class

    Public Enum OpportunityStatus
        Open
        ClosedWon
        ClosedLost
        Inactive
    End Enum
End Namespace

Namespace Act.Framework.Activities
    Public Enum ActivityField
        LinkActivityId = 40
        DueDate = 46
    End Enum

    ''' <summary>An activity's days, and its times as text.</summary>
    Partial Public Class Activity
        Public ReadOnly Property StartDate As Date
            Get
                Return CDate(GetValue("Start Date"))
            End Get
        End Property

        Public ReadOnly Property EndDate As Date
            Get
                Return CDate(If(GetValue("End Date"), GetValue("Start Date")))
            End Get
        End Property

        Public ReadOnly Property StartTime As String
            Get
                Return CStr(If(GetValue("Start Time"), ""))
            End Get
        End Property

        Public ReadOnly Property EndTime As String
            Get
                Return CStr(If(GetValue("End Time"), ""))
            End Get
        End Property
    End Class

    Public Class ActivityList
        Inherits System.Collections.ObjectModel.Collection(Of Activity)
        Public Sub New(ByVal items() As Activity, ByVal sort As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            MyBase.New(New List(Of Activity)(items))
        End Sub
    End Class

    Public Class ActivityFieldDescriptor
        Public Sub New(ByVal field As ActivityField)
            Me.Field = field
        End Sub
        Public ReadOnly Property Field As ActivityField
    End Class

    Public Class ActivityInFilterCriteria
        Public Sub New(ByVal field As ActivityFieldDescriptor, ByVal values As Array)
            Me.Field = field
            Me.Values = values
        End Sub
        Public ReadOnly Property Field As ActivityFieldDescriptor
        Public ReadOnly Property Values As Array
    End Class

    Public Class ActivitySortCriteria
        Public Sub New(ByVal field As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            Me.Field = field
            Me.Direction = direction
        End Sub
        Public ReadOnly Property Field As ActivityFieldDescriptor
        Public ReadOnly Property Direction As ListSortDirection
    End Class

    Partial Public Class ActivityManager
        ''' <summary>
        ''' The activities whose days touch the window, by start day. The stand-in's activities have
        ''' no activity links, so the in-filter criteria leave every activity in.
        ''' </summary>
        Public Function GetActivities(ByVal sort As ActivitySortCriteria, ByVal criteria() As ActivityInFilterCriteria, ByVal startDate As Date, ByVal endDate As Date) As ActivityList
            Dim found As List(Of Activity) = _framework.Records(RecordType.Activity).Cast(Of Activity)().Where(Function(a) a.EndDate >= startDate.Date AndAlso a.StartDate <= endDate).OrderBy(Function(a) a.StartDate).ToList()
            If sort.Direction = ListSortDirection.Descending Then found.Reverse()
            Return New ActivityList(found.ToArray(), sort.Field, sort.Direction)
        End Function
    End Class
End Namespace
