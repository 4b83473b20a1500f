' Expands function-style tokens embedded in a text into computed values. ExpandDateTokens walks a
' fixed table of token names in order. For each name it finds, it repeatedly locates an occurrence
' ignoring case, cuts the whole token out with ExtractTokenAt and reads its pieces through
' SplitAndSelect. It then substitutes a value from a date helper, EvaluateValue,
' General.ConvertString or a built-in string or date function. The text is rewritten in place and
' names are handled in table order, so a later token sees the output of every earlier expansion.
Namespace PRIRALIN
Partial Public Class ActionEvaluator

#Region "   メソッド"

#Region "   一般関数"
    ''' <summary>
    ''' Returns txt with every recognised token replaced by its computed value; text holding none of
    ''' the table's names comes back unchanged. Errors from CInt, CDate or Mid in the branches are
    ''' not caught here and reach the caller, leaving the text partly expanded.
    ''' </summary>
    Private Function ExpandDateTokens(ByVal txt As String) As String

        ' The position of a name in this table fixes when it is expanded, so reordering entries
        ' changes which tokens can consume the output of others.
        Dim tokens() As String = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}

        For i As Integer = 0 To tokens.Length - 1

            ' String.Contains is an ordinal, case-sensitive test, whereas the inner loops search
            ' with UCase. A branch is entered only when the name appears in the exact casing of
            ' the table, but once entered it expands occurrences in any casing.
            If txt.Contains(tokens(i) & "") Then

                ' Each Case is matched against the current table name, and only the first Case
                ' equal to it runs.
                Select Case tokens(i)

                    Case ""
                        ' The loop ends when no occurrence of the token remains in any casing,
                        ' so each pass must remove the text it found; a result that still
                        ' contains the token name is picked up again on the next pass. A token
                        ' whose opening is missing or never closed ends the loop and stays as text.
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            ' InStr on the upper-cased text gives the 1-based start of the name,
                            ' and Mid takes everything from there to the end, so ExtractTokenAt
                            ' always sees the token at the front of its input.
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Replace swaps every identical copy of the token text at once, so two
                            ' copies of the same token cost a single DateChange call; the three
                            ' pieces go to it unevaluated.
                            txt = Replace(txt, item, DateChange(SplitAndSelect(item, 1, True), SplitAndSelect(item, 2, True), SplitAndSelect(item, 3, True)))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Same pattern with two pieces passed to NowPlus.
                            txt = Replace(txt, item, NowPlus(SplitAndSelect(item, 1, True), SplitAndSelect(item, 2, True)))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Same pattern with two pieces passed to TodayPlus.
                            txt = Replace(txt, item, TodayPlus(SplitAndSelect(item, 1, True), SplitAndSelect(item, 2, True)))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Only the first piece is used; it is handed to MakeCurrent.
                            txt = Replace(txt, item, MakeCurrent(SplitAndSelect(item, 1, True)))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Two pieces go to GetNextDate; anything the helper returns, including
                            ' surrounding text, is substituted as is.
                            txt = Replace(txt, item, GetNextDate(SplitAndSelect(item, 1, True), SplitAndSelect(item, 2, True)))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' The first piece is read with the False flag, evaluated, stripped of
                            ' a fixed substring and trimmed before substitution.
                            txt = Replace(txt, item, Trim(Replace(EvaluateValue(SplitAndSelect(item, 1, False)), "", "")))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Both pieces are stripped of a fixed substring before evaluation, in
                            ' contrast to the branches that strip after evaluating.
                            Dim source As String = EvaluateValue(Replace(SplitAndSelect(item, 1, False), "", ""))
                            Dim search As String = EvaluateValue(Replace(SplitAndSelect(item, 2, False), "", ""))
                            ' InStr gives the 1-based position of search in source, or 0 when
                            ' absent; for source "abcde" and search "cd" the token becomes "3".
                            txt = Replace(txt, item, CStr(InStr(source, search)))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            Dim value As String = EvaluateValue(Replace(SplitAndSelect(item, 1, False), "", ""))
                            ' Len returns 0 for a Nothing value, so an empty evaluation yields
                            ' "0".
                            txt = Replace(txt, item, CStr(Len(value)))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Value is typed Object so the Try block below can replace the string
                            ' with a Date or Double, which changes how Format interprets style.
                            Dim value As Object = Replace(EvaluateValue(SplitAndSelect(item, 1, True)), "", "")
                            Dim style As String = Replace(EvaluateValue(SplitAndSelect(item, 2, True)), "", "")
                            Try
                                ' Two keywords select the current date and time or today's date
                                ' instead of the literal text.
                                If value.ToString.ToUpper = "" Then
                                    value = Now
                                ElseIf value.ToString.ToUpper = "" Then
                                    value = Today
                                ElseIf CDbl(value) = CDbl(General.ConvertString(value, True, True, False)) Then
                                    value = CDbl(value)
                                End If
                            Catch ex As Exception
                            End Try
                            ' Format runs outside the Try, so a failure here is not swallowed.
                            txt = Replace(txt, item, Format(value, style))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' The evaluated and stripped first piece passes through
                            ' General.ConvertString with all three flags False.
                            txt = Replace(txt, item, General.ConvertString(Replace(EvaluateValue(SplitAndSelect(item, 1, True)), "", ""), False, False, False))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            txt = Replace(txt, item, UCase(Replace(EvaluateValue(SplitAndSelect(item, 1, True)), "", "")))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            txt = Replace(txt, item, LCase(Replace(EvaluateValue(SplitAndSelect(item, 1, True)), "", "")))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' WCase receives the evaluated first piece after the fixed substring
                            ' is removed.
                            txt = Replace(txt, item, WCase(Replace(EvaluateValue(SplitAndSelect(item, 1, True)), "", "")))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            Dim value As String = EvaluateValue(Replace(SplitAndSelect(item, 1, False), "", ""))
                            ' CInt throws on non-numeric text; Mid then requires start of at least
                            ' 1 and a non-negative length, so Mid("ABCDEF", 2, 3) gives "BCD"
                            ' while a start of 0 throws.
                            Dim start As Integer = CInt(EvaluateValue(Replace(SplitAndSelect(item, 2, False), "", "")))
                            Dim length As Integer = CInt(EvaluateValue(Replace(SplitAndSelect(item, 3, False), "", "")))
                            txt = Replace(txt, item, Mid(value, start, length))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' CDate parses both pieces using the current culture, and an
                            ' unparsable date throws out of the method.
                            Dim firstDate As Date = CDate(SplitAndSelect(item, 1, True))
                            Dim secondDate As Date = CDate(SplitAndSelect(item, 2, True))
                            ' Only a first date strictly later than the second takes this branch;
                            ' equal dates fall to the Else result.
                            If firstDate.Ticks > secondDate.Ticks Then
                                txt = Replace(txt, item, "")
                            Else
                                txt = Replace(txt, item, "")
                            End If
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' The current local time is rendered with a fixed format string, once
                            ' per expansion pass.
                            txt = Replace(txt, item, Now.ToString(""))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            txt = Replace(txt, item, Now.ToString(""))
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' ToShortDateString follows the current culture, so the output differs
                            ' between machines.
                            txt = Replace(txt, item, Now.ToShortDateString)
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            txt = Replace(txt, item, Now.ToShortTimeString)
                        Loop

                    Case ""
                        Do While InStr(UCase(txt), tokens(i).ToUpper & "") > 0
                            Dim item As String = ExtractTokenAt(Mid(txt, InStr(UCase(txt), tokens(i).ToUpper & "", CompareMethod.Text), Len(txt)))
                            If item Is Nothing Then Exit Do
                            ' Now is read twice, so the date and time parts can straddle midnight
                            ' when the call crosses it.
                            txt = Replace(txt, item, Now.ToShortDateString & "" & Now.ToShortTimeString)
                        Loop

                End Select
            End If
        Next
        ' Txt now holds the results of every table entry applied in order.
        Return txt

    End Function
#End Region

#End Region

End Class
End Namespace
