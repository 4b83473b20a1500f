Imports System.Globalization
Imports System.Reflection
Imports Xunit

''' <summary>
''' Both parts hold a Friend Scheduling.RecurrenceSchedule under the same name, so each is reached
''' through its own assembly and called late-bound.
''' </summary>
Public Class ScheduleTests
    Public Shared ReadOnly Parts As New TheoryData(Of String) From {"BatchUpdater4ActAddin", "PRIRALIN"}

    Private Shared Function SType(part As String, name As String) As Type
        Return Assembly.Load(part).GetType("Scheduling." & name, True)
    End Function

    Private Shared Function Week(part As String, name As String) As Object
        Return [Enum].Parse(SType(part, "WeekPosition"), name)
    End Function

    Private Shared Function NewSchedule(part As String, ParamArray args() As Object) As Object
        args(0) = [Enum].ToObject(SType(part, "ScheduleKind"), args(0))
        Return Activator.CreateInstance(SType(part, "RecurrenceSchedule"), args)
    End Function

    ''' <summary>
    ''' The schedule builds dates as year, separator, month, separator, day and reads them with
    ''' CDate under the current culture, so the due check runs under a culture whose date separator
    ''' is the part's own (hidden) separator string.
    ''' </summary>
    Private Shared Function IsDue(part As String, schedule As Object) As Boolean
        Dim sep As Object
        If part = "PRIRALIN" Then
            sep = Assembly.Load(part).GetType("CryptoSupport.CryptoHelper").GetMethod("DecryptString", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, New Object() {4264})
        Else
            sep = Assembly.Load(part).GetType("Strings.StringTable").GetMethod("Lookup", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, New Object() {6766})
        End If
        Dim saved As CultureInfo = CultureInfo.CurrentCulture
        Dim culture As CultureInfo = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        culture.DateTimeFormat.DateSeparator = CStr(sep)
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Try
            Return CBool(schedule.IsDueToday())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Function

    <Theory>
    <MemberData(NameOf(Parts))>
    Public Sub DailyIsDueOnlyOnIntervalDays(part As String)
        Assert.True(IsDue(part, NewSchedule(part, 0, Now, 3, Today.AddDays(-6))))
        Assert.False(IsDue(part, NewSchedule(part, 0, Now, 3, Today.AddDays(-7))))
        Assert.True(IsDue(part, NewSchedule(part, 0, Now, 3, Today)))
        Assert.False(IsDue(part, NewSchedule(part, 0, Now, 3, Today.AddDays(1))))
        ' Built with weekdays, a Daily schedule has no interval to step by: the check ends, and only
        ' the anchor day (here none) would match.
        Dim due As Boolean = True
        Assert.True(Threading.Tasks.Task.Run(Sub() due = IsDue(part, NewSchedule(part, 0, Now, New ArrayList From {Today.DayOfWeek}))).Wait(10000))
        Assert.False(due)
    End Sub

    <Theory>
    <MemberData(NameOf(Parts))>
    Public Sub WeeklyIsDueOnlyOnListedWeekdays(part As String)
        Assert.True(IsDue(part, NewSchedule(part, 1, Now, New ArrayList From {Today.DayOfWeek})))
        Assert.False(IsDue(part, NewSchedule(part, 1, Now, New ArrayList From {Today.AddDays(1).DayOfWeek})))
        Assert.False(IsDue(part, NewSchedule(part, 1, Now, New ArrayList)))
    End Sub

    ''' <summary>
    ''' Each week position alone: today's weekday is the n-th of its month (counted from 0), and the
    ''' last one when a week later is in the next month. A fourth or fifth that ends the month
    ''' matches through Last only.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Parts))>
    Public Sub MonthlyIsDueOnlyInItsWeekPosition(part As String)
        Dim n As Integer = (Today.Day - 1) \ 7
        Dim isLast As Boolean = Today.Day + 7 > Date.DaysInMonth(Today.Year, Today.Month)
        Dim days As New ArrayList From {Today.DayOfWeek}
        For Each name As String In {"First", "Second", "Third", "Fourth", "Last"}
            Dim weeks As New ArrayList From {Week(part, name)}
            Dim expected As Boolean = If(name = "Last", isLast, CInt(weeks(0)) = n AndAlso Not (n = 3 AndAlso isLast))
            Assert.True(expected = IsDue(part, NewSchedule(part, 2, Now, days, weeks)), name)
        Next
    End Sub

    <Theory>
    <MemberData(NameOf(Parts))>
    Public Sub XmlRoundTripKeepsTheSchedule(part As String)
        Dim saveName As String = If(part = "PRIRALIN", "SerializeToXml", "ToDataSetXml")
        Dim time As New DateTime(2024, 5, 6, 7, 30, 0)
        Dim source As Object = NewSchedule(part, 0, time, New ArrayList From {DayOfWeek.Friday, DayOfWeek.Sunday}, New ArrayList From {Week(part, "Second"), Week(part, "Last")})
        source.EveryXDays = 4
        source.AnchorDate = #3/1/2024#
        Dim text As String = CStr(CallByName(source, saveName, CallType.Method, True))
        Convert.FromBase64String(text)

        Dim loaded As Object = NewSchedule(part, 0, Now, 1, Today)
        loaded.LoadFromXml(text, True)
        Assert.Equal(time, CDate(loaded.Time))
        Assert.Equal(4, CInt(loaded.EveryXDays))
        Assert.Equal(#3/1/2024#, CDate(loaded.AnchorDate))
        Assert.Equal(New Object() {DayOfWeek.Friday, DayOfWeek.Sunday}, CType(loaded.GetWeekDays(), ArrayList).ToArray())
        Assert.Equal(New Object() {Week(part, "Second"), Week(part, "Last")}, CType(loaded.GetWeekPositions(), ArrayList).ToArray())

        ' Plain XML loads the same way when it is not marked as encoded.
        Dim plain As Object = NewSchedule(part, 0, Now, 1, Today)
        plain.LoadFromXml(CStr(CallByName(source, saveName, CallType.Method, False)), False)
        Assert.Equal(#3/1/2024#, CDate(plain.AnchorDate))

        ' An empty weekday list is saved too, so a new instance loads it as empty, not Nothing.
        Dim empty As Object = Activator.CreateInstance(SType(part, "RecurrenceSchedule"))
        empty.LoadFromXml(CStr(CallByName(NewSchedule(part, 1, Now, New ArrayList), saveName, CallType.Method, False)), False)
        Assert.Empty(CType(empty.GetWeekDays(), ArrayList))
        empty.EveryXDays = 1
        empty.AnchorDate = Today
        Assert.False(IsDue(part, empty))
    End Sub

    <Theory>
    <MemberData(NameOf(Parts))>
    Public Sub LoadingTextThatIsNotBase64ThrowsAndKeepsTheSchedule(part As String)
        Dim schedule As Object = NewSchedule(part, 0, Now, 5, Today)
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() schedule.LoadFromXml("<NewDataSet />", True))
        Assert.IsType(Of FormatException)(If(ex.InnerException, ex))
        Assert.Equal(5, CInt(schedule.EveryXDays))
    End Sub
End Class
