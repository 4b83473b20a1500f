' Turns loosely formatted values into a DateTime: date objects, Unix timestamps, compact digit
' strings, ISODATE(...) wrappers and separated date-time text. ParseDate tries these formats in a
' fixed order and returns at the first one that yields a date. A format that throws is swallowed,
' and the next attempt runs. When no text format matches, the original value goes to a plain
' CDate. Any failure there, like null, DBNull or blank input, gives DateTime.MinValue, and nothing
' is kept between calls.
Namespace BatchUpdater4ActAddin
    Partial Public Module General

#Region "ConversionFunctions"

#Region "Private Functions"

        '''<summary>Converts a value to a DateTime</summary>
        '''<param name="e">Input object to convert to a DateTime</param>
        '''<returns></returns>
        Friend Function ParseDate(ByVal e As Object) As DateTime
            ' The outer Try means the function never throws. Any exception the inner blocks do not
            ' handle, including one from the object's own ToString, ends in DateTime.MinValue.
            Try
                ' Null, DBNull and whitespace-only input all map to DateTime.MinValue. That is the
                ' same value returned for unparseable input, so callers cannot tell an empty field
                ' from a bad one.
                If TypeOf e Is DBNull Then Return DateTime.MinValue
                If e Is Nothing Then Return DateTime.MinValue
                If Trim(e.ToString()) = "" Then Return DateTime.MinValue

                ' A boxed Nullable(Of DateTime) arrives as a plain boxed DateTime, so values
                ' already typed as dates are returned here before any text handling.
                If TypeOf e Is DateTime Or TypeOf e Is DateTime? Then Return CDate(e)

                Try
                    Dim s As String = CStr(e)
                    ' Val reads only the leading numeric part of the text, so "2024-03-15" gives
                    ' 2024 and text starting with a letter gives 0. This number is what the
                    ' timestamp branches below add to 1970.
                    Dim number As Decimal = CDec(Val(s))
                    ' Any text containing a dot is treated as a time span added to the current
                    ' moment. If that parse throws, the exception skips every later text format
                    ' and control drops to the final CDate of the original value, so dotted text
                    ' never reaches the formats below.
                    If s.Contains(".") Then
                        Dim timeText As String = Replace(UCase(s), "", "")
                        Dim evaluate As Date = DateTime.Now
                        evaluate = evaluate.Add(TimeSpan.Parse(timeText))
                        Return evaluate
                    End If

                    'Numbers DateFormat
                    Try
                        ' The digit formats apply only when Val's number equals what
                        ' GetNumericPart gives for the same text. An exception anywhere in this
                        ' block is swallowed, such as CDate rejecting a day 30 in February, so the
                        ' separator-based formats below still get a try.
                        If number = CDec(GetNumericPart(s, True, False, False)) Then
                            ' Digit strings of 9 to 11 characters are seconds counted from 1 Jan
                            ' 1970, and 15 to 17 characters are milliseconds from the same date.
                            If Len(s) > 8 And Len(s) < 12 And Not s.Contains("-") And Not s.Contains("/") And Not s.Contains(":") Then
                                ' CDate gives a DateTime of unspecified kind, which ToLocalTime
                                ' treats as UTC, so the epoch sum is shifted into the machine's
                                ' time zone. For example "1000000000" is 2001-09-09 01:46:40 UTC,
                                ' returned as local time.
                                Dim baseDate As Date = CDate("1/1/1970 00:00:00")
                                baseDate = baseDate.AddSeconds(number)
                                Return baseDate.ToLocalTime()
                            ElseIf Len(s) > 14 And Len(s) < 18 And Not s.Contains("/") And Not s.Contains(":") Then
                                Dim baseDate As Date = CDate("1/1/1970 00:00:00")
                                baseDate = baseDate.AddMilliseconds(number)
                                Return baseDate.ToLocalTime()
                            ElseIf Len(s) = 8 Then
                                Dim yyyy As Integer = CInt(Mid(s, 1, 4))
                                Dim mm As Integer = CInt(Mid(s, 5, 2))
                                Dim dd As Integer = CInt(Mid(s, 7, 2))
                                If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                                    Return CDate(yyyy & "/" & mm & "/" & dd)
                                End If
                                yyyy = CInt(Mid(s, 5, 4))
                                mm = CInt(Mid(s, 1, 2))
                                dd = CInt(Mid(s, 3, 2))
                                If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                                    Return CDate(yyyy & "/" & mm & "/" & dd)
                                End If
                                yyyy = CInt(Mid(s, 5, 4))
                                mm = CInt(Mid(s, 3, 2))
                                dd = CInt(Mid(s, 1, 2))
                                If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                                    Return CDate(yyyy & "/" & mm & "/" & dd)
                                End If
                            ElseIf Len(s) = 12 Then
                                Dim yyyy As Integer = CInt(Mid(s, 1, 4))
                                Dim mm As Integer = CInt(Mid(s, 5, 2))
                                Dim dd As Integer = CInt(Mid(s, 7, 2))
                                If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                                    Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                                End If
                                yyyy = CInt(Mid(s, 5, 4))
                                mm = CInt(Mid(s, 1, 2))
                                dd = CInt(Mid(s, 3, 2))
                                If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                                    Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                                End If
                                yyyy = CInt(Mid(s, 5, 4))
                                mm = CInt(Mid(s, 3, 2))
                                dd = CInt(Mid(s, 1, 2))
                                If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                                    Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    'Greedy Datetime Returns
                    If s = "sep" Then Return DateTime.Now
                    ' Only an upper-case ISODATE marker with a closing parenthesis enters here,
                    ' and such text never tries the separator formats. If the trimmed inner text
                    ' is neither 24 nor 20 characters long, control goes on to the final CDate of
                    ' the original value.
                    If s.Contains("ISODATE") And s.Contains(")") Then
                        Try
                            ' The wrapper and any quotes around the date text are dropped first.
                            s = Mid(s, InStr(s, "(") + 1, InStrRev(s, ")") - InStr(s, "(") - 1).Trim(""""c, "'"c, " "c)
                            ' Twenty-four characters are read at fixed positions, as in
                            ' "2024-03-15T14:30:00.123Z". These are year 1-4, month 6-7, day 9-10,
                            ' hour 12-13, minute 15-16, second 18-19 and milliseconds 21-23. The
                            ' last character is never read, so no UTC-to-local shift is applied.
                            If s.Length = 24 Then
                                Dim yyyy As Integer = CInt(Mid(s, 1, 4))
                                Dim mm As Integer = CInt(Mid(s, 6, 2))
                                Dim dd As Integer = CInt(Mid(s, 9, 2))
                                Dim hh As Integer = CInt(Mid(s, 12, 2))
                                Dim nn As Integer = CInt(Mid(s, 15, 2))
                                Dim ss As Integer = CInt(Mid(s, 18, 2))
                                Dim ms As Integer = CInt(Mid(s, 21, 3))
                                Return CDate(yyyy.ToString("") & "/" & mm.ToString("") & "/" & dd.ToString("") & " " & hh.ToString("") & ":" & nn.ToString("") & ":" & ss.ToString("") & "." & ms.ToString(""))
                            ElseIf s.Length = 20 Then
                                Dim yyyy As Integer = CInt(Mid(s, 1, 4))
                                Dim mm As Integer = CInt(Mid(s, 6, 2))
                                Dim dd As Integer = CInt(Mid(s, 9, 2))
                                Dim hh As Integer = CInt(Mid(s, 12, 2))
                                Dim nn As Integer = CInt(Mid(s, 15, 2))
                                Dim ss As Integer = CInt(Mid(s, 18, 2))
                                Return CDate(yyyy.ToString("") & "/" & mm.ToString("") & "/" & dd.ToString("") & " " & hh.ToString("") & ":" & nn.ToString("") & ":" & ss.ToString(""))
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf Len(Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")) = 12 And Len(s) > 12 Then
                        s = Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")
                        Dim yyyy As Integer = CInt(Mid(s, 1, 4))
                        Dim mm As Integer = CInt(Mid(s, 5, 2))
                        Dim dd As Integer = CInt(Mid(s, 7, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                        End If
                        yyyy = CInt(Mid(s, 5, 4))
                        mm = CInt(Mid(s, 1, 2))
                        dd = CInt(Mid(s, 3, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                        End If
                        yyyy = CInt(Mid(s, 5, 4))
                        mm = CInt(Mid(s, 3, 2))
                        dd = CInt(Mid(s, 1, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                        End If
                    ElseIf Len(Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")) = 14 And Len(s) > 14 Then
                        s = Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")
                        Dim yyyy As Integer = CInt(Mid(s, 1, 4))
                        Dim mm As Integer = CInt(Mid(s, 5, 2))
                        Dim dd As Integer = CInt(Mid(s, 7, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            If UCase(Mid(s, 13, 2)) = "" Or Mid(s, 13, 2) = "" Then
                                Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
                            End If
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2))
                        End If
                        yyyy = CInt(Mid(s, 5, 4))
                        mm = CInt(Mid(s, 1, 2))
                        dd = CInt(Mid(s, 3, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            If UCase(Mid(s, 13, 2)) = "" Or Mid(s, 13, 2) = "" Then
                                Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
                            End If
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2))
                        End If
                        yyyy = CInt(Mid(s, 5, 4))
                        mm = CInt(Mid(s, 3, 2))
                        dd = CInt(Mid(s, 1, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            If UCase(Mid(s, 13, 2)) = "" Or Mid(s, 13, 2) = "" Then
                                Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
                            End If
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2))
                        End If
                    ElseIf Len(Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")) = 16 And Len(s) > 16 Then
                        s = Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")
                        Dim yyyy As Integer = CInt(Mid(s, 1, 4))
                        Dim mm As Integer = CInt(Mid(s, 5, 2))
                        Dim dd As Integer = CInt(Mid(s, 7, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
                        End If
                        yyyy = CInt(Mid(s, 5, 4))
                        mm = CInt(Mid(s, 1, 2))
                        dd = CInt(Mid(s, 3, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
                        End If
                        yyyy = CInt(Mid(s, 5, 4))
                        mm = CInt(Mid(s, 3, 2))
                        dd = CInt(Mid(s, 1, 2))
                        If yyyy > 1900 And yyyy < 2100 And mm > 0 And mm < 13 And dd > 0 And dd < 32 Then
                            Return CDate(yyyy & "/" & mm & "/" & dd & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
                        End If
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' CDate parses text with the current culture, so text such as "03/04/2024"
                    ' that reaches this point can give different dates on different machines. A
                    ' failure returns DateTime.MinValue.
                    Return CDate(e)
                Catch ex As Exception
                    Return DateTime.MinValue
                End Try
            Catch ex As Exception
                Return DateTime.MinValue
            End Try
        End Function

#End Region

#End Region

    End Module
End Namespace
