' Stand-in for the CRM host program (not the host): the members that only the add-in's record,
' field and opportunity helpers (AccessorSynchronizer) call. Written from those calls.
Imports System.Reflection
Imports Act.Framework.Users

Namespace Act.Framework.MutableEntities
    ''' <summary>A record read through a member with no name gives its ID.</summary>
    <DefaultMember("ID")>
    Partial Public MustInherit Class MutableEntity
    End Class
End Namespace

Namespace Act.Framework.Database
    Partial Public Class FieldDescriptor
        ' Options and a note that a field definition may carry.
        Public Property IsUnique As Boolean
        Public Property IsIndexed As Boolean
        Public Property Comment As String = ""
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    ''' <summary>A sales process: its name and its stages in order.</summary>
    Public Class Process
        Private ReadOnly _stages() As Stage

        Public Sub New(ByVal name As String, ByVal ParamArray stages() As String)
            Me.Name = name
            _stages = Array.ConvertAll(stages, Function(s) New Stage With {.Name = s})
        End Sub

        Public ReadOnly Property Name As String

        Public Function GetStages() As Stage()
            Return _stages
        End Function
    End Class

    Partial Public Class OpportunityManager
        ''' <summary>The sales processes; the data file holds none, a session may add them.</summary>
        Public ReadOnly Property Processes As New List(Of Process)

        Public Function GetProcesses() As Process()
            Return Processes.ToArray()
        End Function
    End Class

    Partial Public Class Opportunity
        ''' <summary>Makes the user the opportunity's manager.</summary>
        Public Sub UpdateContactGuid(ByVal user As User, ByVal since As Date)
            RecordManager = user
        End Sub
    End Class
End Namespace
