' Decides whether a day-and-time recurrence is due at the current moment, and converts its
' settings to and from DataSet XML. IsDueToday first applies the Daily interval check in
' IsAnchorDay, then compares the formatted time of day. It then works out, through
' GetWeekPosition, which occurrence of today's weekday this is in the month, and checks that
' occurrence and the weekday against the two stored lists. ToDataSetXml writes the lists and
' scalar fields into three tables, and LoadFromXml reads them back into the same fields, parsing
' each entry by name. Because this is a structure, LoadFromXml and the setters change only the
' copy they are called on.
Imports BatchUpdater4ActAddin.General
Imports System.IO
Imports System.Xml

Namespace Scheduling
    ''' <summary>
    ''' A value type: assigning or passing it copies the fields, but copies still share the same
    ''' ArrayList instances for days and week positions.
    ''' </summary>
    Friend Structure RecurrenceSchedule

#Region " Variables & Constants "

        ''' <summary>
        ''' Only the Daily value has an effect in this structure: it turns on the interval check in
        ''' IsAnchorDay, and every other kind skips that check.
        ''' </summary>
        Private _type As ScheduleKind
        ''' <summary>
        ''' Compared with Now through a resource format string in IsDueToday, so only the parts of
        ''' the value that this format keeps take part in the match.
        ''' </summary>
        Private _time As DateTime
        ''' <summary>
        ''' Weekdays on which the schedule may fire, checked with IndexOf, so the list must not be
        ''' Nothing when IsDueToday runs; ToDataSetXml writes Nothing as an empty table.
        ''' </summary>
        Private _daysOfWeek As ArrayList
        ''' <summary>
        ''' Allowed occurrences of the weekday within the month, under the same rule about Nothing
        ''' as the days list; Last stands in for the fourth-and-last and fifth-and-last cases.
        ''' </summary>
        Private _weekPositions As ArrayList
        ''' <summary>
        ''' Step in days from the anchor for Daily schedules; a value of zero or less means only the
        ''' anchor date itself can match.
        ''' </summary>
        Private _everyXDays As Integer
        ''' <summary>
        ''' Only its date part is used by IsAnchorDay.
        ''' </summary>
        Private _anchorDate As DateTime
        ''' <summary>
        ''' Set by every constructor and stored in the XML; IsDueToday does not read it, and a
        ''' structure created with no arguments starts with it False.
        ''' </summary>
        Private _isInitialized As Boolean
        ''' <summary>
        ''' Only set to False and carried through the XML round trip; nothing else in this structure
        ''' reads it.
        ''' </summary>
        Private _isNextDayOverflow As Boolean
        ''' <summary>
        ''' The three tables built by the last ToDataSetXml call or read by the last LoadFromXml
        ''' call; each call replaces them, so they carry no state from one call to the next.
        ''' </summary>
        Private _daysTable As DataTable
        Private _weeksTable As DataTable
        Private _settingsTable As DataTable

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Starts with all seven days allowed and every week position allowed except
        ''' Fifth. The interval and anchor are used only by the Daily check.
        ''' </summary>
        Public Sub New(ByVal kind As ScheduleKind, ByVal scheduleTime As DateTime, ByVal interval As Integer, ByVal anchor As DateTime)
            Me._type = kind
            Me._time = scheduleTime
            Me._everyXDays = interval
            ' Example: an anchor on the 1st with an interval of 3 makes the schedule fall on the
            ' 1st, 4th, 7th and so on, counted across month ends by AddDays.
            Me._anchorDate = anchor
            Me._weekPositions = New ArrayList()
            Me._weekPositions.Add(WeekPosition.First)
            Me._weekPositions.Add(WeekPosition.Second)
            Me._weekPositions.Add(WeekPosition.Third)
            Me._weekPositions.Add(WeekPosition.Fourth)
            Me._weekPositions.Add(WeekPosition.FourthAndLast)
            Me._weekPositions.Add(WeekPosition.FifthAndLast)
            Me._weekPositions.Add(WeekPosition.Last)
            Me._daysOfWeek = New ArrayList()
            Me._daysOfWeek.Add(DayOfWeek.Sunday)
            Me._daysOfWeek.Add(DayOfWeek.Monday)
            Me._daysOfWeek.Add(DayOfWeek.Tuesday)
            Me._daysOfWeek.Add(DayOfWeek.Wednesday)
            Me._daysOfWeek.Add(DayOfWeek.Thursday)
            Me._daysOfWeek.Add(DayOfWeek.Friday)
            Me._daysOfWeek.Add(DayOfWeek.Saturday)
            Me._isInitialized = True
            Me._isNextDayOverflow = False
        End Sub

        ''' <summary>
        ''' Stores the caller's list itself, so later changes to that list change this schedule. The
        ''' interval and anchor keep their zero defaults, so a Daily schedule made this way is never
        ''' due until AnchorDate is set: with an interval of 0 only the anchor date can match, and
        ''' the default anchor is January 1 of year 1.
        ''' </summary>
        Public Sub New(ByVal kind As ScheduleKind, ByVal scheduleTime As DateTime, ByVal days As ArrayList)
            Me._type = kind
            Me._time = scheduleTime
            Me._daysOfWeek = days
            Me._weekPositions = New ArrayList()
            Me._weekPositions.Add(WeekPosition.First)
            Me._weekPositions.Add(WeekPosition.Second)
            Me._weekPositions.Add(WeekPosition.Third)
            Me._weekPositions.Add(WeekPosition.Fourth)
            Me._weekPositions.Add(WeekPosition.FourthAndLast)
            Me._weekPositions.Add(WeekPosition.FifthAndLast)
            Me._weekPositions.Add(WeekPosition.Last)
            Me._isInitialized = True
            Me._isNextDayOverflow = False
        End Sub

        ''' <summary>
        ''' Both lists are stored as given, not copied, and the same default interval and anchor as
        ''' in the days-only constructor apply here.
        ''' </summary>
        Public Sub New(ByVal kind As ScheduleKind, ByVal scheduleTime As DateTime, ByVal days As ArrayList, ByVal weekPositions As ArrayList)
            Me._type = kind
            Me._time = scheduleTime
            Me._daysOfWeek = days
            Me._weekPositions = weekPositions
            Me._isInitialized = True
            Me._isNextDayOverflow = False
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Not consulted by IsDueToday; it is written to and read from the XML.
        ''' </summary>
        Public Property IsInitialized() As Boolean
            Get
                Return _isInitialized
            End Get
            Set(ByVal value As Boolean)
                _isInitialized = value
            End Set
        End Property

        Public Property Type() As ScheduleKind
            Get
                Return _type
            End Get
            Set(ByVal value As ScheduleKind)
                _type = value
            End Set
        End Property

        Public Property Time() As DateTime
            Get
                Return _time
            End Get
            Set(ByVal value As DateTime)
                _time = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored list itself, so adding or removing days through it changes this
        ''' schedule and every copy that shares the list.
        ''' </summary>
        Public Function GetWeekDays() As ArrayList
            Return _daysOfWeek
        End Function

        ''' <summary>
        ''' Replaces the reference only in this copy of the structure; other copies keep their old
        ''' list.
        ''' </summary>
        Public Sub SetWeekDays(ByVal value As ArrayList)
            _daysOfWeek = value
        End Sub

        ''' <summary>
        ''' Returns the stored list itself, so the same sharing applies as for GetWeekDays.
        ''' </summary>
        Public Function GetWeekPositions() As ArrayList
            Return _weekPositions
        End Function

        Public Sub SetWeekPositions(ByVal value As ArrayList)
            _weekPositions = value
        End Sub

        ''' <summary>
        ''' Used only when Type is Daily; see IsAnchorDay for how it steps.
        ''' </summary>
        Public Property EveryXDays() As Integer
            Get
                Return _everyXDays
            End Get
            Set(ByVal value As Integer)
                _everyXDays = value
            End Set
        End Property

        Public Property AnchorDate() As DateTime
            Get
                Return _anchorDate
            End Get
            Set(ByVal value As DateTime)
                _anchorDate = value
            End Set
        End Property

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Steps from the anchor date in EveryXDays increments until it reaches or passes today,
        ''' then reports whether it landed exactly on today. Example: with an anchor on the 1st and
        ''' an interval of 3, today the 7th gives 1, 4, 7 and True, while today the 8th gives 1, 4,
        ''' 7, 10 and False. Any kind other than Daily returns True, so only the week checks apply.
        ''' </summary>
        Private Function IsAnchorDay() As Boolean
            Dim result As Boolean
            Dim counter As DateTime
            If Me._type = ScheduleKind.Daily Then
                counter = Me.AnchorDate.Date
                ' An interval of zero or less does not step, so only the anchor day itself can
                ' match. An anchor after today skips the loop and gives False.
                Do While counter.Ticks < Now.Date.Ticks And Me._everyXDays > 0
                    counter = counter.AddDays(Me._everyXDays)
                Loop
                If counter.Date = Now.Date Then
                    result = True
                Else
                    result = False
                End If
            Else
                result = True
            End If
            Return result
        End Function

        ''' <summary>
        ''' Counts how often today's weekday has occurred from the 1st up to and including today,
        ''' starting at -1 so the count is zero-based, and casts that count straight to
        ''' WeekPosition. The result therefore depends on the enum's numeric values following that
        ''' count. Example: on Tuesday the 15th, with Tuesdays on the 1st, 8th and 15th, the count
        ''' ends at 2.
        ''' </summary>
        Private Function GetWeekPosition() As WeekPosition
            Dim today As DayOfWeek
            Dim day As Integer
            Dim occurrence As Integer
            Dim hasLaterOccurrence As Boolean
            Dim current As DateTime

            today = Now.DayOfWeek
            occurrence = -1
            hasLaterOccurrence = False
            For day = 1 To Now.Day
                ' Each day of the current month is rebuilt as text from the year, month and day,
                ' joined by a resource separator, and parsed with CDate, so CDate must accept that
                ' form.
                current = CDate(Now.Year & GetResourceString(6766) & Now.Month & GetResourceString(6766) & day)
                If current.DayOfWeek = today Then
                    occurrence += 1
                End If
            Next
            ' A fifth occurrence is returned as FifthAndLast rather than Fifth.
            If occurrence = WeekPosition.Fifth Then
                occurrence = WeekPosition.FifthAndLast
            End If
            ' This second pass over the rest of the month only looks for one more date with the
            ' same weekday; finding none marks today as the last such weekday.
            For day = Now.Day + 1 To DateTime.DaysInMonth(Now.Year, Now.Month)
                current = CDate(Now.Year & GetResourceString(6766) & Now.Month & GetResourceString(6766) & day)
                If current.DayOfWeek = today Then
                    hasLaterOccurrence = True
                End If
            Next
            ' Only a fourth occurrence is relabelled here; earlier occurrences always have one
            ' more in the month, since the third falls by the 21st and every month has at least 28
            ' days.
            If Not hasLaterOccurrence And occurrence = WeekPosition.Fourth Then
                occurrence = WeekPosition.FourthAndLast
            End If
            Return CType(occurrence, WeekPosition)
        End Function

        ''' <summary>
        ''' Matches the stored kind text against three resource names; any other text becomes Daily
        ''' instead of failing.
        ''' </summary>
        Private Function ParseKind(ByVal value As String) As ScheduleKind
            If value = GetResourceString(49912) Then
                Return ScheduleKind.Daily
            ElseIf value = GetResourceString(49926) Then
                Return ScheduleKind.Weekly
            ElseIf value = GetResourceString(49942) Then
                Return ScheduleKind.Monthly
            Else
                Return ScheduleKind.Daily
            End If
        End Function

        ''' <summary>
        ''' Upper-cases both sides so the match ignores case; text that names no weekday becomes
        ''' Monday rather than raising an error.
        ''' </summary>
        Private Function ParseDayOfWeek(ByVal day As String) As DayOfWeek
            Dim dayAsString As String = day.ToUpper()
            If dayAsString = DayOfWeek.Sunday.ToString().ToUpper() Then
                Return DayOfWeek.Sunday
            ElseIf dayAsString = DayOfWeek.Monday.ToString().ToUpper() Then
                Return DayOfWeek.Monday
            ElseIf dayAsString = DayOfWeek.Tuesday.ToString().ToUpper() Then
                Return DayOfWeek.Tuesday
            ElseIf dayAsString = DayOfWeek.Wednesday.ToString().ToUpper() Then
                Return DayOfWeek.Wednesday
            ElseIf dayAsString = DayOfWeek.Thursday.ToString().ToUpper() Then
                Return DayOfWeek.Thursday
            ElseIf dayAsString = DayOfWeek.Friday.ToString().ToUpper() Then
                Return DayOfWeek.Friday
            ElseIf dayAsString = DayOfWeek.Saturday.ToString().ToUpper() Then
                Return DayOfWeek.Saturday
            Else
                Return DayOfWeek.Monday
            End If
        End Function

        ''' <summary>
        ''' Uses the same case-insensitive name match as ParseDayOfWeek, and unknown text becomes
        ''' First. Unlike the constructors' defaults, this can return Fifth if the stored list holds
        ''' it.
        ''' </summary>
        Private Function ParseWeekPosition(ByVal week As String) As WeekPosition
            Dim weekAsString As String = week.ToUpper()
            If weekAsString = WeekPosition.First.ToString().ToUpper() Then
                Return WeekPosition.First
            ElseIf weekAsString = WeekPosition.Second.ToString().ToUpper() Then
                Return WeekPosition.Second
            ElseIf weekAsString = WeekPosition.Third.ToString().ToUpper() Then
                Return WeekPosition.Third
            ElseIf weekAsString = WeekPosition.Fourth.ToString().ToUpper() Then
                Return WeekPosition.Fourth
            ElseIf weekAsString = WeekPosition.Fifth.ToString().ToUpper() Then
                Return WeekPosition.Fifth
            ElseIf weekAsString = WeekPosition.FourthAndLast.ToString().ToUpper() Then
                Return WeekPosition.FourthAndLast
            ElseIf weekAsString = WeekPosition.FifthAndLast.ToString().ToUpper() Then
                Return WeekPosition.FifthAndLast
            ElseIf weekAsString = WeekPosition.Last.ToString().ToUpper() Then
                Return WeekPosition.Last
            Else
                Return WeekPosition.First
            End If
        End Function

        ''' <summary>
        ''' Every table, column, setting key and format name in this structure is looked up by
        ''' number here, so the writer and the reader must use the same numbers for the XML to load
        ''' back.
        ''' </summary>
        Private Shared Function GetResourceString(ByVal id As Integer) As String
            Return Global.Strings.StringTable.Lookup(id)
        End Function

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Due only when all three checks pass: the Daily interval lands on today, the time matches
        ''' at the precision of the resource format, and both today's occurrence and today's weekday
        ''' are listed. If any check fails, the result is False.
        ''' </summary>
        Public Function IsDueToday() As Boolean
            Dim result As Boolean
            Dim occurrence As WeekPosition

            If Me.IsAnchorDay() Then
                ' The time of day is compared as text in one format, so the schedule is due for
                ' the whole span during which Now formats the same as Time.
                If Me._time.ToString(GetResourceString(49668)) = Now.ToString(GetResourceString(49668)) Then
                    occurrence = Me.GetWeekPosition()
                    ' A fourth or fifth occurrence that ends the month is allowed only through
                    ' Last in the week positions, not through its own value.
                    If occurrence = WeekPosition.FourthAndLast Then
                        If Me._weekPositions.IndexOf(WeekPosition.Last) > -1 Then
                            If Me._daysOfWeek.IndexOf(Now.DayOfWeek) > -1 Then
                                result = True
                            Else
                                result = False
                            End If
                        Else
                            result = False
                        End If
                    ElseIf occurrence = WeekPosition.FifthAndLast Then
                        If Me._weekPositions.IndexOf(WeekPosition.Last) > -1 Then
                            If Me._daysOfWeek.IndexOf(Now.DayOfWeek) > -1 Then
                                result = True
                            Else
                                result = False
                            End If
                        Else
                            result = False
                        End If
                    ElseIf Me._weekPositions.IndexOf(Me.GetWeekPosition()) > -1 Then
                        If Me._daysOfWeek.IndexOf(Now.DayOfWeek) > -1 Then
                            result = True
                        Else
                            result = False
                        End If
                    Else
                        result = False
                    End If
                Else
                    result = False
                End If
            Else
                result = False
            End If
            Return result
        End Function

        ''' <summary>
        ''' Writes three tables: one column of weekdays, one column of week positions, and a
        ''' name/value table with six rows for the scalar fields. A schedule from the first
        ''' constructor gives seven day rows, seven position rows and six settings rows. Values go
        ''' into columns of the default String type and come back as text, which is why LoadFromXml
        ''' parses each one.
        ''' </summary>
        Public Function ToDataSetXml(ByVal encode As Boolean) As String
            Dim result As String
            Dim ds As DataSet
            Dim column As DataColumn
            Dim row As DataRow
            Dim i As Integer
            Dim xml As String
            Dim writer As StringWriter

            ' Fresh tables are built on each call, replacing any left from an earlier call or from
            ' LoadFromXml.
            ds = New DataSet
            Me._daysTable = New DataTable
            Me._daysTable.TableName = GetResourceString(49680)
            Me._weeksTable = New DataTable
            Me._weeksTable.TableName = GetResourceString(49696)
            Me._settingsTable = New DataTable
            Me._settingsTable.TableName = GetResourceString(49722)

            column = New DataColumn
            column.Caption = GetResourceString(49752)
            column.ColumnName = GetResourceString(49752)
            Me._daysTable.Columns.Add(column)

            column = New DataColumn
            column.Caption = GetResourceString(49762)
            column.ColumnName = GetResourceString(49762)
            Me._weeksTable.Columns.Add(column)

            column = New DataColumn
            column.Caption = GetResourceString(2032)
            column.ColumnName = GetResourceString(2032)
            Me._settingsTable.Columns.Add(column)

            column = New DataColumn
            column.Caption = GetResourceString(49782)
            column.ColumnName = GetResourceString(49782)
            Me._settingsTable.Columns.Add(column)

            ' A Nothing list is written as a table with no rows, which LoadFromXml reads back as
            ' an empty list.
            If Me._daysOfWeek IsNot Nothing Then
                For i = 0 To Me._daysOfWeek.Count - 1
                    row = Me._daysTable.NewRow
                    row(0) = Me._daysOfWeek(i)
                    Me._daysTable.Rows.Add(row)
                Next
            End If

            If Me._weekPositions IsNot Nothing Then
                For i = 0 To Me._weekPositions.Count - 1
                    row = Me._weeksTable.NewRow
                    row(0) = Me._weekPositions(i)
                    Me._weeksTable.Rows.Add(row)
                Next
            End If

            ' Each scalar is stored as a row keyed by a resource name in the name column, so row
            ' order does not matter to LoadFromXml.
            row = Me._settingsTable.NewRow
            row(GetResourceString(2032)) = GetResourceString(49796)
            row(GetResourceString(49782)) = Me._type
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow
            row(GetResourceString(2032)) = GetResourceString(49808)
            row(GetResourceString(49782)) = Me._time
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow
            row(GetResourceString(2032)) = GetResourceString(49820)
            row(GetResourceString(49782)) = Me._everyXDays
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow
            row(GetResourceString(2032)) = GetResourceString(49844)
            row(GetResourceString(49782)) = Me._anchorDate
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow
            row(GetResourceString(2032)) = GetResourceString(49868)
            row(GetResourceString(49782)) = Me._isInitialized
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow
            row(GetResourceString(2032)) = GetResourceString(49898)
            row(GetResourceString(49782)) = Me._isNextDayOverflow
            Me._settingsTable.Rows.Add(row)

            ds.Tables.Add(Me._daysTable)
            ds.Tables.Add(Me._weeksTable)
            ds.Tables.Add(Me._settingsTable)
            ' The schema goes with the data, so a table without rows (an empty list) still loads
            ' as an empty table rather than being missing.
            writer = New StringWriter
            ds.WriteXml(writer, XmlWriteMode.WriteSchema)
            xml = writer.ToString
            ' Removing the tables from the DataSet after writing detaches them, since a DataTable
            ' can belong to only one DataSet at a time.
            ds.Tables.Remove(Me._daysTable)
            ds.Tables.Remove(Me._weeksTable)
            ds.Tables.Remove(Me._settingsTable)

            ' LoadFromXml reverses this only when its encoded argument matches the encode value
            ' used here.
            If encode Then
                ' Base64 of the UTF-8 bytes limits the result to plain ASCII characters.
                result = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(xml))
            Else
                result = xml
            End If
            Return result
        End Function

        ''' <summary>
        ''' Overwrites only what the XML contains: a missing table leaves its list unchanged, and a
        ''' missing or unknown settings key leaves its field unchanged. A value that fails to
        ''' convert throws part way through, leaving changed any fields already set from earlier
        ''' rows.
        ''' </summary>
        Public Sub LoadFromXml(ByVal xml As String, ByVal encoded As Boolean)
            Dim ds As DataSet
            Dim i As Integer
            Dim reader As StringReader
            Dim settings As XmlReaderSettings
            Dim key As String

            ds = New DataSet
            ' Invalid Base64 raises a FormatException from Convert.FromBase64String before any
            ' field is changed.
            If encoded Then
                xml = Text.Encoding.UTF8.GetString(Convert.FromBase64String(xml))
            End If
            reader = New StringReader(xml)
            settings = New XmlReaderSettings
            ' A document that contains a DTD is rejected with an exception, and no external
            ' resources are fetched while reading.
            settings.DtdProcessing = DtdProcessing.Prohibit
            settings.XmlResolver = Nothing
            ds.ReadXml(XmlReader.Create(reader, settings))
            Me._daysTable = ds.Tables(GetResourceString(49680))
            Me._weeksTable = ds.Tables(GetResourceString(49696))
            Me._settingsTable = ds.Tables(GetResourceString(49722))

            ' Creates a new list rather than clearing the old one, so copies still holding the
            ' previous list are not affected.
            If Me._daysTable IsNot Nothing Then
                Me._daysOfWeek = New ArrayList
                For i = 0 To Me._daysTable.Rows.Count - 1
                    Me._daysOfWeek.Add(Me.ParseDayOfWeek(CStr(Me._daysTable.Rows(i)(0))))
                Next
            End If

            If Me._weeksTable IsNot Nothing Then
                Me._weekPositions = New ArrayList
                For i = 0 To Me._weeksTable.Rows.Count - 1
                    Me._weekPositions.Add(Me.ParseWeekPosition(CStr(Me._weeksTable.Rows(i)(0))))
                Next
            End If

            If Me._settingsTable IsNot Nothing Then
                For i = 0 To Me._settingsTable.Rows.Count - 1
                    ' Each settings row is dispatched on its name, and a later row with the same
                    ' name overwrites an earlier one.
                    key = Nz(Me._settingsTable.Rows(i)(GetResourceString(2032)))
                    If key = GetResourceString(49796) Then
                        ' The kind text goes through ParseKind, so unrecognised text becomes Daily
                        ' instead of failing.
                        Me._type = Me.ParseKind(CStr(Me._settingsTable.Rows(i)(GetResourceString(49782))))
                    ElseIf key = GetResourceString(49808) Then
                        Me._time = CDate(Me._settingsTable.Rows(i)(GetResourceString(49782)))
                    ElseIf key = GetResourceString(49820) Then
                        Me._everyXDays = CInt(Me._settingsTable.Rows(i)(GetResourceString(49782)))
                    ElseIf key = GetResourceString(49844) Then
                        Me._anchorDate = CDate(Me._settingsTable.Rows(i)(GetResourceString(49782)))
                    ElseIf key = GetResourceString(49868) Then
                        Me._isInitialized = CBool(Me._settingsTable.Rows(i)(GetResourceString(49782)))
                    ElseIf key = GetResourceString(49898) Then
                        Me._isNextDayOverflow = CBool(Me._settingsTable.Rows(i)(GetResourceString(49782)))
                    End If
                Next
            End If
        End Sub

#End Region

    End Structure

End Namespace
