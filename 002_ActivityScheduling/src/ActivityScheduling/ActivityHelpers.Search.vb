Imports Act.Framework.Lookups

Namespace ActivityScheduling
Partial Module ActivityHelpers

#Region "Compiled Suites Functions"

	''' ----------------------------------------------------------------------------------------- 
	''' <summary>
	''' This function returns a company list that meets the criteria you request. 
	''' </summary>
	''' <param name="Columns">Required. The column names that you're specifying in the lookup.</param>
	''' <param name="Values">Required. The column values that you're to search for in your 
	'''                         company list. This is a parallel array to the Columns parameter.  
	''' </param>
	''' <param name="LogicalOperators">Required. The logical operator that you want to apply to the 
	'''                                 column name and value. This is a parallel array to the 
	'''                                 Columns parameter.
	''' </param>
	''' <param name ="ValueExpressions">Required. The value expression you want to use to treat 
	'''                                 the value. This is a parallel array to the Columns parameter.
	''' </param>
	''' <param name="ColumnExpressions">Required. The column expression you want to use to treat 
	'''                                 the column. This is a parallel array to the Columns parameter.
	''' </param>
	''' <param name="Operators">Required. The operator for the lookup function. This is a
	'''                             parallel array to the Columns parameter.
	''' </param>
	''' <param name="SortCriteria">Optional. Sorts the returned companies by specified field in
	'''                             ascending or descending order.</param>
	'''
	''' <returns>A company list that satisfies the criteria you entered.</returns>
	''' ----------------------------------------------------------------------------------------- 
	Public Function FindCompanies(ByVal Columns As Object, ByVal Values As Object, ByVal LogicalOperators As Object, ByVal ValueExpressions As Object, ByVal ColumnExpressions As Object, ByVal Operators As Object, Optional ByVal SortCriteria() As Act.Shared.Collections.SortCriteria = Nothing) As Act.Framework.Companies.CompanyList

		Dim strLookupMethod As String
		Dim ColumnCriteria() As Act.Framework.Lookups.Criteria
		Dim strTableName As String
		Dim strCriteriaSentence As String

		' strLookupMethod is updated before each step so the error message says which step failed.
		strLookupMethod = "Initializing company lookup."
		' Columns must be an array. Values, LogicalOperators, ValueExpressions, ColumnExpressions
		' and Operators are indexed in parallel and must be at least as long. Every array
		' except Columns and Values is read as Byte(), and DirectCast fails on any other element
		' type. An empty Columns gives an empty criteria array.
		ReDim ColumnCriteria(DirectCast(Columns, Array).Length - 1)
		strCriteriaSentence = ""

		Try
			strLookupMethod = "Creating Column Criteria"

			Dim objCompanyList As Act.Framework.Companies.CompanyList
			Dim objCompanyLookup As Act.Framework.Lookups.CompanyLookup

			'Build the Criteria Object that will reference the Columns, Values, and LogicalOperator values
			'being passed in to this function.
			Dim cColumn As Act.Framework.Lookups.CriteriaColumn
			Dim strColumnName As String
			Dim objValue As Object

			For i As Integer = 0 To DirectCast(Columns, Array).Length - 1

				strLookupMethod = "Lookup Method: " & DirectCast(Columns, Object())(i)

				' A blank column name stops the whole lookup and returns Nothing without a
				' message.
				If Trim(DirectCast(Columns, Object())(i)) = "" Then
					Return Nothing
				End If

				cColumn = Nothing

				Try
					' This statement will throw an exception if there is no field in the companies table that matches
					' the function parameter given.
					strColumnName = GetColumnName(DirectCast(Columns, Object())(i), "Company", False, False, False)
					strTableName = GetTableName(DirectCast(Columns, Object())(i), "Company", False, False, False)
					strLookupMethod = "Lookup Method: Table " & strTableName & ", Column " & strColumnName & ", Field " & CStr(DirectCast(Columns, Object())(i)) & " )"
					' A failure in either name lookup is ignored so that the field-descriptor
					' lookup below can be tried.
					cColumn = CurrentFramework.Lookups.GetCriteriaColumn(strTableName, strColumnName, True)

				Catch ex As Exception
					' do nothing
				End Try

				If cColumn Is Nothing Then
					' If this fallback also throws, the outer handler reports the error, and
					' strLookupMethod names the field that failed.
					cColumn = CurrentFramework.Lookups.GetCriteriaColumn(CType(GetFieldDescriptor(DirectCast(Columns, Object())(i), "Company", False, True), Act.Framework.Companies.CompanyFieldDescriptor))
				End If

				strLookupMethod = "Lookup Method: Criteria ( " & CStr(i) & " )"

				'We need to change the operator used to something appropriate if the value passed is empty string
				If DirectCast(Operators, Byte())(i) = 100 _
				 Or DirectCast(Operators, Byte())(i) = 101 Or
				CStr(DirectCast(Values, Object())(i)) = "" Then
					' An empty value, or operator code 100 or 101, replaces the value with
					' ValueEnum 100. A non-empty value under those operators is ignored.
					objValue = CType(100, Act.Framework.Lookups.ValueEnum)
					If DirectCast(Operators, Byte())(i) <> 100 _
					 And DirectCast(Operators, Byte())(i) <> 101 Then
						' This writes 101 into the caller's Operators array. Because arrays are
						' passed by reference, the caller's copy changes too. Operator codes 100
						' and 101 are left as they are.
						DirectCast(Operators, Byte())(i) = 101
					End If
				Else
					objValue = DirectCast(Values, Object())(i)
				End If

				Dim iLength As Integer = -1

				' If the column or its DBField is missing, the exception is ignored and iLength
				' stays -1, so the value is passed untruncated.
				Try
					' use the field length to author the criteria
					If cColumn.DBField.Length > 0 Then
						iLength = cColumn.DBField.Length
					End If
				Catch ex As Exception
				End Try

				If iLength > -1 And Not TypeOf objValue Is Act.Framework.Lookups.ValueEnum Then
					' The value is cut to the field length. For example, with length 10, "Northern
					' Supplies" becomes "Northern S". The empty-value marker is sent as it is.
					ColumnCriteria(i) = New Act.Framework.Lookups.Criteria(
					  CType(DirectCast(LogicalOperators, Byte())(i), LogicalOperator), DirectCast(ValueExpressions, Byte())(i), DirectCast(ColumnExpressions, Byte())(i), cColumn,
					  CType(DirectCast(Operators, Byte())(i), Act.Framework.Lookups.OperatorEnum), Mid(CStr(objValue), 1, iLength))
				Else
					ColumnCriteria(i) = New Act.Framework.Lookups.Criteria(
					  CType(DirectCast(LogicalOperators, Byte())(i), LogicalOperator), DirectCast(ValueExpressions, Byte())(i), DirectCast(ColumnExpressions, Byte())(i), cColumn,
					  CType(DirectCast(Operators, Byte())(i), Act.Framework.Lookups.OperatorEnum), objValue)
				End If

			Next

			strLookupMethod = "Setting Criteria and lookup list."

			'Set our lookup criteria, and get the list.
			objCompanyLookup = CurrentFramework.Lookups.LookupCompaniesReplace(ColumnCriteria)

