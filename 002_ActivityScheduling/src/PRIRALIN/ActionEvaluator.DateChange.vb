' Adds an amount of a named unit to a date string and formats the result according to that unit.
' MakeCurrent moves a date into the year returned by GetTransDate. Both pass their inputs through
' T2H before parsing.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Net.Mail

Imports Act.Framework
Imports Act.Shared.Collections
Namespace PRIRALIN
Partial Public Class ActionEvaluator


    '日期加減
    '傳入:日期,單位(秒,分,時,日,周,月,年),數量
    '傳出:日期字串
    Public Function DateChange(ByVal TheDate As String, ByVal Units As String, ByVal Number As String) As String
        Dim TempDate As DateTime
        Dim TempDate2 As DateTime
        Dim strReturn As String
        TheDate = T2H(TheDate)
        Units = T2H(Units)
        Number = T2H(Number)
        Try
            TempDate = General.ConvertToDateTime(TheDate)
        Catch ex As Exception
            ' If parsing fails, only a message is shown. TempDate keeps its default,
            ' DateTime.MinValue, and the arithmetic still runs from there.
            MsgBox("日期格式錯誤:" & TheDate)
        End Try
        Try
            Select Case Units
                Case "fSECOND", "fss", "秒"   '秒
                    TempDate2 = TempDate.AddSeconds(CDbl(Number))
                Case "fMINUTE", "fmi", "分"   '分
                    TempDate2 = TempDate.AddMinutes(CDbl(Number))
                Case "fHOUR", "fhh", "時"   '時
                    TempDate2 = TempDate.AddHours(CDbl(Number))
                Case "fDAY", "fdd", "日", "天"   '日
                    TempDate2 = TempDate.AddDays(CDbl(Number))
                Case "fWEEK", "fww", "週"    '周
                    TempDate2 = TempDate.AddDays(7 * CDbl(Number))
                Case "fMONTH", "fMM", "月"    '月
                    ' CInt rounds half to even, so "1.5" and "2.5" both add 2 months. Seconds
                    ' through weeks keep fractions.
                    TempDate2 = TempDate.AddMonths(CInt(CDbl(Number)))
                Case "fYEAR", "fyy", "年"
                    TempDate2 = TempDate.AddYears(CInt(CDbl(Number)))
                ' Any unrecognised unit is treated as days.
                Case Else
                    TempDate2 = TempDate.AddDays(CDbl(Number))
            End Select
            Select Case Units
                Case "fSECOND", "fss", "秒"   '秒
                    strReturn = TempDate2.ToShortDateString() & " " & TempDate2.ToString("HH:mm:ss")
                Case "fMINUTE", "fmi", "分", "fHOUR", "fhh", "時"   '分,時
                    ' Minute and hour results return only the time. A step that crosses midnight
                    ' does not show the changed date.
                    strReturn = TempDate2.ToShortTimeString()
                Case "fDAY", "fdd", "日", "天", "fWEEK", "fww", "週", "fMONTH", "fMM", "月", "fYEAR", "fyy", "年"
                    strReturn = TempDate2.ToShortDateString()
                Case Else
                    strReturn = TempDate2.ToShortDateString() & " " & TempDate2.ToString("HH:mm:ss")
            End Select
        Catch exd As Exception
            ' When Number cannot be converted or the add overflows, strReturn is never assigned,
            ' so Nothing is returned.
            MsgBox(exd.ToString())
        End Try
        Return strReturn
    End Function

    Public Function MakeCurrent(ByVal TheDate As String) As String
        '2002/1/1 12:00 AM
        TheDate = T2H(TheDate)
        ' Takes the year from GetTransDate() and the month, day and time from TheDate, then parses
        ' the combined string back.
        Return General.ConvertToDateTime(Format(GetTransDate(), "yyyy") & Format(General.ConvertToDateTime(TheDate), "/MM/dd HH:mm:ss")).ToString()
    End Function
End Class
End Namespace
