' Turns an arbitrary value, typically a database field or a text token, into a DateTime, and
' returns DateTime.MinValue instead of throwing when the value is null, blank or unreadable.
' ConvertToDateTime runs an ordered cascade of format tests, and each test either returns or falls
' through to the next. Nested Try blocks swallow failures so that later stages still run. The last
' stage hands the untouched input to CDate. Each rebuilt date string is joined with cdateseparator
' and ctimeseparator before CDate parses it, so every branch depends on those separators being
' ones CDate accepts.
Imports System.Data.SqlClient
Imports System.Math
Imports Act.Shared.Collections
Imports System.Runtime.InteropServices

Namespace PRIRALIN
Partial Public Module General

	Friend Function ConvertToDateTime(o As Object) As DateTime
		Dim s As String
		Dim in_date As DateTime
		Dim d As Decimal
		Dim ody As Integer, omth As Integer, odd As Integer
		Dim y As Integer, m As Integer, dd As Integer
		Dim hh As Integer, mm As Integer, ss As Integer, ms As Integer

		Try
			' DBNull, Nothing and whitespace-only values all collapse to DateTime.MinValue, so
			' callers must treat MinValue as "no date" rather than as a real date.
			If TypeOf o Is DBNull Then
				ConvertToDateTime = DateTime.MinValue
				Exit Function
			End If
			If o Is Nothing Then
				ConvertToDateTime = DateTime.MinValue
				Exit Function
			End If

			If Trim(o.ToString) = "" Then
				ConvertToDateTime = DateTime.MinValue
				Exit Function
			End If

			' Values that already hold a date are returned unchanged, before any string handling
			' can alter them.
			If TypeOf o Is Date Or TypeOf o Is DateTime Then
				ConvertToDateTime = CDate(o)
				Exit Function
			End If

			Try
				s = CStr(o)
				' Val reads only the leading numeric part of s, so d is compared with LngVal below
				' to decide whether the whole string is treated as a plain number.
				d = CDec(Val(s))
				' XML
				If s.Contains(CIF("$IsoYMD_int_by_dot")) Then
					' The result is today's date plus the time span left after the marker is
					' removed. If that remainder is not a valid TimeSpan, the exception skips
					' every later string test and lands on the CDate(o) fallback.
					Dim t As String = Replace(UCase(s), CIF("$IsoT"), "")
					Dim t_date As DateTime = Today
					t_date = t_date.Add(TimeSpan.Parse(t))

					ConvertToDateTime = t_date
					Exit Function
				End If
				Try
					If d = LngVal(s, True, False, False) Then
						' A 9 to 11 digit number with no date or time separators is taken as a
						' count of seconds after the CIF base date. ToLocalTime treats that sum as
						' UTC, because CDate yields an unspecified kind.
						If Len(s) > 8 And Len(s) < 12 And Not s.Contains(CIF("$SlashY")) And Not s.Contains(cdateseparator) And Not s.Contains(ctimeseparator) Then
							' seconds
							in_date = CDate(CIF("$BaseDate"))
							in_date = in_date.AddSeconds(d)
							ConvertToDateTime = in_date.ToLocalTime()
							Exit Function
						End If
						' The same idea applies to 15 to 17 digits, which are read as
						' milliseconds. Lengths 12 to 14 reach neither branch.
						If Len(s) > 14 And Len(s) < 18 And Not s.Contains(cdateseparator) And Not s.Contains(ctimeseparator) Then
							' milliseconds
							in_date = CDate(CIF("$BaseDate"))
							in_date = in_date.AddMilliseconds(d)
							ConvertToDateTime = in_date.ToLocalTime()
							Exit Function
						End If
						' Three field orders are tried in turn: yyyyMMdd, then MMddyyyy, then
						' ddMMyyyy. For example, "15032024" fails the first order (year 1503) and
						' the second (month 15), and the third gives 15 March 2024. An ambiguous
						' "03042024" always resolves month-first. Days are checked only against 1
						' to 31, so an impossible date makes CDate throw, and the Catch below
						' sends control on to the later tests.
						If Len(s) = 8 Then
							y = CInt(Mid(s, 1, 4))
							m = CInt(Mid(s, 5, 2))
							dd = CInt(Mid(s, 7, 2))
							If y > 1900 And y < 2100 _
							 And m > 0 And m < 13 _
							 And dd > 0 And dd < 32 Then
								in_date = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd))
								' Like the 12-digit and separated forms below, the date is kept as
								' read, with no time-zone shift.
								ConvertToDateTime = in_date
								Exit Function
							End If
							y = CInt(Mid(s, 5, 4))
							m = CInt(Mid(s, 1, 2))
							dd = CInt(Mid(s, 3, 2))
							If y > 1900 And y < 2100 _
							 And m > 0 And m < 13 _
							 And dd > 0 And dd < 32 Then
								in_date = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd))
								ConvertToDateTime = in_date
								Exit Function
							End If
							y = CInt(Mid(s, 5, 4))
							m = CInt(Mid(s, 3, 2))
							dd = CInt(Mid(s, 1, 2))
							If y > 1900 And y < 2100 _
							 And m > 0 And m < 13 _
							 And dd > 0 And dd < 32 Then
								in_date = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd))
								ConvertToDateTime = in_date
								Exit Function
							End If
						ElseIf Len(s) = 12 Then
							' Twelve digits use the same three date orders, with characters 9 to
							' 12 as hours and minutes; for example, "202403151430" becomes
							' 2024-3-15 14:30.
							ody = CInt(Mid(s, 1, 4))
							omth = CInt(Mid(s, 5, 2))
							odd = CInt(Mid(s, 7, 2))
							If ody > 1900 And ody < 2100 _
							 And omth > 0 And omth < 13 _
							 And odd > 0 And odd < 32 Then
								ConvertToDateTime = CDate(CStr(ody) & cdateseparator & CStr(omth) & cdateseparator & CStr(odd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2))
								Exit Function
							End If
							ody = CInt(Mid(s, 5, 4))
							omth = CInt(Mid(s, 1, 2))
							odd = CInt(Mid(s, 3, 2))
							If ody > 1900 And ody < 2100 _
							 And omth > 0 And omth < 13 _
							 And odd > 0 And odd < 32 Then
								ConvertToDateTime = CDate(CStr(ody) & cdateseparator & CStr(omth) & cdateseparator & CStr(odd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2))
								Exit Function
							End If
							ody = CInt(Mid(s, 5, 4))
							omth = CInt(Mid(s, 3, 2))
							odd = CInt(Mid(s, 1, 2))
							If ody > 1900 And ody < 2100 _
							 And omth > 0 And omth < 13 _
							 And odd > 0 And odd < 32 Then
								ConvertToDateTime = CDate(CStr(ody) & cdateseparator & CStr(omth) & cdateseparator & CStr(odd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2))
								Exit Function
							End If
						End If
					End If
				Catch ex As Exception
				End Try
				' If this CIF marker appears anywhere in the string, the result is today's date
				' with a midnight time, and the rest of the text is ignored.
				If s.Contains(CIF("$Y2Kyyyy")) Then
					ConvertToDateTime = Today
					Exit Function
				End If
				' Both markers must be present. The fields are then read at fixed positions, and
				' each field is followed by exactly one separator character. A string with the
				' markers but a length other than 24 or 20 skips the ElseIf branches below and
				' goes straight to the fallback.
				If s.Contains(CIF("$IsoY-M-d")) And s.Contains(CIF("$IsoYMD")) Then
					Try
						' For 24 characters, the milliseconds come from positions 21 to 23. The
						' 20-character form below has no milliseconds.
						If s.Length = 24 Then
							y = CInt(Mid(s, 1, 4))
							m = CInt(Mid(s, 6, 2))
							dd = CInt(Mid(s, 9, 2))
							hh = CInt(Mid(s, 12, 2))
							mm = CInt(Mid(s, 15, 2))
							ss = CInt(Mid(s, 18, 2))
							ms = CInt(Mid(s, 21, 3))
							ConvertToDateTime = CDate(y.ToString(CIF("$Fmt4")) & cdateseparator & m.ToString(CIF("$Fmt2")) & cdateseparator & dd.ToString(CIF("$Fmt2")) & " " & hh.ToString(CIF("$Fmt2")) & ctimeseparator & mm.ToString(CIF("$Fmt2")) & ctimeseparator & ss.ToString(CIF("$Fmt2")) & CIF("$DotY") & ms.ToString(CIF("$Fmt3")))
							Exit Function
						ElseIf s.Length = 20 Then
							y = CInt(Mid(s, 1, 4))
							m = CInt(Mid(s, 6, 2))
							dd = CInt(Mid(s, 9, 2))
							hh = CInt(Mid(s, 12, 2))
							mm = CInt(Mid(s, 15, 2))
							ss = CInt(Mid(s, 18, 2))
							ConvertToDateTime = CDate(y.ToString(CIF("$Fmt4")) & cdateseparator & m.ToString(CIF("$Fmt2")) & cdateseparator & dd.ToString(CIF("$Fmt2")) & " " & hh.ToString(CIF("$Fmt2")) & ctimeseparator & mm.ToString(CIF("$Fmt2")) & ctimeseparator & ss.ToString(CIF("$Fmt2")))
							Exit Function
						End If
					Catch ex As Exception
					End Try
				ElseIf Len(Replace(Replace(Replace(Replace(Replace(s, cdateseparator, ""), CIF("$SlashY"), ""), CIF("$DotY"), ""), " ", ""), ctimeseparator, "")) = 12 And Len(s) > 12 Then
					' s is overwritten with the stripped text, but the final fallback parses o, so
					' it still sees the original formatting.
					s = Replace(Replace(Replace(Replace(Replace(s, cdateseparator, ""), CIF("$SlashY"), ""), CIF("$DotY"), ""), " ", ""), ctimeseparator, "")
					y = (CInt(Mid(s, 1, 4)))
					m = (CInt(Mid(s, 5, 2)))
					dd = (CInt(Mid(s, 7, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2))
						Exit Function
					End If
					y = (CInt(Mid(s, 5, 4)))
					m = (CInt(Mid(s, 1, 2)))
					dd = (CInt(Mid(s, 3, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2))
						Exit Function
					End If
					y = (CInt(Mid(s, 5, 4)))
					m = (CInt(Mid(s, 3, 2)))
					dd = (CInt(Mid(s, 1, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2))
						Exit Function
					End If
				ElseIf Len(Replace(Replace(Replace(Replace(Replace(s, cdateseparator, ""), CIF("$SlashY"), ""), CIF("$DotY"), ""), " ", ""), ctimeseparator, "")) = 14 And Len(s) > 14 Then
					s = Replace(Replace(Replace(Replace(Replace(s, cdateseparator, ""), CIF("$SlashY"), ""), CIF("$DotY"), ""), " ", ""), ctimeseparator, "")
					y = (CInt(Mid(s, 1, 4)))
					m = (CInt(Mid(s, 5, 2)))
					dd = (CInt(Mid(s, 7, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						' When characters 13 and 14 match either CIF marker, they are appended
						' after a space as a suffix instead of being used as seconds.
						If UCase(Mid(s, 13, 2)) = CIF("$IsoYqt") _
						 Or Mid(s, 13, 2) = CIF("$IsoY-qt") Then
							ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
							Exit Function
						End If
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & ctimeseparator & Mid(s, 13, 2))
						Exit Function
					End If
					y = (CInt(Mid(s, 5, 4)))
					m = (CInt(Mid(s, 1, 2)))
					dd = (CInt(Mid(s, 3, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						If UCase(Mid(s, 13, 2)) = CIF("$IsoYqt") _
						 Or Mid(s, 13, 2) = CIF("$IsoY-qt") Then
							ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
							Exit Function
						End If
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & ctimeseparator & Mid(s, 13, 2))
						Exit Function
					End If
					y = (CInt(Mid(s, 5, 4)))
					m = (CInt(Mid(s, 3, 2)))
					dd = (CInt(Mid(s, 1, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						If UCase(Mid(s, 13, 2)) = CIF("$IsoYqt") _
						 Or Mid(s, 13, 2) = CIF("$IsoY-qt") Then
							ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
							Exit Function
						End If
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & ctimeseparator & Mid(s, 13, 2))
						Exit Function
					End If
				ElseIf Len(Replace(Replace(Replace(Replace(Replace(s, cdateseparator, ""), CIF("$SlashY"), ""), CIF("$DotY"), ""), " ", ""), ctimeseparator, "")) = 16 And Len(s) > 16 Then
					' Sixteen remaining characters give a date, hours, minutes and seconds, with
					' the last two characters appended after a space.
					s = Replace(Replace(Replace(Replace(Replace(s, cdateseparator, ""), CIF("$SlashY"), ""), CIF("$DotY"), ""), " ", ""), ctimeseparator, "")
					y = (CInt(Mid(s, 1, 4)))
					m = (CInt(Mid(s, 5, 2)))
					dd = (CInt(Mid(s, 7, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & ctimeseparator & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
						Exit Function
					End If
					y = (CInt(Mid(s, 5, 4)))
					m = (CInt(Mid(s, 1, 2)))
					dd = (CInt(Mid(s, 3, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & ctimeseparator & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
						Exit Function
					End If
					y = (CInt(Mid(s, 5, 4)))
					m = (CInt(Mid(s, 3, 2)))
					dd = (CInt(Mid(s, 1, 2)))
					If y > 1900 And y < 2100 _
					 And m > 0 And m < 13 _
					 And dd > 0 And dd < 32 Then
						ConvertToDateTime = CDate(CStr(y) & cdateseparator & CStr(m) & cdateseparator & CStr(dd) & " " & Mid(s, 9, 2) & ctimeseparator & Mid(s, 11, 2) & ctimeseparator & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
						Exit Function
					End If
				End If

			Catch ex As Exception
			End Try

			' This stage is reached when no earlier branch returned, including after any swallowed
			' exception. CDate parses the original object, and a failure here yields MinValue.
			Try
				ConvertToDateTime = CDate(o)
				Exit Function
			Catch ex As Exception
				ConvertToDateTime = DateTime.MinValue
			End Try

		Catch ex As Exception
			' Any exception not caught by an inner handler still produces MinValue, so the
			' function never throws to its caller.
			ConvertToDateTime = DateTime.MinValue
		End Try
	End Function

End Module
End Namespace
