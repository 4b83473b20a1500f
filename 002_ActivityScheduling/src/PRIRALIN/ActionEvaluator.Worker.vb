Namespace PRIRALIN
Partial Public Class ActionEvaluator

    Public Delegate Sub DoneExecutingEventHandler()

    Public ErrorDisplay As String = ""

    'Runs the action over every record found, one record after another
    Private Sub DoAction()
        ' Progress is reset before anything else, so a listener never sees counts left over from
        ' an earlier run, even if the record search below throws.
        CurrentEntity = 0
        ProgressVal = 0
        CurrentEntityText = Nothing
        Try
            Dim records As IList
            ' A lookup value, when present, is taken as the record set instead of searching. If it
            ' is not an IList, the cast throws and the Catch ends the run.
            If _hasLookup Then
                records = CType(_lookupValue, IList)
            Else
                records = FindRecords()
            End If

            ' Both counters take the record count. With an empty list the loop never runs, and the
            ' run still ends with DoneExecuting.
            TotalEntities = records.Count
            ProgressMax = records.Count
            For i As Integer = 0 To records.Count - 1
                ' The stop flag is checked only between records, so the record being processed is
                ' finished first, and records already written stay written.
                If ExitThread Then Exit For
                CurrentObject = records(i)
                ' The counters are one-based: at i = 0 they read 1, so after the last record
                ' ProgressVal equals ProgressMax.
                CurrentEntity = i + 1
                ProgressVal = i + 1
                CurrentEntityText = CurrentObject.ToString()

                Dim value As String = Eval(CurrentObject, _entityType, _action, _fieldName, _expression)
                ' Eval only computes the new value of the data actions; Nothing means it failed.
                Select Case _action
                    ' For any other action, the string Eval returns is ignored here.
                    Case Action.RemoveData, Action.InsertData, Action.AppendData, Action.SetData, Action.ReplaceData, Action.FieldActions
                        If value IsNot Nothing Then ActivityHelpers.WriteFieldValue(CurrentObject, _fieldName, value, False, _hideErrors, False)
                End Select
                ' Every record is saved unless the action is DeleteEntity, including records whose
                ' Eval returned Nothing.
                If _action <> Action.DeleteEntity Then CurrentObject.Update()
            Next
        Catch ex As Exception
            ' One exception ends the whole loop and skips the remaining records. With _hideErrors
            ' set, the failure leaves no trace here.
            If Not _hideErrors Then MsgBox(GetErrorMessage(ex), MsgBoxStyle.OkOnly)
        End Try
        ' These steps sit outside the Try, so they run after both success and failure, and
        ' DoneExecuting is always raised.
        IsWorking = False
        IsDone = True
        RaiseEvent DoneExecuting()
    End Sub

    'The records of the type whose field matches the operator and the search value
    Private Function FindRecords() As IList
        ' The one operator goes into a one-element array to match the single field and value.
        ' Company and contact searches take it last, the group search takes it fourth, and the
        ' opportunity search takes none.
        Dim operators() As Byte = {CByte(_comparisonOperator)}
        Select Case _entityType
            Case EntityType.Company
                Return ActivityHelpers.FindCompanies(New String() {_fieldName}, New Object() {_searchValue}, New Byte() {0}, New Byte() {0}, New Byte() {0}, operators)
            Case EntityType.Group
                Return ActivityHelpers.BuildGroupList(New String() {_fieldName}, New Object() {_searchValue}, New Byte() {0}, operators, New Byte() {0}, New Byte() {0})
            Case EntityType.Opportunity
                Return ActivityHelpers.CollectMatchingOpportunities(New String() {_fieldName}, New Object() {_searchValue})
            Case Else
                Return ActivityHelpers.FindContacts(New String() {_fieldName}, New Object() {_searchValue}, New Byte() {0}, New Byte() {0}, New Byte() {0}, operators)
        End Select
    End Function

    'The no-field run: the needle and expression were evaluated before it started
    Private Sub DoWork()
        ' With no records to visit, the run reports one finished unit and shows the resolved
        ' expression as its text.
        TotalEntities = 1
        ProgressMax = 1
        CurrentEntity = 1
        ProgressVal = 1
        CurrentEntityText = _resolvedExpression
        IsWorking = False
        IsDone = True
        RaiseEvent DoneExecuting()
    End Sub

    Private Sub SafeStartThread(ByVal thread As System.Threading.Thread)
        ' As a background thread, it does not keep the process alive when the application exits.
        thread.IsBackground = True
        thread.Start()
    End Sub

    Private Function Evaluate(ByVal text As String) As String
        Return CStr(MyEval.Evaluate(text))
    End Function

    Private Function EvaluateValue(ByVal text As String) As String
        Return Evaluate(text)
    End Function

    Private Function GetErrorMessage(ByVal ex As Exception) As String
        Return ex.Message
    End Function

    Private Sub LogError()
        General.WriteLog(Err.Description)
    End Sub

    'Escaped characters (a backslash and the character) are masked so that no separator is
    'found inside them, and unmasked again afterwards
    Private Function ProtectText(ByVal text As String) As String
        If text Is Nothing Then Return Nothing
        ' Each escaped character becomes U+E000 plus its code: "a\,b" (comma is 44) becomes "a",
        ' U+E02C, "b". RestoreText subtracts the offset and puts the backslash back.
        Return System.Text.RegularExpressions.Regex.Replace(text, "\\(.)", Function(m) ChrW(&HE000 + AscW(m.Groups(1).Value)))
    End Function

    Private Function RestoreText(ByVal text As String) As String
        If text Is Nothing Then Return Nothing
        Return System.Text.RegularExpressions.Regex.Replace(text, "[\uE000-\uEFFF]", Function(m) "\" & ChrW(AscW(m.Value) - &HE000))
    End Function

    Private Function ConvertParameter(ByVal text As String) As String
        ' Percent-encodes the text, so a space becomes %20.
        Return Uri.EscapeDataString(text)
    End Function

    Private Function GetNextDate(ByVal theDate As String, ByVal units As String) As String
        Return DateChange(theDate, units, "1")
    End Function

    Private Function WCase(ByVal text As String) As String
        ' "john SMITH" becomes "John Smith".
        Return StrConv(text, VbStrConv.ProperCase)
    End Function

    'Full-width letters, digits and signs to their plain forms
    Private Function T2H(ByVal text As String) As String
        Dim chars() As Char = text.ToCharArray()
        For i As Integer = 0 To chars.Length - 1
            ' Shifting U+FF01 to U+FF5E down by &HFEE0 lands on U+0021 to U+007E, so full-width A
            ' (U+FF21) becomes A (U+0041).
            If chars(i) >= ChrW(&HFF01) AndAlso chars(i) <= ChrW(&HFF5E) Then chars(i) = ChrW(AscW(chars(i)) - &HFEE0)
            If chars(i) = ChrW(&H3000) Then chars(i) = " "c
        Next
        Return New String(chars)
    End Function

    Private Function GetTransDate() As Date
        ' Only the date part is returned, with the time at midnight.
        Return Today
    End Function

End Class
End Namespace
