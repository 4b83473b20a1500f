Namespace ActivityScheduling
Partial Module ActivityHelpers

    ''' <summary>The kind of record a process works on (9: activities).</summary>
    Public Enum ProcessContext
        Contact = 0
        Company = 1
        Group = 2
        Opportunity = 3
        Activity = 9
    End Enum

    Public Class SplitOptions
        Public Enum SplitMode
            None
        End Enum
    End Class

    ' The activities registered, each for one kind of record.
    Private ReadOnly _registeredActivities As New Dictionary(Of String, ProcessContext)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Splits a comma-separated list of names. trimItems trims each name; removeEmpty drops the
    ''' blank ones.
    ''' </summary>
    Public Function SplitNames(ByVal names As String, ByVal mode As SplitOptions.SplitMode, ByVal trimItems As Boolean, ByVal removeEmpty As Boolean) As String()
        Dim items As New List(Of String)
        For Each item As String In Split(names, ",")
            If trimItems Then item = Trim(item)
            If Not (removeEmpty And item = "") Then items.Add(item)
        Next
        Return items.ToArray()
    End Function

    ''' <summary>Registers an activity for a kind of record, given by its ProcessContext number.</summary>
    Public Function RegisterActivity(ByVal name As String, ByVal contextCode As String, ByVal replace As Boolean, ByVal option2 As Boolean) As Boolean
        If _registeredActivities.ContainsKey(name) And Not replace Then Return False
        _registeredActivities(name) = CType(CInt(contextCode), ProcessContext)
        Return True
    End Function

    ''' <summary>Whether the activity may start on this kind of record: it is registered for it.</summary>
    Public Function StartActivity(ByVal name As String, ByVal context As ProcessContext, ByVal note As String) As Boolean
        Return _registeredActivities.ContainsKey(name) AndAlso _registeredActivities(name) = context
    End Function

End Module
End Namespace
