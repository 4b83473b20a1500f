Namespace DataAccess

    ''' <summary>
    ''' Base of the nodes of a script tree.
    ''' </summary>
    Friend MustInherit Class ScriptNode
    End Class

    Friend Class MetadataInfo
    End Class

    ''' <summary>
    ''' None is the only value, and it is the default that ScriptContext's constructor assigns.
    ''' </summary>
    Friend Enum ScopeInfo
        None
    End Enum

    ''' <summary>
    ''' Node contract: child list, parent link, text fields, scope and enabled flag; ScriptContext
    ''' backs each with a private field.
    ''' </summary>
    Friend Interface INode
        Property Children As List(Of ScriptNode)
        Property Name As String
        Property Metadata As MetadataInfo
        Property Key As String
        Property Title As String
        Property Comment As String
        Property Scope As ScopeInfo
        Property Parent As ScriptNode
        Property IsEnabled As Boolean
    End Interface

End Namespace
