' Reports field metadata for the scheduling code: the maximum text length of a named field in a
' process context, the CLR type matching a field's data type, and a by-name lookup of a catalog
' entry in the module-level CachedEntries. GetMaxFieldLength tries sources in order: the framework
' field descriptors for the mapped record type, then a database query over a connection from
' GetConnectionString, and, only when the descriptors can't be read, the contact field
' descriptors' attributes. Most lookups sit in Try blocks that discard errors, so a failed source
' yields 0 or Nothing instead of an exception.
Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Database

Namespace ActivityScheduling
    Partial Friend Module ActivityHelpers

        ''' <summary>
        ''' Declared as Object, but FindMatchingEntry casts it to a CatalogEntry array, so it must
        ''' hold one for any lookup to succeed.
        ''' </summary>
        Public CachedEntries As Object

        ''' <summary>
        ''' Returns 0 when the field isn't found or when no source yields a nonzero length.
        ''' </summary>
        Public Function GetMaxFieldLength(ByVal fieldName As Object, ByVal context As ProcessContext) As Integer
            Dim field As Act.Framework.Database.FieldDescriptor = Nothing
            Dim recType As RecordType = CType(0, RecordType)
            Dim fields As FieldDescriptorCollection
            Dim maxLength As Integer
            Dim tableName As String
            Dim contactField As ContactFieldDescriptor
            Dim contactFields() As ContactFieldDescriptor
            Dim length As Integer

            ' Activity maps to record type 4, and any unlisted context stays at record type 0.
            Select Case context
                Case ProcessContext.Contact
                    recType = CType(0, RecordType)
                Case ProcessContext.Company
                    recType = CType(1, RecordType)
                Case ProcessContext.Group
                    recType = CType(2, RecordType)
                Case ProcessContext.Opportunity
                    recType = CType(3, RecordType)
                Case ProcessContext.Activity
                    recType = CType(4, RecordType)
            End Select

            ' If GetFields throws, fields stays Nothing and the Else branch runs the
            ' contact-descriptor fallback.
            fields = Nothing
            Try
                fields = CType(CurrentFramework.Fields.GetFields(recType, CType(1, FieldDescriptorAccess)), FieldDescriptorCollection)
            Catch ex As Exception
            End Try

            If fields IsNot Nothing Then
                ' The loop exits on the first descriptor whose Name matches.
                For i As Integer = 0 To fields.Count - 1
                    If CStr(fields(i).Name) = CStr(fieldName) Then
                        field = CType(fields(i), Act.Framework.Database.FieldDescriptor)
                        Exit For
                    End If
                Next

                If field Is Nothing Then
                    Return 0
                End If

                maxLength = 0
                Try
                    ' The descriptor length is halved and rounded by CInt. A length of 100 gives
                    ' 50, but a length of 1 gives 0.5, which rounds to 0 and falls through to the
                    ' database query.
                    maxLength = CInt(field.Length / 2)
                Catch ex As Exception
                End Try
                If maxLength <> 0 Then
                    Return maxLength
                End If

                Try
                    Using connection As New SqlConnection(GetConnectionString())
                    connection.Open()
                    ' The table name is the enum member name of the context, for example
                    ' "Contact". Single quotes in both names are doubled so they can sit inside
                    ' SQL string literals.
                    tableName = [Enum].GetName(GetType(ProcessContext), context)
                    ' A DBNull result or any query failure leaves maxLength at 0, which is then
                    ' returned.
                    maxLength = CInt(New SqlCommand(String.Concat(New String() {"QUERY_PART_1", Replace(tableName, "'", "''"), "QUERY_PART_2", Replace(CStr(fieldName), "'", "''"), "'"}), connection).ExecuteScalar())
                    connection.Close()
                    End Using
                Catch ex As Exception
                End Try
                Return maxLength
            Else
                ' This fallback handles only the Contact context. Every other context returns 0.
                Select Case context
                    Case ProcessContext.Contact
                        contactField = Nothing
                        contactFields = CType(CurrentFramework.Contacts.GetContactFieldDescriptors(), ContactFieldDescriptor())
                        ' There is no Exit For here, so the last descriptor with a matching Name
                        ' wins, unlike the first-match loop above.
                        For j As Integer = 0 To contactFields.Length - 1
                            If CStr(contactFields(j).Name) = CStr(fieldName) Then
                                contactField = contactFields(j)
                            End If
                        Next

                        If contactField Is Nothing Then
                            ' Display names are tried only when no internal name matched.
                            For k As Integer = 0 To contactFields.Length - 1
                                If CStr(contactFields(k).DisplayName) = CStr(fieldName) Then
                                    contactField = contactFields(k)
                                End If
                            Next
                        End If

                        If contactField Is Nothing Then
                            Return 0
                        End If

                        length = 0
                        Try
                            ' When the property has no LengthAttribute, GetCustomAttribute returns
                            ' Nothing. The member access then throws, the Catch swallows it, and
                            ' length stays 0.
                            Dim lengthAttr As LengthAttribute = CType(Attribute.GetCustomAttribute(contactField.PropertyInfo, GetType(LengthAttribute)), LengthAttribute)
                            If lengthAttr.Length > 0 Then
                                length = lengthAttr.Length
                            End If
                        Catch ex As Exception
                        End Try
                        If length <> 0 Then
                            Return length
                        End If

                        Try
                            ' StringSizeAttribute is the second source. If neither attribute gives
                            ' a positive value, the method returns 0.
                            Dim sizeAttr As Act.Framework.MutableEntities.StringSizeAttribute = CType(Attribute.GetCustomAttribute(contactField.PropertyInfo, GetType(Act.Framework.MutableEntities.StringSizeAttribute)), Act.Framework.MutableEntities.StringSizeAttribute)
                            If sizeAttr.Size > 0 Then
                                length = sizeAttr.Size
                            End If
                        Catch ex As Exception
                        End Try
                        Return length
                    Case Else
                        Return 0
                End Select
            End If
        End Function

        ''' <summary>
        ''' The field is late-bound, so any object exposing ACTFieldType works. The listed codes map
        ''' to DateTime, Decimal, Integer or Boolean, and every other code, listed or not, falls
        ''' back to String.
        ''' </summary>
        Public Function GetClrType(ByVal field As Object) As System.Type
            Dim result As System.Type = Nothing

            Select Case field.ACTFieldType
                Case CType(13, FieldDataType)
                    result = GetType(DateTime)
                Case CType(1, FieldDataType)
                    result = GetType(String)
                Case CType(8, FieldDataType)
                    result = GetType(Decimal)
                Case CType(10, FieldDataType)
                    result = GetType(DateTime)
                Case CType(12, FieldDataType)
                    result = GetType(DateTime)
                Case CType(9, FieldDataType)
                    result = GetType(Decimal)
                Case CType(16, FieldDataType)
                    result = GetType(String)
                Case CType(2, FieldDataType)
                    result = GetType(String)
                Case CType(3, FieldDataType)
                    result = GetType(String)
                Case CType(5, FieldDataType)
                    result = GetType(String)
                Case CType(7, FieldDataType)
                    result = GetType(Integer)
                Case CType(17, FieldDataType)
                    result = GetType(String)
                Case CType(11, FieldDataType)
                    result = GetType(DateTime)
                Case CType(4, FieldDataType)
                    result = GetType(String)
                Case CType(6, FieldDataType)
                    result = GetType(String)
                Case CType(0, FieldDataType)
                    result = GetType(Boolean)
                Case Else
                    result = GetType(String)
            End Select

            Return result
        End Function

        ''' <summary>
        ''' Returns the first cached entry with the same Name. If CachedEntries is Nothing or not a
        ''' CatalogEntry array, the exception is caught and Nothing is returned, the same result as
        ''' no match.
        ''' </summary>
        Private Function FindMatchingEntry(ByVal entry As EntryCatalog.CatalogEntry) As EntryCatalog.CatalogEntry
            Try
                Dim entries() As EntryCatalog.CatalogEntry = CType(CachedEntries, EntryCatalog.CatalogEntry())
                For Each candidate As EntryCatalog.CatalogEntry In entries
                    If candidate.Name = entry.Name Then
                        Return candidate
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Module
End Namespace
