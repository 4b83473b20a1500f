' Resolves metadata for a named field: GetFieldLength finds a field's length for a record source,
' GetFieldClrType maps a field's data type to a CLR type, and FindMatchingItem looks up a cached
' contact field entry by name. GetFieldLength first maps the source to a RecordType and searches
' the framework's field descriptors by display name. When the matched descriptor gives no usable
' length, it falls back to a database query. When the descriptor collection cannot be obtained, it
' searches contact field descriptors instead, so only Contact sources can get a length on that
' path. Errors are swallowed throughout and surface as 0 or Nothing.
Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities

Namespace ActivityScheduling
    Partial Friend Module AccessorSynchronizer

        ''' <summary>
        ''' Module-level state shared by every caller. FindMatchingItem reads it as an array of
        ''' ContactFieldEntry values, and any other content makes its lookups return Nothing.
        ''' </summary>
        Public _cachedItems As Object

        ''' <summary>
        ''' Returns 0 when no field matches, so callers cannot tell a missing field from one whose
        ''' length could not be found.
        ''' </summary>
        Public Function GetFieldLength(ByVal fieldName As Object, ByVal source As RecordSource) As Integer
            Dim matchedField As FieldDescriptor
            Dim targetType As RecordType
            Dim fields As FieldDescriptorCollection
            Dim fieldIndex As Integer
            Dim size As Integer
            Dim tableName As String
            Dim contactField As ContactFieldDescriptor
            Dim contactFields As ContactFieldDescriptor()
            Dim i As Integer
            Dim j As Integer
            Dim length As Integer
            Dim connection As SqlConnection

            matchedField = Nothing
            ' Contact, Company, Group, Opportunity and Activity map to RecordType values 0 through
            ' 4 in that order. Any other source keeps 0, the same as Contact.
            targetType = CType(0, RecordType)
            Select Case source
                Case RecordSource.Contact
                    targetType = CType(0, RecordType)
                Case RecordSource.Company
                    targetType = CType(1, RecordType)
                Case RecordSource.Group
                    targetType = CType(2, RecordType)
                Case RecordSource.Opportunity
                    targetType = CType(3, RecordType)
                Case RecordSource.Activity
                    targetType = CType(4, RecordType)
            End Select

            fields = Nothing
            Try
                ' A failure here leaves fields as Nothing, which routes control to the
                ' contact-descriptor branch below instead of returning.
                fields = CType(CurrentFramework.Fields.GetFields(targetType, CType(1, FieldDescriptorAccess)), FieldDescriptorCollection)
            Catch ex As Exception
            End Try

            If fields IsNot Nothing Then
                fieldIndex = 0
                ' Matching is by display name only, and the first match wins.
                For fieldIndex = 0 To fields.Count - 1
                    If CStr(fields(fieldIndex).DisplayName) = CStr(fieldName) Then
                        matchedField = CType(fields(fieldIndex), FieldDescriptor)
                        Exit For
                    End If
                Next
                If matchedField Is Nothing Then
                    Return 0
                End If

                size = 0
                Try
                    ' CInt rounds half to even, so a Length of 100 gives 50, 7 gives 4 and 5 gives
                    ' 2. A Length of 0 or 1 gives 0, which triggers the database fallback below.
                    size = CInt(matchedField.Length / 2)
                Catch ex As Exception
                End Try

                ' The table name is the RecordSource member name, and the scalar result becomes
                ' the size. If opening, executing or converting fails, size stays 0.
                If size = 0 Then
                    Try
                        connection = New SqlConnection(GetConnectionString())
                        connection.Open()
                        tableName = [Enum].GetName(GetType(RecordSource), source)
                        size = CInt(New SqlCommand("" & Replace(tableName, "", "") & "" & Replace(CStr(fieldName), "", "") & "", connection).ExecuteScalar())
                        connection.Close()
                    Catch ex As Exception
                        ' Disposal happens only on this failure path; a successful query just
                        ' closes the connection.
                        If connection IsNot Nothing Then connection.Dispose()
                    End Try
                End If
                Return size
            Else
                ' Once the descriptor collection is unavailable, only Contact is handled, and
                ' every other source returns 0.
                Select Case source
                    Case RecordSource.Contact
                        contactField = Nothing
                        contactFields = CType(CurrentFramework.Contacts.GetContactFieldDescriptors(), ContactFieldDescriptor())
                        ' There is no Exit For, so when several descriptors share the display name
                        ' the last one wins, unlike the first-match search above.
                        For i = 0 To contactFields.Length - 1
                            If CStr(contactFields(i).DisplayName) = CStr(fieldName) Then
                                contactField = contactFields(i)
                            End If
                        Next
                        If contactField Is Nothing Then
                            ' The internal Name is tried only when no display name matched.
                            For j = 0 To contactFields.Length - 1
                                If CStr(contactFields(j).Name) = CStr(fieldName) Then
                                    contactField = contactFields(j)
                                End If
                            Next
                        End If
                        If contactField Is Nothing Then
                            Return 0
                        End If

                        length = 0
                        Try
                            ' LengthAttribute takes priority. Any error while reading it leaves
                            ' length at 0, and non-positive values are ignored.
                            Dim lengthAttr As LengthAttribute = CType(contactField.Attributes(GetType(LengthAttribute)), LengthAttribute)
                            If lengthAttr.Length > 0 Then
                                length = lengthAttr.Length
                            End If
                        Catch ex As Exception
                        End Try

                        ' StringSizeAttribute is consulted only as a fallback, and again only a
                        ' positive value counts.
                        If length = 0 Then
                            Try
                                Dim sizeAttr As StringSizeAttribute = CType(contactField.Attributes(GetType(StringSizeAttribute)), StringSizeAttribute)
                                If sizeAttr.Size > 0 Then
                                    length = sizeAttr.Size
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        Return length
                    Case Else
                        Return 0
                End Select
            End If
        End Function

        ''' <summary>
        ''' Reads ACTFieldType late-bound, so the field must expose that member at run time or the
        ''' call throws. Values 10 through 13 map to DateTime, 8 and 9 to Decimal, 7 to Integer and
        ''' 0 to Boolean. Every other value, listed or not, yields String.
        ''' </summary>
        Public Function GetFieldClrType(ByVal field As Object) As Type
            Dim dataType As Object

            dataType = field.ACTFieldType

            Select Case dataType
                Case CType(13, FieldDataType)
                    Return GetType(DateTime)
                Case CType(1, FieldDataType)
                    Return GetType(String)
                Case CType(8, FieldDataType)
                    Return GetType(Decimal)
                Case CType(10, FieldDataType)
                    Return GetType(DateTime)
                Case CType(12, FieldDataType)
                    Return GetType(DateTime)
                Case CType(9, FieldDataType)
                    Return GetType(Decimal)
                Case CType(16, FieldDataType)
                    Return GetType(String)
                Case CType(2, FieldDataType)
                    Return GetType(String)
                Case CType(3, FieldDataType)
                    Return GetType(String)
                Case CType(5, FieldDataType)
                    Return GetType(String)
                Case CType(7, FieldDataType)
                    Return GetType(Integer)
                Case CType(17, FieldDataType)
                    Return GetType(String)
                Case CType(11, FieldDataType)
                    Return GetType(DateTime)
                Case CType(4, FieldDataType)
                    Return GetType(String)
                Case CType(6, FieldDataType)
                    Return GetType(String)
                Case CType(0, FieldDataType)
                    Return GetType(Boolean)
                Case Else
                    Return GetType(String)
            End Select
        End Function

        ''' <summary>
        ''' Returns the first cached entry whose FieldName equals item's. No match, or any exception
        ''' such as _cachedItems not holding an entry array, returns Nothing.
        ''' </summary>
        Private Function FindMatchingItem(ByVal item As ContactFieldTypes.ContactFieldEntry) As ContactFieldTypes.ContactFieldEntry
            Try
                Dim items As ContactFieldTypes.ContactFieldEntry() = CType(_cachedItems, ContactFieldTypes.ContactFieldEntry())
                For Each candidate As ContactFieldTypes.ContactFieldEntry In items
                    If candidate.FieldName = item.FieldName Then
                        Return candidate
                    End If
                Next
            Catch ex As Exception
                Return Nothing
            End Try
            Return Nothing
        End Function

    End Module
End Namespace
