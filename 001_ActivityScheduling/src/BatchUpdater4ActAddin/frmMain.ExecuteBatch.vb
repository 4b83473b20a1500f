' Builds one batch update from the form's current choices and hands it to a
' PRIRALIN.ActionEvaluator kept in the form's Updater member. The entity name picks the entity
' type and, when the lookup option is checked, the matching current lookup from the application
' state. The operator is found by name, first among the operators for the selected field's column
' and then across further operator domains in a fixed order. If no domain yields a match, the
' method stops. Otherwise the action is mapped, settings are saved, controls are disabled and
' Execute runs.
Imports Act.Framework.Lookups
Imports Act.Framework.MetaData
Imports ActivityScheduling

Namespace BatchUpdater4ActAddin
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Runs the batch update with the current settings
    Private Sub ExecuteBatch()
        ' If no Select Case branch below matches, entityType and enmAction keep their enum
        ' defaults and are still passed to Execute.
        Dim entityType As PRIRALIN.EntityType
        Dim enmAction As PRIRALIN.Action
        Dim currentLookup As Object
        Dim oOperator As [Operator]

        ' A new evaluator replaces Updater on each run and gets the form itself as its second
        ' argument. If construction throws, the error is shown and the method carries on.
        Try
            Me.Updater = New PRIRALIN.ActionEvaluator(CurrentFramework, Me)
        Catch ex As Exception
            MsgBox("" & ex.Message, MsgBoxStyle.OkOnly)
        End Try

        ' Starts as Nothing, so Execute receives Nothing unless a lookup branch below assigns one.
        currentLookup = Nothing

        Try
            ' EntityName is upper-cased first, so its comparison with the case labels ignores
            ' letter case.
            Select Case UCase(EntityName)
                Case ""
                    entityType = PRIRALIN.EntityType.Contact
                    ' The lookup radio option limits the run to the lookup currently held in the
                    ' application state for that entity type.
                    If Me.radLookup.Checked Then
                        currentLookup = CurrentApplication.ApplicationState.CurrentContactLookup
                    Else
                        currentLookup = Nothing
                    End If
                Case ""
                    entityType = PRIRALIN.EntityType.Company
                    If Me.radLookup.Checked Then
                        currentLookup = CurrentApplication.ApplicationState.CurrentCompanyLookup
                    Else
                        currentLookup = Nothing
                    End If
                Case ""
                    entityType = PRIRALIN.EntityType.Group
                    If Me.radLookup.Checked Then
                        currentLookup = CurrentApplication.ApplicationState.CurrentGroupLookup
                    Else
                        currentLookup = Nothing
                    End If
                Case ""
                    entityType = PRIRALIN.EntityType.Opportunity
                    If Me.radLookup.Checked Then
                        currentLookup = CurrentApplication.ApplicationState.CurrentOpportunityLookup
                    Else
                        currentLookup = Nothing
                    End If
            End Select
        Catch ex As Exception
            ' The message carries the entity name alongside the exception text.
            MsgBox("" & EntityName & "" & ex.Message, MsgBoxStyle.OkOnly)
        End Try

        oOperator = Nothing

        'Find the operator among the operators of the selected column
        Try
            ' The criteria column key joins the selected field's table name and column name, both
            ' resolved in the entity's domain. If this throws, for example with nothing selected,
            ' the empty Catch leaves oOperator as Nothing and the fallback domains are searched.
            Dim oCriteriaColumn As CriteriaColumn = CurrentFramework.Lookups.GetCriteriaColumn(AccessorSynchronizer.GetTableName(CStr(Me.cboField.SelectedItem), GetEntityDomain(EntityName), False, False, False) & "" & AccessorSynchronizer.GetColumnName(CStr(Me.cboField.SelectedItem), GetEntityDomain(EntityName), False, False, False), True)

            ' The column's OperatorKind is converted to a domain, so only operators that apply to
            ' that column are compared. A name matches if it equals OperatorName ignoring case, or
            ' does so once both sides are trimmed, so " Equals " matches "EQUALS".
            For Each oOperator In CurrentFramework.Lookups.GetOperators(Enums.GetDomainEnumFromOperatorKindEnum(oCriteriaColumn.Column.OperatorKind))
                ' If no name matches, the loop ends with oOperator Nothing, so the later tables
                ' are searched.
                If UCase(oOperator.Name.ToString) = UCase(OperatorName) OrElse Trim(UCase(oOperator.Name.ToString)).Equals(Trim(UCase(OperatorName))) Then Exit For Else oOperator = Nothing
            Next
        Catch ex As Exception
        End Try

        'Otherwise look through the other operator tables
        If oOperator Is Nothing Then
            ' Each fallback block runs only while oOperator is still Nothing, so the first domain
            ' with a matching name wins. A name found for the column's own kind is never replaced
            ' by one from these domains.
            Try
                For Each oOperator In CurrentFramework.Lookups.GetOperators(CType(3, DomainEnum))
                    If UCase(oOperator.Name.ToString) = UCase(OperatorName) OrElse Trim(UCase(oOperator.Name.ToString)).Equals(Trim(UCase(OperatorName))) Then Exit For Else oOperator = Nothing
                Next
            Catch ex As Exception
            End Try
        End If

        If oOperator Is Nothing Then
            Try
                For Each oOperator In CurrentFramework.Lookups.GetOperators(CType(4, DomainEnum))
                    If UCase(oOperator.Name.ToString) = UCase(OperatorName) OrElse Trim(UCase(oOperator.Name.ToString)).Equals(Trim(UCase(OperatorName))) Then Exit For Else oOperator = Nothing
                Next
            Catch ex As Exception
            End Try
        End If

        If oOperator Is Nothing Then
            Try
                For Each oOperator In CurrentFramework.Lookups.GetOperators(CType(2, DomainEnum))
                    If UCase(oOperator.Name.ToString) = UCase(OperatorName) OrElse Trim(UCase(oOperator.Name.ToString)).Equals(Trim(UCase(OperatorName))) Then Exit For Else oOperator = Nothing
                Next
            Catch ex As Exception
            End Try
        End If

        If oOperator Is Nothing Then
            Try
                For Each oOperator In CurrentFramework.Lookups.GetOperators(CType(1, DomainEnum))
                    If UCase(oOperator.Name.ToString) = UCase(OperatorName) OrElse Trim(UCase(oOperator.Name.ToString)).Equals(Trim(UCase(OperatorName))) Then Exit For Else oOperator = Nothing
                Next
            Catch ex As Exception
            End Try
        End If

        If oOperator Is Nothing Then
            Try
                For Each oOperator In CurrentFramework.Lookups.GetOperators(CType(6, DomainEnum))
                    If UCase(oOperator.Name.ToString) = UCase(OperatorName) OrElse Trim(UCase(oOperator.Name.ToString)).Equals(Trim(UCase(OperatorName))) Then Exit For Else oOperator = Nothing
                Next
            Catch ex As Exception
            End Try
        End If

        If oOperator Is Nothing Then
            Try
                For Each oOperator In CurrentFramework.Lookups.GetOperators(CType(7, DomainEnum))
                    If UCase(oOperator.Name.ToString) = UCase(OperatorName) OrElse Trim(UCase(oOperator.Name.ToString)).Equals(Trim(UCase(OperatorName))) Then Exit For Else oOperator = Nothing
                Next
            Catch ex As Exception
            End Try
        End If
        ' An operator that no table has leaves nothing to run with.
        If oOperator Is Nothing Then Exit Sub

        ' Unlike EntityName, ActionName is compared as it is, so letter case matters here.
        Select Case ActionName
            Case ""
                enmAction = PRIRALIN.Action.Add
            Case ""
                enmAction = PRIRALIN.Action.DeactivateRecords
            Case ""
                enmAction = PRIRALIN.Action.DeactivateRecordsWorkspace
            Case ""
                enmAction = PRIRALIN.Action.Update
            Case ""
                enmAction = PRIRALIN.Action.ReactivateRecords
            Case ""
                enmAction = PRIRALIN.Action.UpdateWorkspace
        End Select

        ' The search text is read from the text box at run time, not from saved settings.
        SearchValue = Me.txtSearch.Text

        If ReplaceValue = "" Then
            ReplaceValue = ""
        End If

        ' Settings are saved under SettingsIndex before the run, and controls are disabled so the
        ' choices cannot change while it runs.
        SaveSettings(SettingsIndex)
        DisableControls()

        ' CStr on the enum values shows their numbers, not their names.
        If IsRunning Then
            MsgBox("" & CStr(entityType) & "" & FieldName & "" & CStr(oOperator.OperatorEnum) & "" & SearchValue & "" & CStr(enmAction) & "" & ReplaceValue, MsgBoxStyle.OkOnly)
        End If

        ' FieldName is passed here, not the combo selection that was used to find the operator,
        ' together with the matched operator's OperatorEnum.
        Updater.Execute(entityType, FieldName, oOperator.OperatorEnum, SearchValue, enmAction, ReplaceValue, currentLookup, False)

    End Sub

End Class
End Namespace
