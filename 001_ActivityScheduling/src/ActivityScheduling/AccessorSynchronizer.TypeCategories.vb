' Sorts data into the TypeCategory groups of AccessorSynchronizer, either from a System.Type or
' from a runtime value. The two functions are independent and share only the enum, and they
' disagree in places: Double maps to Numeric by type but to FloatingPoint by value.
Imports System.Drawing.Design
Imports BatchUpdater4Act.CommonFunctions
Imports Act.Framework.BaseObjects
Imports System.Reflection

Namespace ActivityScheduling
Partial Friend Module AccessorSynchronizer
#Region " Properties "

    Public Function GetTypeCategory(ByVal e As System.Type) As TypeCategory

        ' Select Case True runs the first Case whose EqualsType test returns True, so order only
        ' matters if EqualsType can match more than one type.
        Select Case True
            Case e.EqualsType(GetType(String), True)
                Return AccessorSynchronizer.TypeCategory.Text
            Case e.EqualsType(GetType(Int32), True)
                Return AccessorSynchronizer.TypeCategory.Numeric
            Case e.EqualsType(GetType(Int64), True)
                Return AccessorSynchronizer.TypeCategory.Numeric
            Case e.EqualsType(GetType(Decimal), True)
                Return AccessorSynchronizer.TypeCategory.Numeric
            Case e.EqualsType(GetType(Byte), True)
                Return AccessorSynchronizer.TypeCategory.Numeric
            Case e.EqualsType(GetType(Single), True)
                Return AccessorSynchronizer.TypeCategory.Numeric
            Case e.EqualsType(GetType(Double), True)
                Return AccessorSynchronizer.TypeCategory.Numeric
            Case e.EqualsType(GetType(DateTime), True)
                Return AccessorSynchronizer.TypeCategory.DateValue
            Case e.EqualsType(GetType(Boolean), True)
                Return AccessorSynchronizer.TypeCategory.Logical
            ' Any type not listed, such as Int16 or Guid, is treated as Text.
            Case Else
                Return AccessorSynchronizer.TypeCategory.Text
        End Select

    End Function

    Public Function GetValueCategory(ByVal e As Object) As TypeCategory

        ' A Nothing argument fails every TypeOf test and ends as Text.
        If TypeOf e Is String Then
            Return AccessorSynchronizer.TypeCategory.Text
        ElseIf TypeOf e Is Integer Then
            Return AccessorSynchronizer.TypeCategory.Numeric
        ElseIf TypeOf e Is Double Then
            Return AccessorSynchronizer.TypeCategory.FloatingPoint
        ElseIf TypeOf e Is Date Then
            Return AccessorSynchronizer.TypeCategory.DateValue
        ElseIf TypeOf e Is Boolean Then
            Return AccessorSynchronizer.TypeCategory.Logical
        Else
            Return AccessorSynchronizer.TypeCategory.Text
        End If

    End Function

#End Region

End Module
End Namespace
