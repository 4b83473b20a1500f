' Turns parallel late-bound arrays of field names, values, logical operators, comparison operators
' and bracket counts into Criteria rows, either returned as an array or run through a GroupLookup
' to fetch groups. Each index n across the arrays describes one row, so every array must have at
' least as many elements as fieldNames. BuildCriteria resolves each name to a contact field column
' or, for names carrying certain markers, to one of the columns GetFilterableColumns returns.
' BuildGroupList always builds a SmartFieldCriteriaColumn from the name's table and column parts.
' Both turn empty values into isNull tests and cut text values to the field's declared length.
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.MetaData
Imports Act.Shared.Collections

Namespace ActivityScheduling
Partial Module ActivityHelpers

#Region "Lookups"


	''' <summary>
	''' Returns one Criteria per field name, or Nothing when a field name is blank or an exception
	''' is caught. strFieldName is updated before each risky step, so the error box names the stage
	''' and field being processed when the failure happened.
	''' </summary>
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function BuildCriteria(ByVal fieldNames As Object, ByVal values As Object, ByVal logicalOperators As Object, ByVal operators As Object, ByVal openBrackets As Object, ByVal closeBrackets As Object, Optional ByVal sortCriteria() As SortCriteria = Nothing) As Criteria()
		Dim column As CriteriaColumn
		Dim criteriaList As Criteria()
		Dim strFieldName As String = StringTable.Lookup(8900)

		' The array is sized from fieldNames, and rows skipped further down keep a Nothing entry
		' at their index.
		criteriaList = New Criteria(fieldNames.Length - 1) {}

		Try
			strFieldName = StringTable.Lookup(7410)

			Dim value As Object

			For n As Integer = 0 To fieldNames.Length - 1 Step 1

				strFieldName = StringTable.Lookup(7464) & CStr(fieldNames(n))

				' A blank or whitespace-only name abandons the whole build: Exit Try jumps past
				' the rest, and the function returns Nothing even if earlier rows were fine.
				If Trim(CStr(fieldNames(n))) = "" Then
					BuildCriteria = Nothing
					Exit Try
				End If

				column = Nothing

				' Names that contain the first marker or begin with the four-character prefix take
				' the Else branch and are matched against the filterable columns instead of the
				' contact field descriptors.
				If Not CStr(fieldNames(n)).Contains(StringTable.Lookup(9402)) And Mid(CStr(fieldNames(n)), 1, 4) <> StringTable.Lookup(9426) Then
					Dim descriptor As ContactFieldDescriptor = CType(GetFieldDescriptor(CStr(fieldNames(n)), StringTable.Lookup(2868), False, True), ContactFieldDescriptor)
					If Not descriptor Is Nothing Then column = ReadCriteria(CurrentFramework, descriptor)


					' When no descriptor-based column exists, the name is split into table and
					' column parts and wrapped in a SmartFieldCriteriaColumn.
					If column Is Nothing Then
						Dim fieldPart As String = GetColumnName(fieldNames(n), StringTable.Lookup(2868), True, False, False)
						Dim tablePart As String = GetTableName(fieldNames(n), StringTable.Lookup(2868), True, False, False)

						strFieldName = StringTable.Lookup(7578) & tablePart & StringTable.Lookup(7622) & fieldPart

						column = New SmartFieldCriteriaColumn(CurrentFramework, tablePart, fieldPart, True)
					End If

					strFieldName = StringTable.Lookup(7636) & CStr(n) & StringTable.Lookup(3668)

					' Operators 100 and 101 need no operand, so the value becomes isNull. An empty
					' value also becomes isNull, and its operator is rewritten to 101 in the
					' caller's operators array, which the Criteria built below then reads.
					If operators(n) = 100 Or operators(n) = 101 Then
						value = ValueEnum.isNull
					ElseIf Len(Trim(CStr(values(n)))) = 0 Then
						value = ValueEnum.isNull
						If Not operators(n) = 100 Then
							operators(n) = 101
						End If
					Else
						If Not descriptor Is Nothing Then
							' Field type 0 is handled as a flag: CBool gives intoperand for true
							' and stringoperand for false, and the chosen operand is written back
							' into values(n), ignoring failures. A value CBool cannot convert,
							' such as "abc", throws into the outer Catch.
							If descriptor.EntityFieldType = 0 Then
								If CBool(values(n)) Then
									value = ValueEnum.intoperand
								Else
									value = ValueEnum.stringoperand
								End If

								Try
									values(n) = value
								Catch ex As Exception
								End Try

							Else
								' Dates become their string form. Other values are cut to the
								' field's declared length when it is positive, so length 5 turns
								' "Portland" into "Portl", while shorter text passes through
								' whole.
								If TypeOf values(n) Is Date Or TypeOf values(n) Is DateTime Then
									value = CDate(values(n)).ToString
								ElseIf TypeOf values(n) Is String Then
									If column.FieldDescriptor.Length > 0 Then
										value = Mid(values(n), 1, column.FieldDescriptor.Length)
									Else
										value = (values(n))
									End If
								Else
									If column.FieldDescriptor.Length > 0 Then
										value = Mid((values(n)), 1, column.FieldDescriptor.Length)
									Else
										value = CStr(values(n))
									End If
								End If
							End If
						Else
							' With no descriptor, the value becomes the sentinel string that the
							' check before Criteria creation looks for, so this row's slot stays
							' Nothing.
							value = StringTable.Lookup(9438)
						End If
					End If
				Else
					' The first filterable column whose trimmed field name or display name equals
					' the given name after ToBase is used. With no match, column stays Nothing.
					For Each col As CriteriaColumn In GetFilterableColumns()
						If ToBase(Trim(col.FieldName)) = ToBase(fieldNames(n)) Or ToBase(col.FieldDescriptor.DisplayName) = ToBase(fieldNames(n)) Then
							column = col
							Exit For
						End If
					Next col

					value = CStr(values(n))
				End If

				' Rows carrying the sentinel value are skipped, which leaves a Nothing entry at
				' that index.
				If CStr(value) <> StringTable.Lookup(9438) Then
					criteriaList(n) = New Criteria(CType(logicalOperators(n), LogicalOperator), openBrackets(n), closeBrackets(n), column, CType(operators(n), OperatorEnum), value)
				End If
			Next

			Try
				' The last entry is passed to WriteEndLine with LogicalOperator.None, and any
				' exception there is ignored so the list is still returned.
				WriteEndLine(criteriaList(criteriaList.Length - 1), LogicalOperator.None)
			Catch ex As Exception
			End Try

			BuildCriteria = criteriaList

		Catch ex As Exception
			' Collects a text dump of each row's inputs for the error box.
			Dim strCriteria As String = ""

			' A collection shorter than fieldNames ends the list at the rows it has.
			Try
				For n As Integer = 0 To criteriaList.Length - 1 Step 1
					strCriteria &= StringTable.Lookup(7780) & CStr(n) & StringTable.Lookup(7802) & CType(logicalOperators(n), LogicalOperator).ToString & StringTable.Lookup(7840) & CStr(openBrackets(n)) & StringTable.Lookup(7850) & CStr(closeBrackets(n)) & StringTable.Lookup(7862) & CStr(fieldNames(n)) & StringTable.Lookup(2986) & CType(operators(n), OperatorEnum).ToString & StringTable.Lookup(2986) & values(n) & StringTable.Lookup(3668) & StringTable.Lookup(2064)
				Next
			Catch lx As Exception
			End Try

			' The box shows the error, the stage recorded in strFieldName, the row dump, the row
			' count and the stack trace. If the box cannot be shown, the original exception is
			' rethrown instead of returning Nothing.
			Try
				MsgBox(StringTable.Lookup(9342) & ex.Message & StringTable.Lookup(4014) & strFieldName & StringTable.Lookup(2064) & strCriteria & StringTable.Lookup(7872) & CStr(criteriaList.Length) & StringTable.Lookup(9458) & ex.StackTrace)
			Catch tx As Exception
				Throw ex
			End Try

			BuildCriteria = Nothing
		End Try
	End Function

	''' <summary>
	''' Loads the field descriptors of the entity configuration found by its singular name. It keeps
	''' only those whose FieldName contains either of two markers, in their original order.
	''' BuildCriteria scans this list for names it does not resolve as contact fields.
	''' </summary>
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function GetFilterableColumns() As CriteriaColumn()
		Dim resultFields() As CriteriaColumn

		Dim entityConfig As Entity = CType(EntityConfigurations.GetByNameSingular(StringTable.Lookup(1376)), Entity)

		resultFields = GetEntityFieldDescriptors(CurrentFramework, entityConfig)

		Dim resultFieldsList As New List(Of CriteriaColumn)

		For n As Integer = 0 To resultFields.Length - 1 Step 1
			If resultFields(n).FieldName.Contains(StringTable.Lookup(9014)) Or resultFields(n).FieldName.Contains(StringTable.Lookup(9498)) Then
				resultFieldsList.Add(resultFields(n))
			End If
		Next

		Return resultFieldsList.ToArray()

	End Function
