Imports Act.Framework.Lookups
Imports Act.Framework.MetaData

Namespace ActivityScheduling
Partial Module ActivityHelpers

    ''' <summary>
    ''' The table of a field given as "table.column", else the table of the entity's field of that
    ''' name ("" when there is none).
    ''' </summary>
    Public Function GetTableName(ByVal field As Object, ByVal entity As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean, ByVal option3 As Boolean) As String
        Dim spec As String = CStr(field)
        If InStrRev(spec, ".") > 0 Then Return Left(spec, InStrRev(spec, ".") - 1)
        Dim descriptor As Object = GetFieldDescriptor(spec, entity, byDisplayName, ignoreCase)
        Return If(descriptor Is Nothing, "", descriptor.TableName)
    End Function

    ''' <summary>
    ''' The column of a field given as "table.column", else the column of the entity's field of
    ''' that name (the name itself when there is none).
    ''' </summary>
    Public Function GetColumnName(ByVal field As Object, ByVal entity As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean, ByVal option3 As Boolean) As String
        Dim spec As String = CStr(field)
        If InStrRev(spec, ".") > 0 Then Return Mid(spec, InStrRev(spec, ".") + 1)
        Dim descriptor As Object = GetFieldDescriptor(spec, entity, byDisplayName, ignoreCase)
        Return If(descriptor Is Nothing, spec, descriptor.ColumnName)
    End Function

    Public Function ReadCriteria(ByVal framework As Act.Framework.ActFramework, ByVal descriptor As Object) As CriteriaColumn
        Return framework.Lookups.GetCriteriaColumn(descriptor)
    End Function

    Public Sub WriteEndLine(ByVal criteria As Criteria, ByVal logicalOperator As LogicalOperator)
        criteria.LogicalOperator = logicalOperator
    End Sub

    Public Function ToBase(ByVal value As Object) As String
        Return LCase(Trim(CStr(value)))
    End Function

    ''' <summary>The filter criteria out of a list of criteria and sort criteria.</summary>
    Friend Function AddArray(ByVal items As ArrayList, ByVal option1 As Boolean, ByVal option2 As Boolean, ByVal option3 As Boolean) As Object
        Return items.OfType(Of Criteria)().ToArray()
    End Function

    ''' <summary>The criteria columns of every field of the entity; none without one.</summary>
    Public Function GetEntityFieldDescriptors(ByVal framework As Act.Framework.ActFramework, ByVal entity As Entity) As CriteriaColumn()
        If entity Is Nothing Then Return New CriteriaColumn() {}
        Dim columns As New List(Of CriteriaColumn)
        For Each field As Act.Framework.Database.FieldDescriptor In framework.Fields.GetFields(entity.RecordType)
            columns.Add(framework.Lookups.GetCriteriaColumn(field))
        Next
        Return columns.ToArray()
    End Function

End Module
End Namespace
