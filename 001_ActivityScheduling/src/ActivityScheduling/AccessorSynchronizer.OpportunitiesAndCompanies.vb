' Creates opportunities, fills company records from imported values and finds one company by a
' field value, working through the framework's managers. Most property and method names come from
' ResourceString lookups and are called late-bound with CallByName, so they resolve only at run
' time. CreateOpportunity puts each setup step in its own Try, so a failing step is skipped and
' the rest still run. FillCompany writes each field under its own condition and saves once at the
' end. FindCompany builds a one-condition lookup and returns the first match.
Imports Act.Framework.Companies
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Act.Framework.Users
Imports Microsoft.VisualBasic.CompilerServices

Namespace ActivityScheduling
Partial Module AccessorSynchronizer

	' Newly created opportunity functions
	Public Function CreateOpportunity(ByVal record As Object, ByVal opportunityName As Object, ByVal rowNumber As Integer, ByVal closeDate As Date, ByVal optionFlag As Boolean, ByVal processIndex As Integer, ByVal stageIndex As Integer, ByVal amount As Double, Optional ByVal products() As Product = Nothing, Optional ByVal amounts() As Double = Nothing, Optional ByVal userName As String = "") As Opportunity
		' Create opportunity
		Dim newOpportunity As Opportunity = Nothing
		Dim selectedStage As Stage = Nothing
		Dim lastIndex As Integer
		Dim index As Integer
		Dim item As Object

		' The stage is chosen by position: processIndex picks from the manager's process list, and
		' stageIndex picks from that process's stages. This line is outside any Try, so a bad
		' index throws to the caller before any opportunity is created.
		selectedStage = CType(GetProcessStages(GetProcesses(GetOpportunityManager(CurrentFramework))(processIndex))(stageIndex), Stage)

		Dim currentProduct As Product

		Try
			' If this late-bound get fails, newOpportunity stays Nothing, every later step fails
			' inside its own Try, and the function returns Nothing.
			newOpportunity = CType(CallByName(GetOpportunityManager(CurrentFramework), ResourceString(7264), CallType.Get), Opportunity)
		Catch ex As Exception
		End Try

		Try
			InitializeOpportunity(newOpportunity, opportunityName)
		Catch ex As Exception
		End Try

		Try
			' Status, stage, close date and option are set in that order, before the method call
			' that follows them.
			CallByName(newOpportunity, ResourceString(8856), CallType.Let, OpportunityStatus.Open)
		Catch ex As Exception
		End Try

		Try
			CallByName(newOpportunity, ResourceString(8872), CallType.Let, selectedStage)
		Catch ex As Exception
		End Try

		Try
			CallByName(newOpportunity, ResourceString(8674), CallType.Let, closeDate)
		Catch ex As Exception
		End Try

		Try
			ApplyOpportunityOption(newOpportunity, optionFlag)
		Catch ex As Exception
		End Try

		Try
			CallByName(newOpportunity, ResourceString(7700), CallType.Method)
		Catch ex As Exception
		End Try

		Try
			' Products are added one at a time, pairing products(i) with amounts(i) by index.
			If products IsNot Nothing Then
				For i As Integer = 0 To products.Length - 1
					currentProduct = products(i)
					CallByName(newOpportunity, ResourceString(8316), CallType.Method, currentProduct, amounts(i))
				Next
			End If
		Catch ex As Exception
			' Fallback if any per-product call throws. It builds item objects through a generic
			' late-bound call typed to OpportunityProduct, copies each product's name, item
			' number, amount, key and price, and passes the whole list as one array. This loop
			' starts again from index 0.
			Try
				Dim items As New List(Of Object)()
				Dim itemSource As Object = NewLateBinding.LateGet(CallByName(CurrentFramework, ResourceString(8362), CallType.Get), Nothing, ResourceString(8394), New Object() {ResourceString(8436)}, Nothing, New Type() {GetType(OpportunityProduct)}, Nothing)
				lastIndex = products.Length - 1
				For index = 0 To lastIndex
					item = CallByName(itemSource, ResourceString(8476), CallType.Get)
					CallByName(item, ResourceString(2032), CallType.Let, GetProductName(products(index)))
					CallByName(item, ResourceString(7210), CallType.Let, GetProductItemNumber(products(index)))
					CallByName(item, ResourceString(7224), CallType.Let, amounts(index))
					CallByName(item, ResourceString(7174), CallType.Let, GetProductKey(products(index)))
					CallByName(item, ResourceString(7198), CallType.Let, GetProductPrice(products(index)))
					items.Add(item)
				Next
				CallByName(newOpportunity, ResourceString(8516), CallType.Method, ToObjectArray(items), Nothing)
			Catch ex2 As Exception
			End Try
		End Try

		Try
			' The outer Try covers the user lookup by userName, which defaults to empty. The inner
			' Try covers the assignment, which also passes the current user.
			Dim assignedUser As User = FindUser(GetUserManager(CurrentFramework), userName)
			Try
				CallByName(newOpportunity, ResourceString(8620), CallType.Method, assignedUser, GetCurrentUser(CurrentFramework))
			Catch ex As Exception
			End Try
		Catch ex As Exception
		End Try

		Try
			' The amount is written after products and user, so it is the last value set before
			' finalizing.
			CallByName(newOpportunity, ResourceString(8658), CallType.Let, amount)
		Catch ex As Exception
		End Try

		Try
			' Finalizing uses the default options, and any failure is ignored.
			FinalizeOpportunity(newOpportunity, GetDefaultOptions())
		Catch ex As Exception
		End Try

		Return newOpportunity
	End Function

	' Function to fill a company's fields from the imported values
	Public Function FillCompany(ByVal record As Object, ByVal values As CompanyValues) As Company
		Dim index As Integer

		' An empty setting is replaced with a resource default, so the CBool calls below get that
		' default instead of an empty string.
		If values.OverwriteSetting = "" Then
			values.OverwriteSetting = ResourceString(8886)
		End If

		' The name changes only when the trimmed import is non-blank and differs from the stored
		' name; no overwrite check applies. Because And does not short-circuit, GetCompanyName
		' runs even for a blank import.
		If Trim(values.CompanyName) <> "" And GetCompanyName(record) <> values.CompanyName Then
			ApplyFieldUpdate(record, ResourceString(2032), values.CompanyName, False, False, False)
		End If

		' Each Detail field follows the same rule: write when the trimmed import is non-blank and
		' either the stored field is empty or CBool(OverwriteSetting) equals the record's value of
		' the ResourceString(8926) field. Example: with setting "True" and the stored field
		' holding "X", "X" is overwritten only when that compared value matches True.
		If Trim(values.Detail1) <> "" And (GetFieldValue(record, ResourceString(8906), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(8906), values.Detail1, False, False, False)
		End If

		If Trim(values.Detail2) <> "" And (GetFieldValue(record, ResourceString(8946), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(8946), values.Detail2, False, False, False)
		End If

		If Trim(values.Detail3) <> "" And (GetFieldValue(record, ResourceString(8966), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(8966), values.Detail3, False, False, False)
		End If

		If Trim(values.Detail4) <> "" And (GetFieldValue(record, ResourceString(3796), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(3796), values.Detail4, False, False, False)
		End If

		If Trim(values.Detail5) <> "" And (GetFieldValue(record, ResourceString(3808), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(3808), values.Detail5, False, False, False)
		End If

		If Trim(values.Detail6) <> "" And (GetFieldValue(record, ResourceString(3822), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(3822), values.Detail6, False, False, False)
		End If

		If Trim(values.Detail7) <> "" And (GetFieldValue(record, ResourceString(3850), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(3850), values.Detail7, False, False, False)
		End If

		If Trim(values.Detail8) <> "" And (GetFieldValue(record, ResourceString(3886), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
			ApplyFieldUpdate(record, ResourceString(3886), values.Detail8, False, False, False)
		End If

		If values.CustomFieldNames IsNot Nothing Then
			' Custom names and values are paired by index up to CustomFieldCount. Values are not
			' trimmed, so a value of only spaces counts as non-blank here, unlike the Detail
			' fields.
			For index = 0 To values.CustomFieldCount() - 1
				If values.OverwriteSetting = "" Then
					If values.CustomFieldValues(index) <> "" And GetFieldValue(record, values.CustomFieldNames(index), False, False, True) = "" Then
						ApplyFieldUpdate(record, values.CustomFieldNames(index), values.CustomFieldValues(index), False, False, False)
					End If
				Else
					If values.CustomFieldValues(index) <> "" And (GetFieldValue(record, values.CustomFieldNames(index), False, False, True) = "" Or CBool(values.OverwriteSetting) = GetFieldValue(record, ResourceString(8926), False, False, True)) Then
						ApplyFieldUpdate(record, values.CustomFieldNames(index), values.CustomFieldValues(index), False, False, False)
					End If
				End If
			Next
		End If

		' All updates are saved in one call, and then the record is cast, so the caller must pass
		' a Company.
		SaveRecord(record)
		Return CType(record, Company)
	End Function

	'
	' Function to retrieve a single company by a field value.
	'
	Public Function FindCompany(ByVal record As Object, ByVal value As Object) As Company
		Dim foundCompany As Company
		Dim companies As CompanyList
		Dim column As CriteriaColumn
		Dim conditions As Criteria()
		Dim descriptor As CompanyFieldDescriptor

		' The lookup is tried first with the last flag False, then retried with True if no
		' descriptor comes back.
		descriptor = CType(GetFieldDescriptor(record, ResourceString(1656), False, False), CompanyFieldDescriptor)
		If descriptor Is Nothing Then
			descriptor = CType(GetFieldDescriptor(record, ResourceString(1656), False, True), CompanyFieldDescriptor)
		End If

		column = GetCriteriaColumn(GetCompanyManager(CurrentFramework), descriptor)
		' There is a single condition on that column. The logical operator and comparison operator
		' are given as raw numeric enum values.
		conditions = New Criteria() {New Criteria(CType(0, LogicalOperator), CByte(0), CByte(0), column, CType(3, OperatorEnum), value)}
		companies = GetCompanies(CreateLookup(GetCompanyManager(CurrentFramework), conditions), Nothing)

		' Only the first match is returned when several companies share the value. The result is
		' Nothing when the list is null or empty.
		If companies IsNot Nothing AndAlso companies.Count > 0 Then
			foundCompany = companies(0)
		Else
			foundCompany = Nothing
		End If

		Return foundCompany
	End Function
End Module
End Namespace
