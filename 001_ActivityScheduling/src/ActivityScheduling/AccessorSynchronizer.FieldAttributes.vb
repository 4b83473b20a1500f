' Reads and rewrites attributes on a single database field descriptor: the pick-list name and item
' values, length, mask and decimal settings. Every method follows the same path: it casts the
' RecordSource to a RecordType, fetches that type's field collection from CurrentFramework,
' indexes it by fieldName to get a FieldDescriptor, and scans its Attributes for one attribute
' type. The getters keep the last match and fall back to "", Nothing or 0. The setters replace
' each match in place, then save the whole descriptor through Fields.Update between LockDatabase
' and UnlockDatabase.
Imports Act.Framework

Namespace ActivityScheduling
Partial Friend Module AccessorSynchronizer

#Region " Text Functions "

#Region " GetDatabasePickListValue "

    ''' <summary>
    ''' Returns the name of the field's pick list, or "" when the field has no pick-list
    ''' attribute or the lookup throws. If several pick-list attributes exist, the last one wins
    ''' because the loop never exits early.
    ''' </summary>
    Public Function GetPickListName(ByVal fieldName As Object, ByVal source As RecordSource) As String
        Dim recType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim stringval As String
        Dim i As Integer = 0

        recType = CType(source, RecordType)
        ' fields is declared As Object, so fields(fieldName) below is a late-bound call resolved
        ' at run time with whatever object the caller passed as fieldName.
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)
        stringval = ""

        Try
            For i = 0 To (fd.Attributes.Count - 1)
                ' Comparing type-name strings matches only the exact PickListAttribute type; a
                ' subclass of it would not match here.
                If fd.Attributes(i).GetType.ToString = GetType(Act.Framework.Database.PickListAttribute).ToString() Then
                    Try
                        Dim pla As Act.Framework.Database.PickListAttribute = CType(fd.Attributes(i), Act.Framework.Database.PickListAttribute)

                        ' The attribute only carries a list name, and the name returned is read
                        ' back from the framework's PickLists collection. If that lookup throws,
                        ' the inner Catch clears the result even when an earlier attribute had
                        ' already set it.
                        stringval = CurrentFramework.PickLists(pla.Name).Name
                    Catch ex As Exception
                        stringval = ""
                    End Try
                End If
            Next
        Catch ex As Exception
            stringval = ""
        End Try

        Return stringval
    End Function

#End Region

#Region " GetDatabasePickListItems "

    ''' <summary>
    ''' Returns the Value of each item in the field's pick list as a String array, or Nothing when
    ''' no pick-list attribute is found or its lookup throws. As in GetPickListName, the last
    ''' pick-list attribute decides which list is used.
    ''' </summary>
    Public Function GetPickListValues(ByVal fieldName As Object, ByVal source As RecordSource) As String()
        Dim i As Integer
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim pil As Act.Framework.PickLists.PickListItemCollection = Nothing

        i = 0
        Dim recType As RecordType = CType(source, RecordType)
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)
        ' Assigning to the function name sets the default return value, so when the If below is
        ' skipped the caller gets Nothing.
        GetPickListValues = Nothing
        pil = Nothing

        Try
            For i = 0 To (fd.Attributes.Count - 1)
                If fd.Attributes(i).GetType.ToString = GetType(Act.Framework.Database.PickListAttribute).ToString() Then
                    Try
                        Dim pla As Act.Framework.Database.PickListAttribute = CType(fd.Attributes(i), Act.Framework.Database.PickListAttribute)
                        pil = CType(CurrentFramework.PickLists(pla.Name).Items, Act.Framework.PickLists.PickListItemCollection)
                    Catch ex As Exception
                        pil = Nothing
                    End Try
                End If
            Next
        Catch ex As Exception
            pil = Nothing
        End Try

        If pil Is Nothing = False Then
            ' The array's upper bound is Count - 1. For example, a list of 3 items gives labels(2)
            ' with indices 0 to 2, while an empty list gives a zero-length array rather than
            ' Nothing.
            Dim labels(pil.Count - 1) As String
            Dim ub As Integer = (pil.Count - 1)

            For i = 0 To ub
                ' Only each item's Value is kept, and CType converts it to String by the usual VB
                ' conversion rules.
                labels(i) = CType(pil.Item(i).Value, String)
            Next
            GetPickListValues = labels
        End If
    End Function

#End Region

#End Region

#Region " Number Functions "

