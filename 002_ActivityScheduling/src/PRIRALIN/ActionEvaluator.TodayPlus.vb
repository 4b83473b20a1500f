' Adds a count of units to today's date and returns the result as a formatted string, or Nothing
' if the conversion fails. Number has its "D" characters removed, and Units is matched without
' regard to case. Day-, month- and year-based units give MM/dd/yyyy; time-based units also give
' the time.
Namespace PRIRALIN
Partial Public Class ActionEvaluator

    Function TodayPlus(Number As String, Units As String) As String

        Dim TodayDate As DateTime
        Dim NewDate As DateTime
        Dim Result As String = Nothing

        ' Strips every "D", so "3D" becomes "3" before the numeric conversion.
        Number = Trim(Replace(Number, "D", ""))
        Units = Trim(Units)

        ' Today has a midnight time part, so "2" HOURS gives "… 02:00 AM".
        TodayDate = Today

        Try

            Select Case UCase(Units)

                Case "DAYS"
                    ' A non-numeric Number fails the implicit conversion to Double and lands in
                    ' the Catch.
                    NewDate = TodayDate.AddDays(Number)
                    Result = NewDate.ToString("MM/dd/yyyy")
                Case "WEEKS"
                    NewDate = TodayDate.AddDays(7 * CDbl(Number))
                    Result = NewDate.ToString("MM/dd/yyyy")
                Case "MINUTES"
                    NewDate = TodayDate.AddMinutes(Number)
                    Result = NewDate.ToString("MM/dd/yyyy hh:mm tt")
                Case "HOURS"
                    NewDate = TodayDate.AddHours(Number)
                    Result = NewDate.ToString("MM/dd/yyyy hh:mm tt")
                Case "MONTHS"
                    ' CInt rounds half to even, so "2.5" months adds 2.
                    NewDate = TodayDate.AddMonths(CInt(CDbl(Number)))
                    Result = NewDate.ToString("MM/dd/yyyy")
                Case "YEARS"
                    NewDate = TodayDate.AddYears(CInt(CDbl(Number)))
                    Result = NewDate.ToString("MM/dd/yyyy")
                Case "MONTH1"
                    NewDate = TodayDate.AddMonths(CInt(CDbl(Number)))
                    Result = NewDate.ToString("MM/dd/yyyy")
                Case "MILLISECOND1"
                    NewDate = TodayDate.AddMilliseconds(Number)
                    Result = NewDate.ToString("MM/dd/yyyy hh:mm:ss.fff tt")
                Case "SECONDS"
                    NewDate = TodayDate.AddSeconds(Number)
                    Result = NewDate.ToString("MM/dd/yyyy hh:mm:ss tt")
                ' Any other or empty Units is treated as minutes.
                Case Else
                    NewDate = TodayDate.AddMinutes(Number)
                    Result = NewDate.ToString("MM/dd/yyyy hh:mm:ss tt")

            End Select

        Catch ex As Exception
            MsgBox(ex.Message & "Date_TodayPlus ERROR: " & Number & "~" & Units & "~")
            LogError()
        End Try
        ' Result is still Nothing here if an exception was caught.
        Return Result
    End Function

End Class
End Namespace
