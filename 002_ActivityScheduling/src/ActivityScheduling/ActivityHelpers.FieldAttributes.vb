' Reads and rewrites attributes of one field's descriptor: pick list, length, mask, decimal
' precision and scale, and default value. Each function gets the record type from the process
' context, looks up the field descriptor by name, and scans the descriptor's attribute list.
' Getters return the value of the last matching attribute, or fall back to an empty string, zero
' or Nothing. Setters replace matching attributes in place, save the whole descriptor with
' UpdateField while the database is locked, and release the lock in a Finally block once it has
' been taken.
Imports Act.Framework

Namespace ActivityScheduling
Partial Friend Module ActivityHelpers

    ''' <summary>
    ''' Returns the name of the pick list linked to the field. Returns an empty string when the
    ''' field has no pick-list attribute or when the pick-list lookup throws. The field lookup sits
    ''' outside the Try, so its exceptions reach the caller.
    ''' </summary>
    Public Function GetPickListName(ByVal fieldName As Object, ByVal context As ProcessContext) As String
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim result As String

        RecType = GetRecordType(context)
        ' fieldName is the key into the fields of the record type picked from the process context.
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)
        result = ""

        Try
            Dim pla As Act.Framework.Database.PickListAttribute
            For i = 0 To fd.Attributes.Count - 1
                ' Comparing the full type name matches only that exact class, so a subclass of
                ' PickListAttribute is skipped. The loop does not exit on a match, so when there
                ' are several such attributes the last one decides the result.
                If fd.Attributes(i).GetType.ToString = "Act.Framework.Database.PickListAttribute" Then
                    Try
                        pla = CType(fd.Attributes(i), Act.Framework.Database.PickListAttribute)
                        result = CurrentFramework.PickLists.GetPickList(pla.PickList).Name
                    Catch ex As Exception
                        ' A failed pick-list lookup resets the name, but the loop keeps going, so
                        ' a later matching attribute can still supply one.
                        result = ""
                    End Try
                End If
            Next

        Catch ex As Exception
            result = ""
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns each item's Value as a string, in pick-list order. Returns Nothing when no pick-list
    ''' attribute is found or its lookup fails, so callers must tell Nothing apart from an empty
    ''' array.
    ''' </summary>
    Public Function GetPickListValues(ByVal fieldName As Object, ByVal context As ProcessContext) As String()
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim result As String()
        Dim plic As Act.Framework.PickLists.PickListItemCollection

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)
        result = Nothing
        plic = Nothing

        Try
            Dim pla As Act.Framework.Database.PickListAttribute
            For i = 0 To fd.Attributes.Count - 1
                If fd.Attributes(i).GetType.ToString = "Act.Framework.Database.PickListAttribute" Then
                    Try
                        pla = CType(fd.Attributes(i), Act.Framework.Database.PickListAttribute)
                        plic = CurrentFramework.PickLists.GetPickList(pla.PickList).Items
                    Catch ex As Exception
                        plic = Nothing
                    End Try
                End If
            Next

        Catch ex As Exception
            plic = Nothing
        End Try

        If plic Is Nothing Then
            Return result
        End If

        ' ReDim takes the upper bound, hence Count - 1. Three items give result(0) through
        ' result(2), and an empty pick list gives a zero-length array rather than Nothing.
        ReDim result(plic.Count - 1)

        For i = 0 To plic.Count - 1
            result(i) = CStr(plic(i).Value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Replaces every LengthAttribute on the field with one built from length, then saves the
    ''' descriptor. A field with no length attribute is still saved unchanged, and the call still
    ''' returns length.
    ''' </summary>
    Public Function SetFieldLength(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal length As Integer) As Integer
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim la As Act.Framework.Database.LengthAttribute

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)
        la = New Act.Framework.Database.LengthAttribute(length)

        For i = 0 To fd.Attributes.Count - 1
            ' TypeOf also matches classes derived from LengthAttribute, unlike the exact type-name
            ' comparison used by most of the other functions.
            If TypeOf fd.Attributes(i) Is Act.Framework.Database.LengthAttribute Then
                fd.Attributes(i) = la
            End If
        Next

        ' The lock is taken before the Try. If LockDatabase throws, UpdateField is never called
        ' and no unlock is attempted.
        CurrentFramework.Database.LockDatabase(CType(6, Act.Framework.DatabaseLockReason))
        Try
            CurrentFramework.Fields.UpdateField(fd)
        Finally
            ' Finally releases the lock even when UpdateField throws, and that exception still
            ' reaches the caller.
            CurrentFramework.Database.UnlockDatabase()
        End Try

        ' Returns the requested length, not a value read back from the database.
        Return la.Length
    End Function

    ''' <summary>
    ''' Replaces the field's mask attribute with one built from mask, then saves the descriptor. No
    ''' attribute is added when the field has none, yet the descriptor is still saved and mask is
    ''' still returned.
    ''' </summary>
    Public Function ApplyMask(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal mask As Object) As String
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim ma As Act.Framework.Database.MaskAttribute

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)

        For i = 0 To fd.Attributes.Count - 1
            If fd.Attributes(i).GetType.ToString = "Act.Framework.Database.MaskAttribute" Then
                ' DirectCast needs mask to be a String or Nothing. Any other type throws
                ' InvalidCastException.
                ma = New Act.Framework.Database.MaskAttribute(DirectCast(mask, String))
                fd.Attributes(i) = ma
            End If
        Next

        CurrentFramework.Database.LockDatabase(CType(6, Act.Framework.DatabaseLockReason))
        Try
            CurrentFramework.Fields.UpdateField(fd)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        ' A non-string mask throws here even when no mask attribute was found and the earlier cast
        ' never ran, and by then the descriptor has already been saved.
        Return DirectCast(mask, String)
    End Function

    ''' <summary>
    ''' Returns the Mask text of the last mask attribute, or an empty string when the field has
    ''' none.
    ''' </summary>
    Public Function GetMaskValue(ByVal fieldName As Object, ByVal context As ProcessContext) As String
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim result As String

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)
        result = ""

        For i = 0 To fd.Attributes.Count - 1
            If fd.Attributes(i).GetType.ToString = "Act.Framework.Database.MaskAttribute" Then
                result = CType(fd.Attributes(i), Act.Framework.Database.MaskAttribute).Mask
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Unlike the other setters, this one swallows a failure to take the lock, and the update goes
    ''' ahead without it.
    ''' </summary>
    Public Function ApplyDecimalPrecision(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal places As Integer, ByVal scale As Integer) As Integer
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim da As Act.Framework.Database.DecimalPrecisionAttribute
        Dim WasLocked As Boolean

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)

        For i = 0 To fd.Attributes.Count - 1
            If fd.Attributes(i).GetType.ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then
                ' places and scale are passed to the constructor in that order. A field without this
                ' attribute gets no new one.
                da = New Act.Framework.Database.DecimalPrecisionAttribute(places, scale)
                fd.Attributes(i) = da
            End If
        Next

        WasLocked = False

        Try
            CurrentFramework.Database.LockDatabase(CType(6, Act.Framework.DatabaseLockReason))
            ' WasLocked is set only after LockDatabase returns, so the Finally block unlocks only
            ' a lock that this call actually took.
            WasLocked = True
        Catch ex As Exception
        End Try

        Try
            CurrentFramework.Fields.UpdateField(fd)
        Finally
            ' Errors from UnlockDatabase are discarded so that they cannot replace an exception
            ' thrown by UpdateField.
            Try
                If WasLocked Then
                    CurrentFramework.Database.UnlockDatabase()
                End If
            Catch ex As Exception
            End Try
        End Try

        ' Only places is returned. The scale is not echoed back.
        Return places
    End Function

    ''' <summary>
    ''' Reads MaxDecimalPlaces from the last DecimalPrecisionAttribute and returns 0 when there is
    ''' none. A result of 0 therefore cannot tell a missing attribute apart from a zero setting.
    ''' </summary>
    Public Function GetDecimalPrecision(ByVal fieldName As Object, ByVal context As ProcessContext) As Integer
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim Count As Integer

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)
        Count = 0

        For i = 0 To fd.Attributes.Count - 1
            If fd.Attributes(i).GetType.ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then
                Count = CType(fd.Attributes(i), Act.Framework.Database.DecimalPrecisionAttribute).MaxDecimalPlaces
            End If
        Next

        Return Count
    End Function

    ''' <summary>
    ''' Uses the same scan as GetDecimalPrecision but reads Scale instead. It also returns 0 when
    ''' the field has no DecimalPrecisionAttribute.
    ''' </summary>
    Public Function GetDecimalScale(ByVal fieldName As Object, ByVal context As ProcessContext) As Integer
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim Count As Integer

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)
        Count = 0

        For i = 0 To fd.Attributes.Count - 1
            If fd.Attributes(i).GetType.ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then
                Count = CType(fd.Attributes(i), Act.Framework.Database.DecimalPrecisionAttribute).Scale
            End If
        Next

        Return Count
    End Function

    ''' <summary>
    ''' Replaces any DefaultValueAttribute with one holding value, using TypeOf, so subclasses also
    ''' match. It then saves the descriptor under the lock and returns value as a String. value must
    ''' be a String or Nothing, or the cast throws.
    ''' </summary>
    Public Function ApplyDefaultValue(ByVal fieldName As Object, ByVal context As ProcessContext, ByVal value As Object) As String
        Dim i As Integer = 0
        Dim RecType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim da As Act.Framework.Database.DefaultValueAttribute

        RecType = GetRecordType(context)
        fd = CurrentFramework.Fields.GetFields(RecType)(fieldName)

        For i = 0 To fd.Attributes.Count - 1
            If TypeOf fd.Attributes(i) Is Act.Framework.Database.DefaultValueAttribute Then
                da = New Act.Framework.Database.DefaultValueAttribute(DirectCast(value, String))
                fd.Attributes(i) = da
            End If
        Next

        CurrentFramework.Database.LockDatabase(CType(6, Act.Framework.DatabaseLockReason))
        Try
            CurrentFramework.Fields.UpdateField(fd)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        Return DirectCast(value, String)
    End Function

End Module
End Namespace