#Region " SetNumberLength "

    ''' <summary>
    ''' Replaces each LengthAttribute on the field with one holding usersize and saves the
    ''' descriptor. The return value comes from the new attribute, not from the database, and Update
    ''' runs even when no LengthAttribute was found.
    ''' </summary>
    Public Function SetFieldLength(ByVal fieldName As Object, ByVal source As RecordSource, ByVal usersize As Integer) As Integer
        Dim recType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim la As Act.Framework.Database.LengthAttribute
        Dim i As Integer
        Dim ub As Integer

        i = 0
        recType = CType(source, RecordType)
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)

        la = New Act.Framework.Database.LengthAttribute(usersize)

        ub = fd.Attributes.Count - 1
        i = 0
        Do Until i > ub
            ' TypeOf also matches subclasses of LengthAttribute, unlike the type-name string
            ' comparisons used by the other methods in this module.
            If TypeOf fd.Attributes(i) Is Act.Framework.Database.LengthAttribute Then
                ' Assigning by index swaps the element in the descriptor's Attributes collection,
                ' and the same la instance goes into every matching slot.
                fd.Attributes(i) = la
            End If
            i = i + 1
        Loop
        ' The Finally releases the lock even if Update throws, and any such exception still
        ' reaches the caller.
        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
        Try
            CurrentFramework.Fields.Update(fd)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try
        Return la.Length
    End Function

#End Region

#Region " SetNumberMask "

    ''' <summary>
    ''' DirectCast needs maskText to be a String or Nothing; any other type throws
    ''' InvalidCastException before anything is saved.
    ''' </summary>
    Public Function ApplyFieldMask(ByVal fieldName As Object, ByVal source As RecordSource, ByVal maskText As Object) As String
        Dim recType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim mask As Act.Framework.Database.MaskAttribute
        Dim i As Integer
        Dim ub As Integer

        i = 0
        recType = CType(source, RecordType)
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)
        ub = fd.Attributes.Count - 1
        i = 0
        Do Until i > ub
            ' A new MaskAttribute is built for each match. maskText is returned whether or not a
            ' mask attribute existed, so the return value does not show that anything changed.
            If fd.Attributes(i).GetType.ToString = GetType(Act.Framework.Database.MaskAttribute).ToString() Then
                mask = New Act.Framework.Database.MaskAttribute(DirectCast(maskText, String))
                fd.Attributes(i) = mask
            End If
            i = i + 1
        Loop
        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
        Try
            CurrentFramework.Fields.Update(fd)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try
        Return DirectCast(maskText, String)
    End Function

#End Region

#End Region

#Region " Mask Functions "

    ''' <summary>
    ''' Returns the Mask text of the field's last MaskAttribute, or "" when there is none. There is
    ''' no Try here, so an exception from the field lookup or from reading fd goes to the caller.
    ''' </summary>
    Public Function GetFieldMask(ByVal fieldName As Object, ByVal source As RecordSource) As String
        Dim j As Integer
        Dim recType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim past As String
        Dim ub As Integer

        j = 0
        recType = CType(source, RecordType)
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)
        past = ""

        ub = fd.Attributes.Count - 1
        For j = 0 To ub
            If fd.Attributes(j).GetType.ToString = GetType(Act.Framework.Database.MaskAttribute).ToString() Then
                past = CType(CType(fd.Attributes(j), Act.Framework.Database.MaskAttribute).Mask, String)
            End If
        Next

        Return past
    End Function

#End Region

#Region " Decimal Functions "

#Region " SetDecimal "

    ''' <summary>
    ''' Replaces each DecimalPrecisionAttribute with one built from size and rightDigits, then saves
    ''' the descriptor.
    ''' </summary>
    Public Function SetDecimalPrecision(ByVal fieldName As Object, ByVal source As RecordSource, ByVal size As Integer, ByVal rightDigits As Integer) As Integer
        Dim locked As Boolean
        Dim recType As RecordType
        Dim i As Integer
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim da As Act.Framework.Database.DecimalPrecisionAttribute
        Dim ub As Integer

        i = 0
        recType = CType(source, RecordType)
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)
        ub = fd.Attributes.Count - 1
        i = 0
        Do Until i > ub
            If fd.Attributes(i).GetType.ToString() = GetType(Act.Framework.Database.DecimalPrecisionAttribute).ToString Then
                da = New Act.Framework.Database.DecimalPrecisionAttribute(size, rightDigits)
                fd.Attributes(i) = da
            End If
            i = i + 1
        Loop

        ' A failed lock is tolerated here, unlike in the other setters: the Catch leaves locked
        ' False and Update still runs.
        locked = False
        Try
            CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
            locked = True
        Catch ex As Exception
        End Try

        Try
            CurrentFramework.Fields.Update(fd)
        Finally
            ' UnlockDatabase is called only when the lock was taken, and errors from unlocking are
            ' swallowed, while errors from Update still propagate.
            Try
                If locked = True Then CurrentFramework.Database.UnlockDatabase()
            Catch ex As Exception
            End Try
        End Try
        ' Returns the size argument as given, not a value read back from the saved field.
        Return size
    End Function

#End Region

#Region " GetDecimalLength "

    ''' <summary>
    ''' Returns the Length property of the last DecimalPrecisionAttribute, or 0 if the field has
    ''' none. GetDecimalScale reads the Precision property of the same attribute type.
    ''' </summary>
    Public Function GetDecimalPrecision(ByVal fieldName As Object, ByVal source As RecordSource) As Integer
        Dim i As Integer
        Dim recType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim ub As Integer
        Dim x As Integer

        i = 0
        recType = CType(source, RecordType)
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)
        x = 0
        ub = fd.Attributes.Count - 1
        For i = 0 To ub
            If fd.Attributes(i).GetType.ToString() = GetType(Act.Framework.Database.DecimalPrecisionAttribute).ToString Then
                x = CType(fd.Attributes(i), Act.Framework.Database.DecimalPrecisionAttribute).Length
            End If
        Next
        Return x
    End Function

#End Region

#Region " GetDecimalPrecision "

    Public Function GetDecimalScale(ByVal fieldName As Object, ByVal source As RecordSource) As Integer
        Dim recType As RecordType
        Dim fd As Act.Framework.Database.FieldDescriptor
        Dim i As Integer
        Dim ub As Integer
        Dim precision As Integer

        i = 0
        recType = CType(source, RecordType)
        Dim fields As Object = CurrentFramework.Fields.GetFields(recType)
        fd = Nothing
        fd = CType(fields(fieldName), Act.Framework.Database.FieldDescriptor)
        precision = 0
        ub = fd.Attributes.Count - 1
        For i = 0 To ub
            If fd.Attributes(i).GetType.ToString() = GetType(Act.Framework.Database.DecimalPrecisionAttribute).ToString Then
                ' Reads the Precision property. The last matching attribute wins, and 0 is
                ' returned when none exists.
                precision = CType(fd.Attributes(i), Act.Framework.Database.DecimalPrecisionAttribute).Precision
            End If
        Next
        Return precision
    End Function

#End Region

#End Region

End Module
End Namespace