#Region "SortCriteria"

			strLookupMethod = "Sort criteria."

			'If the sort is supplied then sort
			If Not SortCriteria Is Nothing Then
				objCompanyList = objCompanyLookup.GetCompanies(SortCriteria)
			Else

				'Create our default sort criteria using the company FieldDescriptor, sort Ascending.
				Dim d() As Act.Shared.Collections.SortCriteria = New Act.Shared.Collections.SortCriteria() {
				  New Act.Shared.Collections.SortCriteria(CType(GetFieldDescriptor("Company", "Company", False, False), System.ComponentModel.PropertyDescriptor), System.ComponentModel.ListSortDirection.Ascending)}

				objCompanyList = objCompanyLookup.GetCompanies(d)
			End If

#End Region

			Return objCompanyList

		Catch ex As Exception

			'Put together a criteria string for each element in the Columns parameter.
			For y As Integer = 0 To ColumnCriteria.Length - 1
				Dim strValue As String
				If CStr(DirectCast(Values, Object())(y)) = "" Then
					strValue = "Empty"
				Else
					strValue = CStr(DirectCast(Values, Object())(y))
				End If

				'Loop through and add each element to the criteria string
				strCriteriaSentence = strCriteriaSentence & vbCrLf & "Criteria " & CStr(y) & ": " & DirectCast(LogicalOperators, LogicalOperator())(y).ToString() &
									  " , VE: " & CStr(DirectCast(ValueExpressions, Byte())(y)) & " , CE: " &
									  CStr(DirectCast(ColumnExpressions, Byte())(y)) & " , Column: " & CStr(DirectCast(Columns, Object())(y)) &
									  " , " & DirectCast(Operators, Act.Framework.Lookups.OperatorEnum())(y).ToString() &
									  " , " & strValue & ")"
			Next

			MsgBox("Lookup Error (Code:CIJM33a)." & vbCrLf & vbCrLf &
				   "Error Message: " & Err.Description & vbCrLf & vbCrLf &
				   "Lookup Method: " & strLookupMethod & vbCrLf &
				   strCriteriaSentence & vbCrLf & vbCrLf &
				   "Criteria Count: " & CStr(ColumnCriteria.Length) & vbCrLf, MsgBoxStyle.OkOnly, Nothing)

		End Try

		' This line is reached only after the handler has shown the message.
		Return Nothing

	End Function


	''' ----------------------------------------------------------------------------------------- 
	''' <summary>
	''' This function retrieves the contacts whose single column matches the value given,
	''' using the operator given.
	''' </summary>
	''' <param name="Columns">Required. The column name that you're specifying in the lookup.</param>
	''' <param name="Values">Required. The column value that you're to search for in your
	'''                         contact list.  
	''' </param>
	''' <param name="Operator">Optional. The operator you want to apply to the value.</param>
	'''
	''' <returns>A contact list that satisfies the criteria you entered.</returns>
	''' -----------------------------------------------------------------------------------------
	Public Function FindContactsByField(ByVal Columns As Object, ByVal Values As Object, Optional ByVal [Operator] As Act.Framework.Lookups.OperatorEnum = CType(3, Act.Framework.Lookups.OperatorEnum)) As Act.Framework.Contacts.ContactList

		Dim ColumnCriteria() As Act.Framework.Lookups.Criteria
		Dim objValue As Object
		Dim dtValue As Date

		Try

			' The column is looked up by name in TBL_CONTACT first, then through its field
			' descriptor.
			Dim CriteriaColumn1 As Act.Framework.Lookups.CriteriaColumn = CurrentFramework.Lookups.GetCriteriaColumn("TBL_CONTACT", CStr(Columns), False)

			If CriteriaColumn1 Is Nothing Then
				CriteriaColumn1 = CurrentFramework.Lookups.GetCriteriaColumn(GetFieldDescriptor(Columns, "Contact", False, False))
			End If

			' Operators 100 and 101 ignore Values entirely.
			If [Operator] = CType(100, Act.Framework.Lookups.OperatorEnum) Or [Operator] = CType(101, Act.Framework.Lookups.OperatorEnum) Then
				objValue = CType(100, Act.Framework.Lookups.ValueEnum)
			ElseIf CType(GetFieldDescriptor(Columns, "Contact", False, False), Act.Framework.Contacts.ContactFieldDescriptor).ACTFieldType = CType(0, Act.Framework.Database.FieldDataType) Then
				' For field type 0 the value is read as a Boolean. True maps to ValueEnum 1 and
				' False to ValueEnum 2.
				If CBool(Values) Then
					objValue = CType(1, Act.Framework.Lookups.ValueEnum)
				Else
					objValue = CType(2, Act.Framework.Lookups.ValueEnum)
				End If
				' Values is ByVal, so this assignment does not reach the caller.
				Values = objValue
			ElseIf TypeOf Values Is Date Then
				dtValue = CDate(Values)
				' Dates are matched as text in the current culture's short date pattern.
				objValue = dtValue.ToString("d")
			ElseIf TypeOf Values Is DateTime Then
				dtValue = CDate(Values)
				objValue = dtValue.ToString("D")
			ElseIf TypeOf Values Is String Then
				objValue = Values
			Else
				objValue = CStr(Values)
			End If

			' This builds a single criterion with logical operator 0 and both expressions 0.
			ColumnCriteria = New Act.Framework.Lookups.Criteria() {New Act.Framework.Lookups.Criteria(CType(0, LogicalOperator), 0, 0, CriteriaColumn1, [Operator], objValue)}

			' Any exception is swallowed and the function returns Nothing without a message,
			' unlike FindCompanies and FindContacts.
			Return CurrentFramework.Lookups.LookupContactsReplace(ColumnCriteria, True, True).GetContacts(Nothing)

		Catch ex As Exception

		End Try

		Return Nothing

	End Function

	''' ----------------------------------------------------------------------------------------- 
	''' <summary>
	''' This function returns a contact list that meets the criteria you request. 
	''' </summary>
	''' <param name="Columns">Required. The column names that you're specifying in the lookup.</param>
	''' <param name="Values">Required. The column values that you're to search for in your 
	'''                         contact list. This is a parallel array to the Columns parameter.  
	''' </param>
	''' <param name="LogicalOperators">Required. The logical operator that you want to apply to the 
	'''                                 column name and value. This is a parallel array to the 
	'''                                 Columns parameter.
	''' </param>
	''' <param name ="ValueExpressions">Required. The value expression you want to use to treat 
	'''                                 the value. This is a parallel array to the Columns parameter.
	''' </param>
	''' <param name="ColumnExpressions">Required. The column expression you want to use to treat 
	'''                                 the column. This is a parallel array to the Columns parameter.
	''' </param>
	''' <param name="Operators">Required. The operator for the lookup function. This is a
	'''                             parallel array to the Columns parameter.
	''' </param>
	''' <param name="SortCriteria">Optional. Sorts the returned contacts by specified field in
	'''                             ascending or descending order.</param>
	'''
	''' <returns>A contact list that satisfies the criteria you entered.</returns>
	''' -----------------------------------------------------------------------------------------
	Public Function FindContacts(ByVal Columns As Object, ByVal Values As Object, ByVal LogicalOperators As Object, ByVal ValueExpressions As Object, ByVal ColumnExpressions As Object, ByVal Operators As Object, Optional ByVal SortCriteria() As Act.Shared.Collections.SortCriteria = Nothing) As Act.Framework.Contacts.ContactList

		Dim strLookupMethod As String
		Dim objContactList As Act.Framework.Contacts.ContactList
		Dim CriteriaColumn1 As Act.Framework.Lookups.CriteriaColumn
		Dim ColumnCriteria() As Act.Framework.Lookups.Criteria
		Dim strCriteria As String

		strLookupMethod = "Initializing contact lookup."
		CriteriaColumn1 = Nothing
		ReDim ColumnCriteria(DirectCast(Columns, Array).Length - 1)
		strCriteria = ""

		Try

			Dim objContactLookup As Act.Framework.Lookups.ContactLookup
			Dim strColumnName As String
			Dim strTableName As String
			Dim objValue As Object

			' if this is the ContactGuid column - get it only once
			If (DirectCast(Columns, Array).Length = 1) AndAlso (Replace(Trim(DirectCast(Columns, Object())(0)), " ", "") = "$csfw:Contact.ContactGuid()") Then

				' This path applies only when Columns holds exactly one name equal to
				' "$csfw:Contact.ContactGuid()" once spaces are removed. It fetches the contact by
				' ID with no criteria. If Values(0) is not a valid Guid, objContactList is never
				' assigned and Nothing is returned.
				Dim objGuid As New System.Guid
				Dim bConvertOK As Boolean = False
				Try
					objGuid = New System.Guid(CStr(DirectCast(Values, Object())(0)))
					bConvertOK = True
				Catch ex As Exception
				End Try
				If (bConvertOK = True) Then
					objContactList = CurrentFramework.Contacts.GetContactsByID(Nothing, New System.Guid() {objGuid})
				End If
			Else

				strLookupMethod = "Creating Column Criteria"

				For z As Integer = 0 To DirectCast(Columns, Array).Length - 1

					strLookupMethod = "Lookup Method: " & CStr(DirectCast(Columns, Object())(z))

					If Trim(CStr(DirectCast(Columns, Object())(z))) = "" Then
						Return Nothing
					End If

					CriteriaColumn1 = Nothing

					' for GUIDs we need to send a string to the contact lookup
					If DirectCast(Values, Object())(z).GetType() Is GetType(System.Guid) Then
						' Guid values are written back into the caller's Values array as strings,
						' so the caller sees the change. A Nothing value throws here, and the
						' outer handler shows the error message.
						DirectCast(Values, Object())(z) = CStr(DirectCast(Values, Object())(z))
					End If

					' Names starting with "$csfw:" or "csfw" are not table fields and are resolved
					' from the special criteria columns.
					If Not CStr(DirectCast(Columns, Object())(z)).StartsWith("$csfw:") And
					Mid(CStr(DirectCast(Columns, Object())(z)), 1, 4) <> "csfw" Then

						' The field descriptor is tried first. The table and column names are used
						' only when it yields no criteria column.
						Dim fdc As Act.Framework.Contacts.ContactFieldDescriptor = CType(GetFieldDescriptor(CStr(DirectCast(Columns, Object())(z)), "Contact", False, True), Act.Framework.Contacts.ContactFieldDescriptor)

						If fdc IsNot Nothing Then
							CriteriaColumn1 = CurrentFramework.Lookups.GetCriteriaColumn(fdc)
						End If

						'Create a criteria Column (base table and field) for this column
						If CriteriaColumn1 Is Nothing Then
							strColumnName = GetColumnName(DirectCast(Columns, Object())(z), "Contact", True, False, False)
							strTableName = GetTableName(DirectCast(Columns, Object())(z), "Contact", True, False, False)
							strLookupMethod = "Lookup Method: Table " & strTableName & ", Column " & strColumnName
							CriteriaColumn1 = CurrentFramework.Lookups.GetCriteriaColumn(strTableName, strColumnName, True)
						End If

						strLookupMethod = "Lookup Method: Criteria ( " & CStr(z) & " )"

						If DirectCast(Operators, Byte())(z) = 100 Or DirectCast(Operators, Byte())(z) = 101 Then
							objValue = CType(100, Act.Framework.Lookups.ValueEnum)
						ElseIf Len(Trim(CStr(DirectCast(Values, Object())(z)))) = 0 Then
							objValue = CType(100, Act.Framework.Lookups.ValueEnum)
							' Code 101 already took the branch above, so only code 100 is left
							' unchanged.
							If DirectCast(Operators, Byte())(z) <> 100 Then
								DirectCast(Operators, Byte())(z) = 101
							End If
						ElseIf fdc IsNot Nothing Then
							If fdc.ACTFieldType = CType(0, Act.Framework.Database.FieldDataType) Then
								If CBool(DirectCast(Values, Object())(z)) Then
									objValue = CType(1, Act.Framework.Lookups.ValueEnum)
								Else
									objValue = CType(2, Act.Framework.Lookups.ValueEnum)
								End If
								Try
									' This writes the ValueEnum back into the caller's Values
									' array. The Try absorbs the failure when the array's element
									' type cannot hold the enum, for example a String() array. The
									' criterion is still built from objValue.
									DirectCast(Values, Object())(z) = objValue
								Catch ex As Exception
								End Try
							ElseIf fdc.ACTFieldType = CType(10, Act.Framework.Database.FieldDataType) Or fdc.ACTFieldType = CType(12, Act.Framework.Database.FieldDataType) Then
								If TypeOf DirectCast(Values, Object())(z) Is System.DateTime Or TypeOf DirectCast(Values, Object())(z) Is DateTime Then
									objValue = CDate(DirectCast(Values, Object())(z)).ToString()
								ElseIf TypeOf DirectCast(Values, Object())(z) Is String Then
									' For field types 10 and 12, values other than dates are cut
									' to the column's field length when that length is positive.
									If CriteriaColumn1.DBField.Length > 0 Then
										objValue = Mid(CStr(DirectCast(Values, Object())(z)), 1, CriteriaColumn1.DBField.Length)
									Else
										objValue = CStr(DirectCast(Values, Object())(z))
									End If
								ElseIf CriteriaColumn1.DBField.Length > 0 Then
									objValue = Mid(CStr(DirectCast(Values, Object())(z)), 1, CriteriaColumn1.DBField.Length)
								Else
									objValue = CStr(DirectCast(Values, Object())(z))
								End If
							Else
								objValue = CStr(DirectCast(Values, Object())(z))
							End If
						Else
							' This marker stops a criterion from being built below. That slot of
							' ColumnCriteria stays Nothing, and the lookup runs with the remaining
							' criteria.
							objValue = "~NoField~"
						End If
					Else
						' evaluate for when the CriteriaColumn is not a field in a table
						Dim specialColumns() As Act.Framework.Lookups.CriteriaColumn = GetFilterableColumns()
						' The trimmed name is matched against either the column name or the field
						' display name. Without a match, CriteriaColumn1 stays Nothing and no
						' criterion is built.
						For i As Integer = 0 To specialColumns.Length - 1
							If Trim(specialColumns(i).Column.Name) = Trim(DirectCast(Columns, Object())(z)) Or Trim(specialColumns(i).DBField.DisplayName) = Trim(DirectCast(Columns, Object())(z)) Then
								CriteriaColumn1 = specialColumns(i)
								Exit For
							End If
						Next
						objValue = CStr(DirectCast(Values, Object())(z))
					End If

					If CriteriaColumn1 IsNot Nothing AndAlso CStr(objValue) <> "~NoField~" Then
						ColumnCriteria(z) = New Act.Framework.Lookups.Criteria(
						  CType(DirectCast(LogicalOperators, Byte())(z), LogicalOperator), DirectCast(ValueExpressions, Byte())(z), DirectCast(ColumnExpressions, Byte())(z), CriteriaColumn1,
						  CType(DirectCast(Operators, Byte())(z), Act.Framework.Lookups.OperatorEnum), objValue)
					End If

				Next

				' always set the last logical operator
				Try
					' The last criterion always gets logical operator 0. The Try absorbs the error
					' when the array is empty or its last slot was left Nothing.
					ColumnCriteria(ColumnCriteria.Length - 1).LogicalOperator = CType(0, Act.Framework.Lookups.LogicalOperator)
				Catch ex As Exception
				End Try

				strLookupMethod = "Setting Criteria and lookup list."

				' get the lookup object
				objContactLookup = CurrentFramework.Lookups.LookupContactsReplace(ColumnCriteria, True, True)

				strLookupMethod = "Sort criteria."

				'Add the sort info to the lookup object and get back the list
				If Not SortCriteria Is Nothing Then
					objContactList = objContactLookup.GetContacts(SortCriteria)
				Else
					' Contacts come back in the lookup's own order when no sort is given.
					objContactList = objContactLookup.GetContacts(Nothing)
				End If

				For f As Integer = 0 To ColumnCriteria.Length - 1
					strCriteria = strCriteria & vbCrLf & "Criteria " & CStr(f) & ": " & DirectCast(LogicalOperators, LogicalOperator())(f).ToString() &
								  " , VE: " & CStr(DirectCast(ValueExpressions, Byte())(f)) & " , CE: " &
								  CStr(DirectCast(ColumnExpressions, Byte())(f)) & " , Column: " & CStr(DirectCast(Columns, Object())(f)) &
								  " , " & DirectCast(Operators, Act.Framework.Lookups.OperatorEnum())(f).ToString() &
								  " , " & DirectCast(Values, Object())(f) & " )" & vbCrLf
				Next
			End If

			Return objContactList

		Catch ex As Exception

			For r As Integer = 0 To ColumnCriteria.Length - 1
				strCriteria = strCriteria & vbCrLf & "Criteria " & CStr(r) & ": " & DirectCast(LogicalOperators, LogicalOperator())(r).ToString() &
							  " , VE: " & CStr(DirectCast(ValueExpressions, Byte())(r)) & " , CE: " &
							  CStr(DirectCast(ColumnExpressions, Byte())(r)) & " , Column: " & CStr(DirectCast(Columns, Object())(r)) &
							  " , " & DirectCast(Operators, Act.Framework.Lookups.OperatorEnum())(r).ToString() &
							  " , " & DirectCast(Values, Object())(r) & " )" & vbCrLf
			Next

			Try
				' If the message box itself fails, the original lookup exception is rethrown
				' instead.
				MsgBox("Lookup Error (Code:CIJM33b)." & vbCrLf & vbCrLf &
					   "Error Message: " & ex.Message & vbCrLf & vbCrLf &
					   "Lookup Method: " & strLookupMethod & vbCrLf &
					   strCriteria & vbCrLf & vbCrLf &
					   "Criteria Count: " & CStr(ColumnCriteria.Length) & vbCrLf & vbCrLf &
					   "Stack Trace: " & ex.StackTrace, MsgBoxStyle.OkOnly, Nothing)
			Catch ex2 As Exception
				Throw ex
			End Try

		End Try

		' This line is reached only after the error message has been shown.
		Return Nothing

	End Function

#End Region

End Module
End Namespace
