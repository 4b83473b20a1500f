' Helpers that prepare text for expression evaluation and take it apart: normalising letter pairs,
' cutting out a balanced leading token, picking one delimited argument, and handing text to an
' Evaluator whose value requests are answered here. ReplaceWithEvaluator drives the pipeline, and
' SplitAndSelect uses ProtectText and RestoreText so its result comes back in the form it was
' given. Errors are caught locally, shown only when _hideErrors is off, and reported to callers as
' Nothing.
Namespace PRIRALIN
    Partial Public Class ActionEvaluator

        ''' <summary>
        ''' Handed to expressions by ResolveRequestedValue, so it is Nothing there until assigned.
        ''' </summary>
        Private _ownerForm As System.Windows.Forms.Form

#Region "Preprocesador"

        Private Function RestoreDoubledCapitals(ByVal text As String) As String
            Try
                Dim letterCode As Integer
                Dim digit As Integer
                Dim mixedPair As String
                Dim upperPair As String

                ' Codes 65 to 90 are A to Z; code 91 is '[', whose lowercase is itself, so that
                ' pass changes nothing.
                For letterCode = 65 To 91
                    For digit = 0 To 9
                        mixedPair = ChrW(letterCode) & LCase(ChrW(letterCode)) & CStr(digit)
                        upperPair = ChrW(letterCode) & ChrW(letterCode) & CStr(digit)
                        ' For example "Aa3" becomes "AA3", while "Ab3" or "Aa" with no digit after
                        ' it are left alone.
                        text = Replace(text, mixedPair, upperPair)
                    Next
                Next

                Return text
            Catch ex As Exception
                If Not _hideErrors Then MsgBox("#000000000: Generic: Desprotegiendo datos ofuscados." & vbCrLf & ex.ToString())
            End Try

            Return Nothing

        End Function

        Private Function ExtractTokenAt(ByVal o As String) As String
            Dim depth As Integer
            Dim pos As Integer
            Try
                Dim started As Boolean = False
                Dim total As Integer = Len(o)

                ' The depth counter rises on the opening marker and falls on the closing one, so
                ' nested pairs are skipped until the first one closes.
                For pos = 1 To total
                    If Mid(o, pos, 1) = "" Then
                        depth += 1
                        started = True
                    ElseIf Mid(o, pos, 1) = "" Then
                        depth -= 1
                    End If

                    If depth = 0 And started Then
                        ' Returns the prefix up to and including the balancing marker; if depth
                        ' never returns to zero, the loop ends and Nothing is returned.
                        Return Mid(o, 1, pos)
                    End If
                Next
            Catch ex As Exception
                If Not _hideErrors Then MsgBox("#000000000: Generic: Protegiendo datos." & vbCrLf & ex.ToString())
            End Try

            Return Nothing

        End Function

        Private Function SplitAndSelect(ByVal o As String, ByVal index As Integer, Optional ByVal removeQuotes As Boolean = False) As String
            Dim quotes As Integer
            Dim level As Integer
            Dim pos As Integer
            Dim wasProtected As Boolean
            Dim total As Integer
            Dim c As String
            Dim plain As String
            Dim item As String
            Try
                Dim start As Integer = -1
                Dim parts As New ArrayList

                wasProtected = False
                ' The text is split in its protected form, and the chosen part is restored
                ' afterwards so the caller gets text in the form it passed in.
                If o <> ProtectText(o) Then
                    wasProtected = True
                    o = ProtectText(o)
                End If

                o = Replace(o, "", "", 1, -1, CompareMethod.Text)
                total = Len(o)

                For pos = 1 To total
                    c = Mid(o, pos, 1)
                    If c = "" Then
                        ' A separator splits only at nesting level 1 and while the quote count is
                        ' even, so separators inside deeper brackets or quoted text stay inside
                        ' the part.
                        If level = 1 And IsEven(quotes) Then
                            parts.Add(Mid(o, start, pos - start))
                            start = pos + 1
                        End If
                    ElseIf c = "" Then
                        level += 1
                        If level = 1 Then
                            start = pos + 1
                        End If
                    ElseIf c = "" Then
                        If level = 1 Then
                            parts.Add(Mid(o, start, pos - start))
                        End If
                        level -= 1
                    ElseIf c = "" Then
                        quotes += 1
                    End If
                Next

                If removeQuotes Then
                    ' The index is 1-based; an index past the last part throws, which is caught,
                    ' and the method returns Nothing.
                    plain = CStr(parts.Item(index - 1)).Replace("", "")
                    If wasProtected Then
                        plain = RestoreText(plain)
                    End If
                    Return plain
                Else
                    item = CStr(parts.Item(index - 1))
                    If wasProtected Then
                        item = RestoreText(item)
                    End If
                    Return item
                End If
            Catch ex As Exception
                If Not _hideErrors Then MsgBox("" & ex.ToString())
            End Try

            Return Nothing

        End Function

        Private Function IsEven(ByVal count As Integer) As Boolean
            Try
                Dim rest As Integer = count

                ' Counting down by two leaves 1 for odd input and 0 or 2 for even input: 7 goes to
                ' 5, 3, 1 and gives False. Negative counts skip the loop and reach the final
                ' False.
                Do While rest > 2
                    rest -= 2
                Loop

                If rest = 1 Then
                    Return False
                ElseIf rest = 2 Or rest = 0 Then
                    Return True
                End If
            Catch ex As Exception
                If Not _hideErrors Then MsgBox("" & ex.ToString())
            End Try

            Return False

        End Function

        Private Sub ResolveRequestedValue(ByVal o As String, ByRef value As Object) Handles MyEval.ResolveValue
            Try
                ' Matching is case-insensitive; a name that matches no branch leaves value
                ' untouched.
                Dim key As String = LCase(o)

                If key = "" Then
                    value = _ownerForm
                ElseIf key = "" Then
                    value = Now
                ElseIf key = "" Then
                    value = ""
                ElseIf key = "" Then
                    value = CurrentObject
                End If
            Catch ex As Exception
                If Not _hideErrors Then MsgBox("" & ex.ToString())
            End Try
        End Sub

        Private Function ReplaceWithEvaluator(ByVal o As String, ByVal source As Object) As String
            ' A fresh Evaluator is made on each call; assigning it to MyEval attaches the Handles
            ' clause of ResolveRequestedValue to it.
            MyEval = New Evaluator()

            o = RestoreText(ExpandMergeTokens(o, source))
            o = ProtectText(ExpandTemplate(o))

            If o.Contains("") Then
                Try
                    ' If evaluation throws, the error is dropped and the expanded, protected text
                    ' is returned unchanged.
                    o = CStr(MyEval.Evaluate(o))
                Catch ex As Exception
                End Try
            End If

            Return o
        End Function

#End Region

    End Class
End Namespace
