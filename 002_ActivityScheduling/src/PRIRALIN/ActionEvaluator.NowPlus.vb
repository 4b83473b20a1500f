' Adds a count of time units to the current local time and returns the result as text. The text
' format depends on the unit, and failures are reported in a message box rather than thrown.
Imports System.Web.HttpUtility

Namespace PRIRALIN
Partial Public Class ActionEvaluator


#Region " Time-Extensions "

    ''' <summary>
    ''' Calcluates the datetime-value from now plus an amount of time-units
    ''' </summary>
    Public Function NowPlus(Number As String, Units As String) As String
        Dim _return As String
        Dim _date As Date
        Number = Trim(Replace(Number, "", ""))
        Units = Trim(Replace(Units, "", ""))
        Try
            ' Units are matched case-insensitively. Each branch relies on implicit
            ' String-to-Double conversion of Number, so a non-numeric Number throws and lands in
            ' the Catch.
            Select Case Units.ToLower
                Case "", "", ""
                    _date = Now
                    _date = _date.AddMilliseconds(Number)
                    _return = _date.ToString("")
                Case "second",
                     "seconds",
                     "secs",
                     "sec",
                     "s"
                    _date = Now
                    _date = _date.AddSeconds(Number)
                    ' Results in seconds omit milliseconds, while results in minutes and hours
                    ' keep them.
                    _return = _date.ToString("d MMM yyyy HH:mm:ss")
                Case "minute",
                     "minutes",
                     "mins",
                     "min",
                     "m"
                    _date = Now
                    _date = _date.AddMinutes(Number)
                    _return = _date.ToString("d MMM yyyy HH:mm:ss.fff")
                Case "hour",
                     "hours",
                     "hrs",
                     "hr",
                     "h"
                    _date = Now
                    _date = _date.AddHours(Number)
                    _return = _date.ToString("d MMM yyyy HH:mm:ss.fff")
                Case "day",
                     "days",
                     "d"
                    _date = Now
                    _date = _date.AddDays(Number)
                    ' Days and longer spans use a month-first format without seconds.
                    _return = _date.ToString("MMM d, yyyy HH:mm")
                Case "week", "weeks", "wk", "w"
                    _date = Now
                    ' Weeks become days, so a Number of "2" adds 14 days.
                    _date = _date.AddDays(7 * Number)
                    _return = _date.ToString("MMM d, yyyy HH:mm")
                Case "month", "months", "mo"
                    _date = Now
                    ' AddMonths needs a whole number, so CInt rounds with banker's rounding: "1.5"
                    ' gives 2 months, and "2.5" also gives 2.
                    _date = _date.AddMonths(CInt(CDbl(Number)))
                    _return = _date.ToString("MMM d, yyyy HH:mm")
                Case "year", "years", "yrs", "yr", "y"
                    _date = Now
                    _date = _date.AddYears(CInt(CDbl(Number)))
                    _return = _date.ToString("MMM d, yyyy HH:mm")
                ' Unrecognised units fall back to minutes, formatted to whole seconds.
                Case Else
                    _date = Now
                    _date = _date.AddMinutes(Number)
                    _return = _date.ToString("d MMM yyyy HH:mm:ss")
            End Select
        Catch ex As Exception
            ' _return is never assigned on this path, so the function returns Nothing after the
            ' message box closes.
            MsgBox(ex.Message & "" & Number & "" & Units & "", MsgBoxStyle.OkOnly)
        End Try
        Return _return
    End Function

#End Region

End Class
End Namespace