#End Region

#Region "Groups"

	''' <summary>
	''' Builds one Criteria per field name, always with a SmartFieldCriteriaColumn, and hands the
	''' array to a GroupLookup. The GetGroups result is returned, sorted by sortCriteria when given.
	''' Unlike BuildCriteria, no row is skipped and exceptions reach the caller.
	''' </summary>
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function BuildGroupList(ByVal fieldNames As Object, ByVal values As Object, ByVal logicalOperators As Object, ByVal operators As Object, ByVal openBrackets As Object, ByVal closeBrackets As Object, Optional ByVal sortCriteria() As SortCriteria = Nothing) As GroupList
		Dim column As CriteriaColumn
		Dim criteriaList As Criteria()
		Dim lookup As GroupLookup

		Dim strFieldName As String = ""

		criteriaList = New Criteria(fieldNames.Length - 1) {}

		Dim fieldPart As String
		Dim tablePart As String
		Dim maxLength As Integer = 0

		For z As Integer = 0 To fieldNames.Length - 1 Step 1

			strFieldName = StringTable.Lookup(7464) & fieldNames(z)

			fieldPart = GetColumnName(fieldNames(z), StringTable.Lookup(9508), False, False, False)
			tablePart = GetTableName(fieldNames(z), StringTable.Lookup(9508), False, False, False)

			strFieldName = StringTable.Lookup(7578) & tablePart & StringTable.Lookup(7622) & fieldPart

			column = New SmartFieldCriteriaColumn(CurrentFramework, tablePart, fieldPart, True)

			strFieldName = StringTable.Lookup(7636) & CStr(z) & StringTable.Lookup(3668)

			' An empty value always gives an isNull operand. Operator 100 stays, and every other
			' operator becomes 101.
			If CStr(values(z)) = "" Then
				If operators(z) = 100 Then
					criteriaList(z) = New Criteria(CType(logicalOperators(z), LogicalOperator), openBrackets(z), closeBrackets(z), column, CType(100, OperatorEnum), ValueEnum.isNull)
				Else
					criteriaList(z) = New Criteria(CType(logicalOperators(z), LogicalOperator), openBrackets(z), closeBrackets(z), column, CType(101, OperatorEnum), ValueEnum.isNull)
				End If

			Else
				' maxLength stays -1 when the descriptor has no positive length or reading it
				' throws, and then the value is passed unchanged. Otherwise the value is cut, so
				' length 3 turns "ABCDE" into "ABC".
				maxLength = -1

				Try
					If column.FieldDescriptor.Length > 0 Then
						maxLength = column.FieldDescriptor.Length
					End If

				Catch ex As Exception
				End Try

				If maxLength > -1 Then
					criteriaList(z) = New Criteria(CType(logicalOperators(z), LogicalOperator), openBrackets(z), closeBrackets(z), column, CType(operators(z), OperatorEnum), Mid(values(z), 1, maxLength))
				Else
					criteriaList(z) = New Criteria(CType(logicalOperators(z), LogicalOperator), openBrackets(z), closeBrackets(z), column, CType(operators(z), OperatorEnum), values(z))
				End If
			End If
		Next

		lookup = New GroupLookup(CurrentFramework, criteriaList)

		If sortCriteria Is Nothing Then
			BuildGroupList = lookup.GetGroups(Nothing)
		Else
			BuildGroupList = lookup.GetGroups(sortCriteria)
		End If

	End Function
#End Region


	''' <summary>
	''' Copies the source elements, in index order, into a new ArrayList and returns what AddArray
	''' makes of it with the three options. The source must expose Length and an indexer through
	''' late binding.
	''' </summary>
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Friend Function ConvertToArrayList(ByVal source As Object, ByVal option1 As Boolean, ByVal option2 As Boolean, ByVal option3 As Boolean) As Object
		Dim vect As ArrayList
		Dim sng As Integer

		vect = New ArrayList

		For sng = 0 To source.Length - 1
			vect.Add(source(sng))

		Next

		ConvertToArrayList = AddArray(vect, option1, option2, option3)


	End Function

End Module
End Namespace
