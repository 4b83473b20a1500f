' Holds a recurring schedule and decides whether it is due at the present moment. The schedule has
' a kind (Daily, Weekly or Monthly), a time, a weekday list and a week-of-month list, and Daily
' schedules also have an interval in days counted from an anchor date. IsDueToday runs a chain of
' checks, and any failing step gives False. It asks IsIntervalDay about the interval, then
' compares the time with now, then uses GetWeekPosition to place today among the month's days of
' the same weekday and tests that against both lists. SerializeToXml writes every field into a
' three-table DataSet as XML with its schema, optionally Base64-encoded. LoadFromXml reads that
' form back, and the three DataTable fields hold the tables from the latest of those calls.
Imports System.IO
Imports System.Xml
Imports CryptoSupport

Namespace Scheduling
    ''' <summary>
    ''' As a structure it is copied on assignment, but the two ArrayList fields are references, so
    ''' copies share the same day and week lists. A default instance has no lists and IsInitialized
    ''' False.
    ''' </summary>
    Friend Structure RecurrenceSchedule
        Private m_Type As ScheduleKind
        Private m_Time As DateTime
        ''' <summary>
        ''' Holds boxed DayOfWeek values. ArrayList.IndexOf compares boxed values with Equals, which
        ''' also checks the type, so integer entries never match today's weekday.
        ''' </summary>
        Private m_Days As ArrayList
        Private m_Weeks As ArrayList
        ''' <summary>
        ''' EveryXDays and AnchorDate are read only by IsIntervalDay, and only for the Daily kind.
        ''' </summary>
        Private m_EveryXDays As Integer
        Private m_AnchorDate As Date
        Private m_IsInitialized As Boolean
        ''' <summary>
        ''' Set False by every constructor and carried through the XML round trip, but nothing else
        ''' in this structure reads it.
        ''' </summary>
        Private m_StateFlag As Boolean
        ''' <summary>
        ''' Scratch tables rebuilt by every SerializeToXml or LoadFromXml call.
        ''' </summary>
        Private m_DaysTable As DataTable
        Private m_WeeksTable As DataTable
        Private m_SettingsTable As DataTable

        ''' <summary>
        ''' Fills both lists with every entry, so the week and weekday filters let any day through
        ''' and only the interval and time decide. GetWeekPosition never returns Fifth, and its
        ''' last-occurrence results are matched through Last.
        ''' </summary>
        Public Sub New(ByVal Type As ScheduleKind, ByVal Time As DateTime, ByVal EveryXDays As Integer, ByVal AnchorDate As Date)
            Me.m_Type = Type
            Me.m_Time = Time
            Me.m_EveryXDays = EveryXDays
            Me.m_AnchorDate = AnchorDate

            Me.m_Weeks = New ArrayList
            Me.m_Weeks.Add(WeekPosition.First)
            Me.m_Weeks.Add(WeekPosition.Second)
            Me.m_Weeks.Add(WeekPosition.Third)
            Me.m_Weeks.Add(WeekPosition.Fourth)
            Me.m_Weeks.Add(WeekPosition.FourthAndLast)
            Me.m_Weeks.Add(WeekPosition.FifthAndLast)
            Me.m_Weeks.Add(WeekPosition.Last)

            Me.m_Days = New ArrayList
            Me.m_Days.Add(System.DayOfWeek.Sunday)
            Me.m_Days.Add(System.DayOfWeek.Monday)
            Me.m_Days.Add(System.DayOfWeek.Tuesday)
            Me.m_Days.Add(System.DayOfWeek.Wednesday)
            Me.m_Days.Add(System.DayOfWeek.Thursday)
            Me.m_Days.Add(System.DayOfWeek.Friday)
            Me.m_Days.Add(System.DayOfWeek.Saturday)

            Me.m_IsInitialized = True
            Me.m_StateFlag = False
        End Sub

        ''' <summary>
        ''' Stores the caller's Days list by reference and leaves EveryXDays at zero and AnchorDate
        ''' at the default Date. With those values a Daily schedule compares only that default date
        ''' with today.
        ''' </summary>
        Public Sub New(ByVal Type As ScheduleKind, ByVal Time As DateTime, ByVal Days As ArrayList)
            Me.m_Type = Type
            Me.m_Time = Time
            Me.m_Days = Days

            Me.m_Weeks = New ArrayList
            Me.m_Weeks.Add(WeekPosition.First)
            Me.m_Weeks.Add(WeekPosition.Second)
            Me.m_Weeks.Add(WeekPosition.Third)
            Me.m_Weeks.Add(WeekPosition.Fourth)
            Me.m_Weeks.Add(WeekPosition.FourthAndLast)
            Me.m_Weeks.Add(WeekPosition.FifthAndLast)
            Me.m_Weeks.Add(WeekPosition.Last)

            Me.m_IsInitialized = True
            Me.m_StateFlag = False
        End Sub

        ''' <summary>
        ''' Stores both lists exactly as passed, Nothing included. IsDueToday dereferences both
        ''' lists once the time check passes.
        ''' </summary>
        Public Sub New(ByVal Type As ScheduleKind, ByVal Time As DateTime, ByVal Days As ArrayList, ByVal Weeks As ArrayList)
            Me.m_Type = Type
            Me.m_Time = Time
            Me.m_Days = Days
            Me.m_Weeks = Weeks
            Me.m_IsInitialized = True
            Me.m_StateFlag = False
        End Sub

        Public Property IsInitialized() As Boolean
            Get
                Return Me.m_IsInitialized
            End Get
            Set(ByVal value As Boolean)
                Me.m_IsInitialized = value
            End Set
        End Property

        Public Property Type() As ScheduleKind
            Get
                Return Me.m_Type
            End Get
            Set(ByVal value As ScheduleKind)
                Me.m_Type = value
            End Set
        End Property

        Public Property Time() As DateTime
            Get
                Return Me.m_Time
            End Get
            Set(ByVal Value As DateTime)
                Me.m_Time = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored list itself rather than a copy, so changes the caller makes to it
        ''' change this schedule.
        ''' </summary>
        Public Function GetWeekdays() As ArrayList
            Return Me.m_Days
        End Function

        Public Sub SetWeekdays(ByVal Value As ArrayList)
            Me.m_Days = Value
        End Sub

        Public Function GetWeekPositions() As ArrayList
            Return Me.m_Weeks
        End Function

        Public Sub SetWeekPositions(ByVal value As ArrayList)
            Me.m_Weeks = value
        End Sub

        Public Property EveryXDays() As Integer
            Get
                Return Me.m_EveryXDays
            End Get
            Set(ByVal Value As Integer)
                Me.m_EveryXDays = Value
            End Set
        End Property

        Public Property AnchorDate() As Date
            Get
                Return Me.m_AnchorDate
            End Get
            Set(ByVal Value As Date)
                Me.m_AnchorDate = Value
            End Set
        End Property

        ''' <summary>
        ''' Only Daily schedules are filtered by interval, and every other kind passes. The method
        ''' steps forward from the anchor by EveryXDays until it reaches or passes today, and it
        ''' matches only if it lands exactly on today.
        ''' </summary>
        Private Function IsIntervalDay() As Boolean
            Dim result As Boolean
            Dim nextRun As Date
            If Me.m_Type = ScheduleKind.Daily Then
                nextRun = Me.AnchorDate.Date
                ' Example: anchor 1 March, every 3 days. Today 7 March gives 1, 4, 7, so true.
                ' Today 8 March stops at 10, so false. An anchor later than today skips the loop
                ' and matches only if it is today, as does any anchor when EveryXDays is not above
                ' zero.
                Do While nextRun.Ticks < Now.Date.Ticks And Me.m_EveryXDays > 0
                    nextRun = nextRun.AddDays(Me.m_EveryXDays)
                Loop
                If nextRun.Date = Now.Date Then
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
        ''' The order is interval day, then time, then week position, then weekday, and the first
        ''' failing check returns False.
        ''' </summary>
        Public Function IsDueToday() As Boolean
            Dim result As Boolean
            Dim position As WeekPosition
            If Me.IsIntervalDay() Then
                ' Formats the stored time and the current moment with the same format string and
                ' compares the text. True therefore depends on the clock reading the same as
                ' m_Time under that format when this is called.
                If Me.m_Time.ToString(CryptoHelper.DecryptString(45250)) = Now.ToString(CryptoHelper.DecryptString(45250)) Then
                    position = Me.GetWeekPosition()
                    ' A day that is both the last of its weekday and the fourth or fifth matches
                    ' only through Last in the week list. Fourth, Fifth, FourthAndLast and
                    ' FifthAndLast entries are not consulted on such days.
                    If position = WeekPosition.FourthAndLast Then
                        If Me.m_Weeks.IndexOf(WeekPosition.Last) > -1 Then
                            If Me.m_Days.IndexOf(Now.DayOfWeek) > -1 Then
                                result = True
                            Else
                                result = False
                            End If
                        Else
                            result = False
                        End If
                    ElseIf position = WeekPosition.FifthAndLast Then
                        If Me.m_Weeks.IndexOf(WeekPosition.Last) > -1 Then
                            If Me.m_Days.IndexOf(Now.DayOfWeek) > -1 Then
                                result = True
                            Else
                                result = False
                            End If
                        Else
                            result = False
                        End If
                    Else
                        ' The position is recomputed here and looked up directly in m_Weeks. Both
                        ' lists must be set by this point or IndexOf fails on Nothing.
                        If Me.m_Weeks.IndexOf(Me.GetWeekPosition()) > -1 Then
                            If Me.m_Days.IndexOf(Now.DayOfWeek) > -1 Then
                                result = True
                            Else
                                result = False
                            End If
                        Else
                            result = False
                        End If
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
        ''' Counts the days from the 1st through today that share today's weekday, then scans the
        ''' rest of the month to learn whether another such day follows. Everything is read from
        ''' Now, so the result describes the current date only.
        ''' </summary>
        Private Function GetWeekPosition() As WeekPosition
            Dim today As DayOfWeek
            Dim i As Integer
            Dim position As Integer
            Dim hasLaterDay As Boolean
            Dim current As DateTime

            current = Now
            today = current.DayOfWeek
            ' Starting at -1 makes the first occurrence 0, the second 1, and so on. The count is
            ' cast to WeekPosition unless remapped below.
            position = -1
            hasLaterDay = False
            For i = 1 To Now.Day
                ' Builds each day of the month from year, month and day text joined by a separator
                ' string and parsed with CDate. Only its weekday is used.
                current = CDate(Now.Year & CryptoHelper.DecryptString(4264) & Now.Month & CryptoHelper.DecryptString(4264) & i)
                If current.DayOfWeek = today Then
                    position += 1
                End If
            Next
            ' The fifth occurrence of a weekday is remapped from Fifth to FifthAndLast.
            If position = WeekPosition.Fifth Then
                position = WeekPosition.FifthAndLast
            End If
            ' On the month's last day this range is empty, so hasLaterDay stays False.
            For i = Now.Day + 1 To Date.DaysInMonth(Now.Year, Now.Month)
                current = CDate(Now.Year & CryptoHelper.DecryptString(4264) & Now.Month & CryptoHelper.DecryptString(4264) & i)
                If current.DayOfWeek = today Then
                    hasLaterDay = True
                End If
            Next
            ' Example: in a 30-day month, today is the 28th and the same weekday fell on the 7th,
            ' 14th and 21st. That makes four occurrences with none on the 29th or 30th, giving
            ' FourthAndLast. If today is the 22nd and that weekday also fell on the 1st, the 29th
            ' follows, so the result stays Fourth.
            If Not hasLaterDay And position = WeekPosition.Fourth Then
                position = WeekPosition.FourthAndLast
            End If
            Return CType(position, WeekPosition)
        End Function

        ''' <summary>
        ''' Builds new tables each call: one row per day entry, one row per week entry, and six
        ''' key/value rows for the scalar fields. They are written with the schema, and the text is
        ''' returned plain or Base64-encoded.
        ''' </summary>
        Public Function SerializeToXml(ByVal encode As Boolean) As String
            Dim result As String
            Dim ds As DataSet
            Dim dc As DataColumn
            Dim dr As DataRow
            Dim i As Integer
            Dim xml As String
            Dim writer As StringWriter

            ds = New DataSet()
            Me.m_DaysTable = New DataTable()
            Me.m_DaysTable.TableName = CryptoHelper.DecryptString(45262)
            Me.m_WeeksTable = New DataTable()
            Me.m_WeeksTable.TableName = CryptoHelper.DecryptString(45278)
            Me.m_SettingsTable = New DataTable()
            Me.m_SettingsTable.TableName = CryptoHelper.DecryptString(45304)

            ' Every column gets the same string for caption and name, and LoadFromXml looks
            ' columns up by those names. The columns have no DataType set, so they default to
            ' String and every value is stored as text.
            dc = New DataColumn()
            dc.Caption = CryptoHelper.DecryptString(45334)
            dc.ColumnName = CryptoHelper.DecryptString(45334)
            Me.m_DaysTable.Columns.Add(dc)

            dc = New DataColumn()
            dc.Caption = CryptoHelper.DecryptString(45344)
            dc.ColumnName = CryptoHelper.DecryptString(45344)
            Me.m_WeeksTable.Columns.Add(dc)

            dc = New DataColumn()
            dc.Caption = CryptoHelper.DecryptString(4698)
            dc.ColumnName = CryptoHelper.DecryptString(4698)
            ' The settings table has a key column and a value column, and each row pairs one field
            ' with its value.
            Me.m_SettingsTable.Columns.Add(dc)

            dc = New DataColumn()
            dc.Caption = CryptoHelper.DecryptString(45364)
            dc.ColumnName = CryptoHelper.DecryptString(45364)
            Me.m_SettingsTable.Columns.Add(dc)

            ' A list set to Nothing writes no rows. The XML carries its schema, so an empty table
            ' still loads and that list becomes empty on reload.
            If Me.m_Days IsNot Nothing Then
                For i = 0 To Me.m_Days.Count - 1
                    dr = Me.m_DaysTable.NewRow()
                    dr(0) = Me.m_Days(i)
                    Me.m_DaysTable.Rows.Add(dr)
                Next
            End If

            If Me.m_Weeks IsNot Nothing Then
                For i = 0 To Me.m_Weeks.Count - 1
                    dr = Me.m_WeeksTable.NewRow()
                    dr(0) = Me.m_Weeks(i)
                    Me.m_WeeksTable.Rows.Add(dr)
                Next
            End If

            ' LoadFromXml recognises each field by these same key strings, so a key changed here
            ' must change there too, or that field is silently skipped on load.
            dr = Me.m_SettingsTable.NewRow()
            dr(CryptoHelper.DecryptString(4698)) = CryptoHelper.DecryptString(45378)
            dr(CryptoHelper.DecryptString(45364)) = Me.m_Type
            Me.m_SettingsTable.Rows.Add(dr)

            dr = Me.m_SettingsTable.NewRow()
            dr(CryptoHelper.DecryptString(4698)) = CryptoHelper.DecryptString(45390)
            dr(CryptoHelper.DecryptString(45364)) = Me.m_Time
            Me.m_SettingsTable.Rows.Add(dr)

            dr = Me.m_SettingsTable.NewRow()
            dr(CryptoHelper.DecryptString(4698)) = CryptoHelper.DecryptString(45402)
            dr(CryptoHelper.DecryptString(45364)) = Me.m_EveryXDays
            Me.m_SettingsTable.Rows.Add(dr)

            dr = Me.m_SettingsTable.NewRow()
            dr(CryptoHelper.DecryptString(4698)) = CryptoHelper.DecryptString(45426)
            dr(CryptoHelper.DecryptString(45364)) = Me.m_AnchorDate
            Me.m_SettingsTable.Rows.Add(dr)

            dr = Me.m_SettingsTable.NewRow()
            dr(CryptoHelper.DecryptString(4698)) = CryptoHelper.DecryptString(45450)
            dr(CryptoHelper.DecryptString(45364)) = Me.m_IsInitialized
            Me.m_SettingsTable.Rows.Add(dr)

            dr = Me.m_SettingsTable.NewRow()
            dr(CryptoHelper.DecryptString(4698)) = CryptoHelper.DecryptString(45480)
            dr(CryptoHelper.DecryptString(45364)) = Me.m_StateFlag
            Me.m_SettingsTable.Rows.Add(dr)

            ds.Tables.Add(Me.m_DaysTable)
            ds.Tables.Add(Me.m_WeeksTable)
            ds.Tables.Add(Me.m_SettingsTable)
            writer = New StringWriter()
            ' WriteSchema embeds the table and column definitions, so ReadXml can recreate the
            ' tables without a schema supplied separately.
            ds.WriteXml(writer, XmlWriteMode.WriteSchema)
            xml = writer.ToString()
            ' A DataTable can belong to only one DataSet. Removing them releases the tables kept
            ' in the fields while the DataSet is discarded.
            ds.Tables.Remove(Me.m_DaysTable)
            ds.Tables.Remove(Me.m_WeeksTable)
            ds.Tables.Remove(Me.m_SettingsTable)

            If encode Then
                ' The encoded form is Base64 over the text's UTF-8 bytes; LoadFromXml reverses it.
                result = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(xml))
            Else
                result = xml
            End If
            Return result
        End Function

        ''' <summary>
        ''' Overwrites only what the XML supplies. A missing table leaves its list or fields
        ''' untouched, unknown keys are ignored, and a repeated key lets the later row win. Bad
        ''' Base64 or malformed XML throws before any field changes, but a conversion error in the
        ''' settings loop leaves the earlier rows applied.
        ''' </summary>
        Public Sub LoadFromXml(ByVal xml As String, ByVal encoded As Boolean)
            Dim ds As DataSet
            Dim i As Integer
            Dim reader As StringReader
            Dim settings As XmlReaderSettings
            Dim key As String

            ds = New DataSet()
            If encoded Then
                xml = Text.Encoding.UTF8.GetString(Convert.FromBase64String(xml))
            End If
            reader = New StringReader(xml)
            settings = New XmlReaderSettings()
            ' The reader refuses DTDs and has no resolver, so ReadXml processes no DTD and fetches
            ' no external resource.
            settings.DtdProcessing = DtdProcessing.Prohibit
            settings.XmlResolver = Nothing
            ds.ReadXml(XmlReader.Create(reader, settings))

            Me.m_DaysTable = ds.Tables(CryptoHelper.DecryptString(45262))
            Me.m_WeeksTable = ds.Tables(CryptoHelper.DecryptString(45278))
            Me.m_SettingsTable = ds.Tables(CryptoHelper.DecryptString(45304))

            If Me.m_DaysTable IsNot Nothing Then
                ' Replaces the list with a new ArrayList, so a list the caller obtained earlier
                ' keeps its old contents.
                Me.m_Days = New ArrayList
                For i = 0 To Me.m_DaysTable.Rows.Count - 1
                    ' Unrecognised day text is read as Monday by ParseDayOfWeek, and unrecognised
                    ' week text as First by ParseWeekPosition.
                    Me.m_Days.Add(Me.ParseDayOfWeek(CStr(Me.m_DaysTable.Rows(i)(0))))
                Next
            End If

            If Me.m_WeeksTable IsNot Nothing Then
                Me.m_Weeks = New ArrayList
                For i = 0 To Me.m_WeeksTable.Rows.Count - 1
                    Me.m_Weeks.Add(Me.ParseWeekPosition(CStr(Me.m_WeeksTable.Rows(i)(0))))
                Next
            End If

            If Me.m_SettingsTable IsNot Nothing Then
                For i = 0 To Me.m_SettingsTable.Rows.Count - 1
                    key = PRIRALIN.General.NVL(Me.m_SettingsTable.Rows(i)(CryptoHelper.DecryptString(4698)))
                    Select Case key
                        Case CryptoHelper.DecryptString(45378)
                            Me.m_Type = Me.ParseScheduleKind(CStr(Me.m_SettingsTable.Rows(i)(CryptoHelper.DecryptString(45364))))
                        Case CryptoHelper.DecryptString(45390)
                            ' CDate parses the text SerializeToXml wrote for the date values.
                            Me.m_Time = CDate(Me.m_SettingsTable.Rows(i)(CryptoHelper.DecryptString(45364)))
                        Case CryptoHelper.DecryptString(45402)
                            Me.m_EveryXDays = CInt(Me.m_SettingsTable.Rows(i)(CryptoHelper.DecryptString(45364)))
                        Case CryptoHelper.DecryptString(45426)
                            Me.m_AnchorDate = CDate(Me.m_SettingsTable.Rows(i)(CryptoHelper.DecryptString(45364)))
                        Case CryptoHelper.DecryptString(45450)
                            Me.m_IsInitialized = CBool(Me.m_SettingsTable.Rows(i)(CryptoHelper.DecryptString(45364)))
                        Case CryptoHelper.DecryptString(45480)
                            Me.m_StateFlag = CBool(Me.m_SettingsTable.Rows(i)(CryptoHelper.DecryptString(45364)))
                    End Select
                Next
            End If
        End Sub

        ''' <summary>
        ''' Any text matching none of the three strings falls back to Daily.
        ''' </summary>
        Private Function ParseScheduleKind(ByVal value As String) As ScheduleKind
            Dim result As ScheduleKind
            If value = CryptoHelper.DecryptString(45494) Then
                result = ScheduleKind.Daily
            ElseIf value = CryptoHelper.DecryptString(45508) Then
                result = ScheduleKind.Weekly
            ElseIf value = CryptoHelper.DecryptString(45524) Then
                result = ScheduleKind.Monthly
            Else
                result = ScheduleKind.Daily
            End If
            Return result
        End Function

        ''' <summary>
        ''' Compares upper-cased text against upper-cased enum names, so case does not matter. For
        ''' example, "saturday" gives Saturday, while "Sat" matches nothing and falls back to
        ''' Monday.
        ''' </summary>
        Private Function ParseDayOfWeek(ByVal value As String) As DayOfWeek
            Dim result As DayOfWeek
            Dim upperValue As String
            upperValue = value.ToUpper()
            If upperValue = System.DayOfWeek.Sunday.ToString().ToUpper() Then
                result = System.DayOfWeek.Sunday
            ElseIf upperValue = System.DayOfWeek.Monday.ToString().ToUpper() Then
                result = System.DayOfWeek.Monday
            ElseIf upperValue = System.DayOfWeek.Tuesday.ToString().ToUpper() Then
                result = System.DayOfWeek.Tuesday
            ElseIf upperValue = System.DayOfWeek.Wednesday.ToString().ToUpper() Then
                result = System.DayOfWeek.Wednesday
            ElseIf upperValue = System.DayOfWeek.Thursday.ToString().ToUpper() Then
                result = System.DayOfWeek.Thursday
            ElseIf upperValue = System.DayOfWeek.Friday.ToString().ToUpper() Then
                result = System.DayOfWeek.Friday
            ElseIf upperValue = System.DayOfWeek.Saturday.ToString().ToUpper() Then
                result = System.DayOfWeek.Saturday
            Else
                result = System.DayOfWeek.Monday
            End If
            Return result
        End Function

        ''' <summary>
        ''' Matched the same way as day names and also accepts Fifth, which no constructor adds.
        ''' Anything else becomes First.
        ''' </summary>
        Private Function ParseWeekPosition(ByVal value As String) As WeekPosition
            Dim result As WeekPosition
            Dim upperValue As String
            upperValue = value.ToUpper()
            If upperValue = WeekPosition.First.ToString().ToUpper() Then
                result = WeekPosition.First
            ElseIf upperValue = WeekPosition.Second.ToString().ToUpper() Then
                result = WeekPosition.Second
            ElseIf upperValue = WeekPosition.Third.ToString().ToUpper() Then
                result = WeekPosition.Third
            ElseIf upperValue = WeekPosition.Fourth.ToString().ToUpper() Then
                result = WeekPosition.Fourth
            ElseIf upperValue = WeekPosition.Fifth.ToString().ToUpper() Then
                result = WeekPosition.Fifth
            ElseIf upperValue = WeekPosition.FourthAndLast.ToString().ToUpper() Then
                result = WeekPosition.FourthAndLast
            ElseIf upperValue = WeekPosition.FifthAndLast.ToString().ToUpper() Then
                result = WeekPosition.FifthAndLast
            ElseIf upperValue = WeekPosition.Last.ToString().ToUpper() Then
                result = WeekPosition.Last
            Else
                result = WeekPosition.First
            End If
            Return result
        End Function

    End Structure
End Namespace
