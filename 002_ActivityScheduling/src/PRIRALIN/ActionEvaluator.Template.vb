Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports ActivityScheduling

Namespace PRIRALIN
    Partial Public Class ActionEvaluator

        ''' <summary>
        ''' Expands each macro kind in a fixed order. Each loop runs until no token of its kind is
        ''' left, or until a token's opening is missing or never closed, which then stays as text;
        ''' text produced by a later kind is not seen by an earlier loop. On any uncaught
        ''' exception the function returns Nothing instead of partly expanded text.
        ''' </summary>
        Private Function ExpandTemplate(ByVal sText As String) As String
            ' Declared outside the date-shift loop, so a unit matching no Case keeps the interval
            ' from an earlier token in the same call, or the enum's zero value, DateInterval.Year,
            ' on the first token.
            Dim interval As DateInterval
            Dim elapsed As TimeSpan
            ' Like interval, this keeps the last assigned context when the current object's type
            ' matches no Case below.
            Dim context As ActivityHelpers.ProcessContext

            ' One Try covers every loop, so a failing CDate, CDbl, CInt or lookup in any kind
            ' stops all further expansion, not just that token.
            Try
                'regular expression matches
                While InStr(LCase(sText), DecryptString(51036), CompareMethod.Text) > 0
                    ' Mid from the marker position with length Len(sText) passes the whole tail,
                    ' so ExtractTokenAt sees everything after the opening; a Nothing result ends
                    ' this kind's loop.
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51036), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' Input and pattern are each expanded first, so macros inside them are
                    ' resolved before the regex runs.
                    Dim sInput As String = SplitAndSelect(sMacro, 1, True)
                    sInput = ExpandTemplate(sInput)
                    Dim sPattern As String = SplitAndSelect(sMacro, 2, True)
                    sPattern = ExpandTemplate(sPattern)
                    Dim sMatches As String = ""
                    Try
                        ' Singleline lets a dot match line breaks. An invalid pattern throws into
                        ' the catch below, leaving sMatches empty, so the token is simply removed.
                        Dim oMatches As MatchCollection = New Regex(sPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline).Matches(sInput)
                        ' Walks matches from last to first, so values are joined in reverse order;
                        ' input a1b2 with pattern \d yields 21.
                        For i As Integer = oMatches.Count - 1 To 0 Step -1
                            Try
                                sMatches = sMatches & oMatches(i).Value
                            Catch ex As Exception
                            End Try
                        Next
                    Catch ex As Exception
                    End Try
                    ' Replace swaps every identical copy of the token at once. A replacement that
                    ' still contains the token is picked up again by the loop.
                    sText = Replace(sText, sMacro, sMatches, 1, -1, CompareMethod.Text)
                End While

                'search and replace
                While InStr(LCase(sText), DecryptString(51052), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51052), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' Only the source is expanded; find and replace-with are taken literally after
                    ' trimming.
                    Dim sSource As String = SplitAndSelect(sMacro, 1, True)
                    sSource = ExpandTemplate(sSource)
                    Dim sFind As String = Trim(SplitAndSelect(sMacro, 2, True))
                    Dim sReplaceWith As String = Trim(SplitAndSelect(sMacro, 3, True))
                    ' The inner Replace is case-insensitive, so source Hello World, find world,
                    ' replace there gives Hello there, and that result replaces the token.
                    sText = Replace(sText, sMacro, Replace(sSource, sFind, sReplaceWith, 1, -1, CompareMethod.Text), 1, -1, CompareMethod.Text)
                End While

                'expressions
                While InStr(LCase(sText), DecryptString(51072), CompareMethod.Text) > 0
                    ' A new Evaluator is stored in the MyEval field on every pass, even when the
                    ' token then cannot be extracted.
                    MyEval = New Evaluator()
                    ' The expression argument is passed as read, without recursive expansion.
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51072), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' The result replaces the token only, so the text around it is kept.
                    sText = Replace(sText, sMacro, CStr(MyEval.Evaluate(SplitAndSelect(sMacro, 1, False))), 1, -1, CompareMethod.Text)
                End While

                'date shifts
                While InStr(LCase(sText), DecryptString(51086), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51086), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' The base date and amount must parse; a bad value throws to the outer catch
                    ' and ends the expansion.
                    Dim dtBase As DateTime = CDate(SplitAndSelect(sMacro, 1, True))
                    Dim sUnit As String = Trim(SplitAndSelect(sMacro, 2, True))
                    Dim dAmount As Double = CDbl(SplitAndSelect(sMacro, 3, True))
                    Dim bWithTime As Boolean = False
                    ' _hideErrors is forced on while the optional fourth argument is read and
                    ' restored in Finally, so a missing or non-Boolean value just leaves bWithTime
                    ' False and keeps the caller's setting.
                    Dim bHideErrors As Boolean = _hideErrors
                    Try
                        _hideErrors = True
                        bWithTime = CBool(SplitAndSelect(sMacro, 4, True))
                    Catch ex As Exception
                    Finally
                        _hideErrors = bHideErrors
                    End Try
                    ' The unit is matched lower-cased against several accepted spellings per
                    ' interval.
                    Select Case LCase(sUnit)
                        Case DecryptString(38014), DecryptString(38020), DecryptString(38030), DecryptString(38046)
                            interval = DateInterval.Second
                        Case DecryptString(37960), DecryptString(37970), DecryptString(51106)
                            interval = DateInterval.Minute
                        Case DecryptString(37920), DecryptString(37928), DecryptString(37942), DecryptString(37954)
                            interval = DateInterval.Hour
                        Case DecryptString(38064), DecryptString(38070), DecryptString(38080)
                            interval = DateInterval.Day
                        Case DecryptString(38092), DecryptString(38098), DecryptString(38106), DecryptString(38118)
                            ' Weeks have no interval of their own here, so they become days times
                            ' seven; an amount of 2 weeks adds 14 days.
                            interval = DateInterval.Day
                            dAmount = dAmount * 7
                        Case DecryptString(37988), DecryptString(38132), DecryptString(38146), DecryptString(51122)
                            interval = DateInterval.Month
                        Case DecryptString(33518), DecryptString(38162), DecryptString(38174), DecryptString(51132)
                            interval = DateInterval.Year
                    End Select
                    If Not bWithTime Then
                        ' Output uses the current culture's short date; with time requested, the
                        ' short time is appended after a separator string.
                        sText = Replace(sText, sMacro, DateAdd(interval, dAmount, dtBase).ToShortDateString(), 1, -1, CompareMethod.Text)
                    Else
                        sText = Replace(sText, sMacro, DateAdd(interval, dAmount, dtBase).ToShortDateString() & DecryptString(1316) & DateAdd(interval, dAmount, dtBase).ToShortTimeString(), 1, -1, CompareMethod.Text)
                    End If
                End While

                'position of a text
                While InStr(LCase(sText), DecryptString(51140), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51140), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    Dim sIn As String = SplitAndSelect(sMacro, 1, True)
                    Dim sSearch As String = SplitAndSelect(sMacro, 2, True)
                    ' InStr gives a 1-based, case-insensitive position, or 0 when absent; in
                    ' abcdef, CD gives 3. Neither argument is expanded.
                    sText = Replace(sText, sMacro, CStr(InStr(sIn, sSearch, CompareMethod.Text)), 1, -1, CompareMethod.Text)
                End While

                'part of a text
                While InStr(LCase(sText), DecryptString(51156), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51156), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    Dim sSource As String = SplitAndSelect(sMacro, 1, True)
                    sSource = ExpandTemplate(sSource)
                    ' Start and length go through CDbl then CInt, so 2.5 rounds to 2 with banker's
                    ' rounding. Mid is 1-based: Mid of abcdef from 2 for 3 gives bcd, and a start
                    ' past the end gives empty text.
                    Dim iStart As Integer = CInt(CDbl(SplitAndSelect(sMacro, 2, True)))
                    Dim iLength As Integer = CInt(CDbl(SplitAndSelect(sMacro, 3, True)))
                    sText = Replace(sText, sMacro, Mid(sSource, iStart, iLength), 1, -1, CompareMethod.Text)
                End While

                'days since a date
                While InStr(LCase(sText), DecryptString(51168), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51168), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' A start equal to the fixed date from DecryptString(10344) yields empty text
                    ' instead of a count.
                    Dim dtStart As DateTime = CDate(SplitAndSelect(sMacro, 1, False))
                    If dtStart <> CDate(DecryptString(10344)) Then
                        ' TimeSpan.Days counts whole days and drops the remainder, so a start two
                        ' days and five hours ago gives 2; a future start gives a negative count.
                        elapsed = New TimeSpan(Now.Ticks - dtStart.Ticks)
                        sText = Replace(sText, sMacro, CStr(elapsed.Days), 1, -1, CompareMethod.Text)
                    Else
                        sText = Replace(sText, sMacro, "", 1, -1, CompareMethod.Text)
                    End If
                End While

                'years since a date
                While InStr(LCase(sText), DecryptString(51192), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51192), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    Dim dtFrom As DateTime = CDate(SplitAndSelect(sMacro, 1, False))
                    If dtFrom <> CDate(DecryptString(10344)) Then
                        Dim dtCheck As DateTime = dtFrom
                        ' Starts from the difference in calendar years and corrects below once the
                        ' anniversary in the current year is known.
                        Dim iYears As Integer = Now.Year - dtFrom.Year
                        Do While dtCheck.Year <> Now.Year
                            ' Steps a year toward this year, backwards for a date in a later year.
                            ' AddYears moves 29 February to 28 February in non-leap years, so that
                            ' anniversary counts from the 28th.
                            dtCheck = dtCheck.AddYears(Math.Sign(Now.Year - dtCheck.Year))
                        Loop
                        ' The comparison includes the time of day. From a date in June ten years
                        ' back, checked in March, iYears is 10 but this June's anniversary is
                        ' still ahead, so 9 is written.
                        If dtCheck > Now Then
                            iYears -= 1
                        End If
                        sText = Replace(sText, sMacro, CStr(iYears), 1, -1, CompareMethod.Text)
                    Else
                        sText = Replace(sText, sMacro, "", 1, -1, CompareMethod.Text)
                    End If
                End While

                'proper case
                While InStr(LCase(sText), DecryptString(51218), CompareMethod.Text) > 0
                    Dim sMacro As String = ""
                    Try
                        ' An extraction error leaves sMacro as an empty string rather than
                        ' Nothing, so the loop continues to the content step.
                        sMacro = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51218), CompareMethod.Text), Len(sText)))
                    Catch ex As Exception
                    End Try
                    If sMacro Is Nothing Then Exit While
                    Dim sContent As String = ""
                    Try
                        ' Content is what follows the first seven characters of the token, minus
                        ' its final character; a 20-character token yields characters 8 to 19.
                        sContent = Mid(sMacro, 8, Len(sMacro) - 8)
                    Catch ex As Exception
                    End Try
                    If Len(Trim(sContent)) > 0 Then
                        ' ProperCase capitalises each word's first letter and lowercases the rest.
                        ' The fixed pair replacements that follow run on the whole text,
                        ' case-sensitively, not only on the converted part.
                        sText = Replace(sText, sMacro, StrConv(sContent, VbStrConv.ProperCase, 0), 1, -1, CompareMethod.Text)
                        sText = Replace(sText, DecryptString(38234), DecryptString(38244))
                        sText = Replace(sText, DecryptString(38254), DecryptString(38264))
                        sText = Replace(sText, DecryptString(38274), DecryptString(38286))
                        sText = Replace(sText, DecryptString(38298), DecryptString(38310))
                        sText = Replace(sText, DecryptString(38322), DecryptString(38332))
                        sText = Replace(sText, DecryptString(38342), DecryptString(38352))
                        sText = Replace(sText, DecryptString(38362), DecryptString(38372))
                        sText = Replace(sText, DecryptString(38382), DecryptString(38392))
                        sText = Replace(sText, DecryptString(38402), DecryptString(38412))
                        Try
                            ' These end checks look at the last three or four characters of the
                            ' whole text; on text too short, Mid throws, the empty Catch absorbs
                            ' it and the check is skipped.
                            If Mid(sText, Len(sText) - 2, 3) = DecryptString(51236) Then
                                ' Keeps all but the last two characters, so the first of the three
                                ' compared characters stays and the last two are replaced.
                                sText = Mid(sText, 1, Len(sText) - 2) & DecryptString(51246)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Mid(sText, Len(sText) - 3, 4) = DecryptString(51256) Then
                                ' Here four characters are compared and all but the last three are
                                ' kept, so only the final three are swapped.
                                sText = Mid(sText, 1, Len(sText) - 3) & DecryptString(51268)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Mid(sText, Len(sText) - 3, 4) = DecryptString(51280) Then
                                sText = Mid(sText, 1, Len(sText) - 3) & DecryptString(51292)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Mid(sText, Len(sText) - 2, 3) = DecryptString(38422) Then
                                sText = Mid(sText, 1, Len(sText) - 2) & DecryptString(38462)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Mid(sText, Len(sText) - 2, 3) = DecryptString(38432) Then
                                sText = Mid(sText, 1, Len(sText) - 2) & DecryptString(38472)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Mid(sText, Len(sText) - 2, 3) = DecryptString(38452) Then
                                sText = Mid(sText, 1, Len(sText) - 2) & DecryptString(38492)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Mid(sText, Len(sText) - 2, 3) = DecryptString(38442) Then
                                sText = Mid(sText, 1, Len(sText) - 2) & DecryptString(38482)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Mid(sText, Len(sText) - 2, 3) = DecryptString(51304) Then
                                sText = Mid(sText, 1, Len(sText) - 2) & DecryptString(51314)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            ' Runs over the whole text after the fixed replacements; any failure
                            ' leaves the text as it was.
                            sText = RestoreDoubledCapitals(sText)
                        Catch ex As Exception
                        End Try
                    Else
                        ' Empty or blank content removes the token. This String.Replace is
                        ' case-sensitive, unlike the other replacements here.
                        sText = sText.Replace(sMacro, "")
                    End If
                End While

                'upper case
                While InStr(LCase(sText), DecryptString(51324), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51324), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    Dim sContent As String = ""
                    Try
                        ' Same cut as proper case but after a six-character opening: the final
                        ' character is dropped.
                        sContent = Mid(sMacro, 7, Len(sMacro) - 7)
                    Catch ex As Exception
                    End Try
                    sText = Replace(sText, sMacro, StrConv(sContent, VbStrConv.Uppercase, 0), 1, -1, CompareMethod.Text)
                End While

                'lower case
                While InStr(LCase(sText), DecryptString(51340), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51340), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    Dim sContent As String = ""
                    Try
                        sContent = Mid(sMacro, 7, Len(sMacro) - 7)
                    Catch ex As Exception
                    End Try
                    sText = Replace(sText, sMacro, StrConv(sContent, VbStrConv.Lowercase, 0), 1, -1, CompareMethod.Text)
                End While

                While InStr(LCase(sText), DecryptString(51356), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51356), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' The first argument goes to ConvertParameter without recursive expansion, and
                    ' its result replaces the token.
                    sText = Replace(sText, sMacro, ConvertParameter(SplitAndSelect(sMacro, 1, False)), 1, -1, CompareMethod.Text)
                End While

                'activities for the current record
                While InStr(LCase(sText), DecryptString(51378), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51378), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    Dim sActivity As String = SplitAndSelect(sMacro, 1, False)
                    ' GetType().ToString gives the runtime type's full name, which selects the
                    ' activity context.
                    Dim sObjectType As String = CurrentObject.GetType().ToString()
                    Select Case sObjectType
                        Case DecryptString(50698)
                            context = ActivityHelpers.ProcessContext.Contact
                        Case DecryptString(50818)
                            context = ActivityHelpers.ProcessContext.Group
                        Case DecryptString(50762)
                            context = ActivityHelpers.ProcessContext.Company
                        Case DecryptString(51412)
                            context = ActivityHelpers.ProcessContext.Opportunity
                    End Select
                    ' The activity is registered with the context's numeric value before being
                    ' started; the token is then removed and leaves no text.
                    ActivityHelpers.RegisterActivity(sActivity, CStr(CInt(context)), False, False)
                    StartActivity(sActivity, context, DecryptString(51494))
                    sText = Replace(sText, sMacro, "", 1, -1, CompareMethod.Text)
                End While

                'running numbers
                If Not _runningNumberSeeded And InStr(LCase(sText), DecryptString(51526), CompareMethod.Text) > 0 Then
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51526), CompareMethod.Text), Len(sText)))
                    If LCase(sMacro) <> DecryptString(51550) Then
                        _runningNumber = CInt(Val(SplitAndSelect(sMacro, 1, False)))
                        _runningNumberSeeded = True
                    End If
                End If
                ' The counter rises after each replacement; because Replace swaps every identical
                ' copy, repeated identical tokens share a number. Seeded with 5, the first
                ' distinct token gets 5 and the next gets 6.
                While InStr(LCase(sText), DecryptString(51526), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51526), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    sText = Replace(sText, sMacro, CStr(_runningNumber), 1, -1, CompareMethod.Text)
                    _runningNumber += 1
                End While

                'stored running numbers
                If Not _storedNumberLoaded And InStr(LCase(sText), DecryptString(51576), CompareMethod.Text) > 0 Then
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51576), CompareMethod.Text), Len(sText)))
                    If LCase(sMacro) <> DecryptString(51606) Then
                        _storedNumber = CInt(Val(SplitAndSelect(sMacro, 1, False)))
                        ' The folder comes from a LocalMachine registry value named after the
                        ' product; when empty, the parent of the application folder is used and
                        ' written back to the registry.
                        Dim sStored As String = CStr(GetRegistryValue(RegistryHive.LocalMachine, DecryptString(51638), My.Application.Info.ProductName & DecryptString(51678)))
                        Dim sFolder As String
                        If Len(sStored) > 0 Then
                            sFolder = sStored
                        Else
                            sFolder = Directory.GetParent(My.Application.Info.DirectoryPath).FullName
                            General.SetRegistryValue(RegistryHive.LocalMachine, DecryptString(51638), My.Application.Info.ProductName & DecryptString(51678), Directory.GetParent(My.Application.Info.DirectoryPath).FullName, False)
                        End If
                        ' A trailing separator is added to the folder before the file name is
                        ' appended.
                        _counterFilePath = sFolder
                        If Mid(_counterFilePath, Len(_counterFilePath), 1) <> DecryptString(1646) Then
                            _counterFilePath = _counterFilePath & DecryptString(1646)
                        End If
                        _counterFilePath = _counterFilePath & My.Application.Info.ProductName & DecryptString(51714)
                        ' The whole file is read as bytes and decoded with Encoding.Default; an
                        ' empty file gives empty text, which Val reads as 0.
                        If File.Exists(_counterFilePath) Then
                            Dim fs As FileStream = New FileStream(_counterFilePath, FileMode.Open, FileAccess.Read)
                            Dim bytes(CInt(fs.Length - 1)) As Byte
                            fs.Read(bytes, 0, CInt(fs.Length))
                            fs.Close()
                            ' Only a larger stored number replaces the seed, so a file value of 40
                            ' with a seed of 100 keeps 100.
                            If Val(Encoding.Default.GetString(bytes)) > _storedNumber Then
                                _storedNumber = CInt(Val(Encoding.Default.GetString(bytes)))
                            End If
                        End If
                        _storedNumberLoaded = True
                    End If
                End If
                While InStr(LCase(sText), DecryptString(51576), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51576), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' Only the mask's length matters; the number is left-padded with the pad
                    ' string until it is as long as the mask, so 42 with a five-character mask
                    ' gets three pads.
                    Dim sMask As String = SplitAndSelect(sMacro, 1, True)
                    Dim sNumber As String = CStr(_storedNumber)
                    Do While Len(sNumber) < Len(sMask)
                        sNumber = DecryptString(34226) & sNumber
                    Loop
                    sText = Replace(sText, sMacro, sNumber, 1, -1, CompareMethod.Text)
                    ' Increments per replaced token, the same way as the running counter.
                    _storedNumber += 1
                End While

                'field values
                While InStr(LCase(sText), DecryptString(51738), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51738), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' The token is removed from the text first; the second argument is expanded
                    ' and written into the field named by the first.
                    sText = Replace(sText, sMacro, String.Empty, 1, -1, CompareMethod.Text)
                    Dim sValue As String = SplitAndSelect(sMacro, 2, True)
                    sValue = ExpandTemplate(sValue)
                    ActivityHelpers.WriteFieldValue(CurrentObject, SplitAndSelect(sMacro, 1, True), sValue, False, False, False)
                    ' After each field write, a method named by DecryptString(5236) is called on
                    ' the current object by late binding.
                    CallByName(CurrentObject, DecryptString(5236), CallType.Method)
                End While

                While InStr(LCase(sText), DecryptString(51756), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51756), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    ' A token equal to the fixed string from DecryptString(51770) gets the pad
                    ' string; otherwise the argument is parsed with CDbl and written back, so
                    ' 007.50 becomes 7.5 in a culture using a dot.
                    If LCase(sMacro) <> DecryptString(51770) Then
                        Dim sNumber As String = SplitAndSelect(sMacro, 1, True)
                        sNumber = CStr(CDbl(sNumber))
                        sText = Replace(sText, sMacro, sNumber, 1, -1, CompareMethod.Text)
                    Else
                        sText = Replace(sText, sMacro, DecryptString(34226), 1, -1, CompareMethod.Text)
                    End If
                End While

                'formatted values
                While InStr(LCase(sText), DecryptString(51786), CompareMethod.Text) > 0
                    Dim sMacro As String = ExtractTokenAt(Mid(sText, InStr(LCase(sText), DecryptString(51786), CompareMethod.Text), Len(sText)))
                    If sMacro Is Nothing Then Exit While
                    If LCase(sMacro) <> DecryptString(51804) Then
                        Dim sValue As String = SplitAndSelect(sMacro, 1, True)
                        Dim sFormat As String = SplitAndSelect(sMacro, 2, True)
                        Dim sFormatted As String = ""
                        ' The value is tried as a date, then as a number when CleanNumber returns
                        ' it unchanged, else as plain text; format {0:0.00} with 3.14159 gives
                        ' 3.14.
                        If IsDate(sValue) Then
                            sFormatted = String.Format(sFormat, CDate(sValue))
                        ElseIf General.CleanNumber(sValue, True, False, False) = sValue Then
                            sFormatted = String.Format(sFormat, CDbl(sValue))
                        Else
                            sFormatted = String.Format(sFormat, sValue)
                        End If
                        sText = Replace(sText, sMacro, sFormatted, 1, -1, CompareMethod.Text)
                    Else
                        sText = Replace(sText, sMacro, "", 1, -1, CompareMethod.Text)
                    End If
                End While

                ' Date tokens are expanded after every other kind, so they also see text produced
                ' by all the loops above.
                sText = ExpandDateTokens(sText)
                ExpandTemplate = sText
            Catch ex As Exception
                ' The message joins a fixed prefix with the exception's message, and is shown only
                ' when _hideErrors is off.
                If Not _hideErrors Then
                    MsgBox(DecryptString(51824) & ex.Message, MsgBoxStyle.OkOnly, Nothing)
                End If
            End Try
        End Function

    End Class
End Namespace
