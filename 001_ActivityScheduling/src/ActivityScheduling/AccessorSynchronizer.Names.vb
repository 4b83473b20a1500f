Namespace ActivityScheduling
    Partial Friend Module AccessorSynchronizer

        'The host's table of a field, given its display name and the record type it belongs to
        Public Function GetTableName(ByVal fieldName As String, ByVal domain As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean) As String
            Return FindField(fieldName, domain).TableName
        End Function

        'The host's column of a field, given its display name and the record type it belongs to
        Public Function GetColumnName(ByVal fieldName As String, ByVal domain As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean) As String
            Return FindField(fieldName, domain).ColumnName
        End Function

        Private Function FindField(ByVal fieldName As String, ByVal domain As String) As Act.Framework.Database.FieldDescriptor
            Dim recordType As Act.Framework.RecordType = CType([Enum].Parse(GetType(Act.Framework.RecordType), domain, True), Act.Framework.RecordType)
            For Each field As Act.Framework.Database.FieldDescriptor In CurrentFramework.Fields.GetFields(recordType)
                If String.Equals(field.DisplayName, fieldName, StringComparison.OrdinalIgnoreCase) Then Return field
            Next
            Throw New ArgumentException(fieldName)
        End Function

    End Module
End Namespace
