''' <summary>Jobs 9 and 10: recurring series both ways, and the RRULE mapping they rest on.</summary>
Public Class SeriesTests

    ''' <summary>
    ''' Alice owns the Google calendar in every test, and NewHost binds her to employee 7, whose
    ''' appointments the tests create.
    ''' </summary>
    Private Const Alice As String = "alice@example.com"

    ''' <summary>
    ''' Each test builds its host here, so appointments added for employee 7 are synced against the
    ''' event list kept in host.Calendar(Alice).
    ''' </summary>
    Private Shared Function NewHost() As Host
        Dim host As New Host()
        host.AddEmployee(7, Alice, "1//token7")
        Return host
    End Function

    ''' <summary>The first Monday after tomorrow, 09:00.</summary>
    Private Shared Function NextMonday(host As Host) As DateTime
        ' The search starts at host.Tomorrow, so a series never begins today; if tomorrow is
        ' already a Monday it is used as is. If tomorrow is a Thursday, four days are added. The
        ' tests then rely on Monday+2 being a Wednesday and Monday+4 a Friday, matching
        ' BYDAY=MO,WE,FR.
        Dim day = host.Tomorrow
        Do Until day.DayOfWeek = DayOfWeek.Monday
            day = day.AddDays(1)
        Loop
        Return day.AddHours(9)
    End Function

    ''' <summary>
    ''' The rule string is split on "|" into the recurrence array, so one argument can carry several
    ''' lines. For example, "EXDATE...|RRULE:FREQ=YEARLY" becomes two entries with EXDATE first. The
    ''' master always lasts one hour.
    ''' </summary>
    Private Shared Function Series(id As String, start As DateTime, rrule As String, updated As DateTime) As JObject
        Dim ev = Host.GoogleEvent(id, Alice, start, start.AddHours(1), "Serie", updated)
        ev("recurrence") = New JArray(rrule.Split("|"c))
        Return ev
    End Function

    ''' <summary>An instance of a series as Google keeps it once it differs from the series.</summary>
    Private Shared Function Instance(master As JObject, original As DateTime, start As DateTime, status As String, sequence As Integer) As JObject
        ' The instance id is the master id, "_" and the original start in UTC as
        ' yyyyMMdd'T'HHmmss'Z'. A 09:00 local start at a one-hour offset ends in T080000Z.
        ' originalStartTime gives the same moment as local clock time, tagged Europe/Berlin.
        Dim ev = Host.GoogleEvent(master("id").ToString() & "_" & original.ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'"), Alice, start, start.AddHours(1), "Serie", Date.Now)
        ev("status") = status
        ev("sequence") = sequence
        ev("recurringEventId") = master("id")
        ev("originalStartTime") = New JObject From {{"dateTime", original.ToString("yyyy-MM-dd'T'HH:mm:ss")}, {"timeZone", "Europe/Berlin"}}
        Return ev
    End Function

    ''' <summary>
    ''' Each theory runs once per part value given to host.Run. The same stored result is expected
    ''' after either part.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job9_google_series_arrives_with_its_cancelled_and_moved_instances(part As Integer)
        Using host = NewHost()
            Dim monday = NextMonday(host)
            Dim master = Series("ser1", monday, "RRULE:FREQ=WEEKLY;COUNT=5;BYDAY=MO,WE,FR", Date.Now)
            ' Google holds the master, a cancelled Wednesday (Monday+2) left at its slot, and a
            ' Friday (Monday+4) moved two hours later with sequence 1.
            host.Calendar(Alice) = New JArray(master, Instance(master, monday.AddDays(2), monday.AddDays(2), "cancelled", 0),
                                              Instance(master, monday.AddDays(4), monday.AddDays(4).AddHours(2), "confirmed", 1))

            host.Run(part)

            ' DayOfWeekMask uses one bit per weekday with Monday=2, Tuesday=4, Wednesday=8 and
            ' Friday=32, as the cases below confirm. So MO,WE,FR gives 2+8+32=42, and weekly maps
            ' to RecurrenceType 1.
            Dim kal = host.Rows("SELECT * FROM kalendertermine WHERE GoogleUID = 'ser1'")(0)
            Assert.True(CBool(kal("IsRecurring")))
            Dim serie = host.Rows("SELECT * FROM kalendertermineserie WHERE KalID = @p0", kal("ID"))
            Assert.Equal(1, serie.Count)
            Assert.Equal(1, CInt(serie(0)("RecurrenceType")))
            Assert.Equal(42, CInt(serie(0)("DayOfWeekMask")))
            Assert.Equal(5, CInt(serie(0)("Occurrences")))
            ' Exceptions are found by the master's GUID and ordered by old start, so the cancelled
            ' Wednesday comes first. The moved Friday keeps its original 09:00–10:00 slot in
            ' OldStart/OldEnd, while StartTime holds the new time of day, 11:00.
            Dim exceptions = host.Rows("SELECT * FROM kalendertermineserieexceptions WHERE KalGUID = @p0 ORDER BY OldStartDateTime", kal("GUID"))
            Assert.Equal(2, exceptions.Count)
            Assert.True(CBool(exceptions(0)("Deleted")))
            Assert.Equal(monday.AddDays(2), CDate(exceptions(0)("OldStartDateTime")))
            Assert.False(CBool(exceptions(1)("Deleted")))
            Assert.Equal(monday.AddDays(4), CDate(exceptions(1)("OldStartDateTime")))
            Assert.Equal(monday.AddDays(4).AddHours(1), CDate(exceptions(1)("OldEndDateTime")))
            Assert.Equal(Host.TimeOnDay(monday.AddHours(2)), CDate(exceptions(1)("StartTime")))
            ' The part run must also log no error.
            Assert.Equal("", host.ErrorLog(part))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job9_series_changed_in_google_is_written_back_and_a_cancelled_one_removed(part As Integer)
        Using host = NewHost()
            Dim monday = NextMonday(host)
            ' Both appointments already carry the Google ids ser2 and ser3 with a timestamp two
            ' days old. The Google copies are stamped now, so theirs are the newer versions.
            Dim changed = host.AddAppointment(7, monday, monday.AddHours(1), "Serie", "ser2", Date.Now.AddDays(-2))
            Dim cancelled = host.AddAppointment(7, monday, monday.AddHours(1), "Serie", "ser3", Date.Now.AddDays(-2))
            ' Each appointment gets a weekly five-occurrence series row and one deleted exception
            ' keyed by both KalID and GUID.
            For Each id In {changed, cancelled}
                host.Execute("UPDATE kalendertermine SET IsRecurring = 1 WHERE ID = @p0", id)
                host.Execute("INSERT INTO kalendertermineserie (KalID, RecurrenceType, `Interval`, Occurrences, EndOnOccurences) VALUES (@p0, 1, 1, 5, 1)", id)
                host.Execute("INSERT INTO kalendertermineserieexceptions (KalID, KalGUID, Deleted) SELECT ID, GUID, 1 FROM kalendertermine WHERE ID = @p0", id)
            Next
            ' The instance sync stores an exception row by KalID alone.
            host.Execute("INSERT INTO kalendertermineserieexceptions (KalID, Deleted) VALUES (@p0, 1)", cancelled)
            ' ser3 comes back cancelled, so its series and every exception row must go.
            Dim gone = Series("ser3", monday, "RRULE:FREQ=WEEKLY;COUNT=5", Date.Now)
            gone("status") = "cancelled"
            ' A series may have no title.
            Dim untitled = Series("ser2", monday, "RRULE:FREQ=DAILY;COUNT=8", Date.Now)
            untitled.Remove("summary")
            host.Calendar(Alice) = New JArray(untitled, gone)

            host.Run(part)

            ' The daily rule with COUNT=8 replaces the stored weekly one: RecurrenceType 0 and
            ' Occurrences 8.
            Dim serie = host.Rows("SELECT * FROM kalendertermineserie WHERE KalID = @p0", changed)(0)
            Assert.Equal(0, CInt(serie("RecurrenceType")))
            Assert.Equal(8, CInt(serie("Occurrences")))
            ' Counting by KalID also catches the exception row that was inserted without a GUID.
            Assert.Equal(0L, CLng(host.Execute("SELECT COUNT(*) FROM kalendertermineserie WHERE KalID = @p0", cancelled)))
            Assert.Equal(0L, CLng(host.Execute("SELECT COUNT(*) FROM kalendertermineserieexceptions WHERE KalID = @p0", cancelled)))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job10_PN_series_becomes_a_google_series_with_its_exceptions(part As Integer)
        Using host = NewHost()
            Dim monday = NextMonday(host)
            ' The series is weekly on MO,WE,FR (mask 42) with five occurrences. Its pattern runs
            ' from Monday to Monday+11, the Friday of the next week.
            Dim id = host.AddAppointment(7, monday, monday.AddHours(1), "Serie aus PN")
            host.Execute("UPDATE kalendertermine SET IsRecurring = 1 WHERE ID = @p0", id)
            host.Execute("INSERT INTO kalendertermineserie (KalID, RecurrenceType, `Interval`, Occurrences, EndOnOccurences, NoEndDate, DayOfWeekMask, PatternStartDate, PatternEndDate) " &
                         "VALUES (@p0, 1, 1, 5, 1, 0, 42, @p1, @p2)", id, monday.Date, monday.AddDays(11).Date)
            Dim guid = CStr(host.Execute("SELECT GUID FROM kalendertermine WHERE ID = @p0", id))
            ' The Wednesday exception is deleted and keyed only by the master GUID. Its times
            ' repeat the 09:00–10:00 slot.
            host.Execute("INSERT INTO kalendertermineserieexceptions (KalGUID, StartDate, StartTime, EndDate, EndTime, LastUpdated, Deleted) VALUES (@p0, @p1, @p2, @p1, @p3, NOW(), 1)",
                         guid, monday.AddDays(2).Date, Host.TimeOnDay(monday), Host.TimeOnDay(monday.AddHours(1)))
            ' The child appointment points to the series through ParentRecurringGUID and stands
            ' for the Friday occurrence.
            Dim child = host.AddAppointment(7, monday.AddDays(4), monday.AddDays(4).AddHours(1), "Serie aus PN")
            host.Execute("UPDATE kalendertermine SET ParentRecurringGUID = @p0 WHERE ID = @p1", guid, child)

            host.Run(part)

            ' The master is the one event that has a recurrence. Its rule puts INTERVAL=1 between
            ' COUNT and BYDAY.
            Dim events = host.Calendar(Alice)
            Dim master = Enumerable.First(events, Function(e As JToken) e("recurrence") IsNot Nothing)
            Assert.Equal("RRULE:FREQ=WEEKLY;COUNT=5;INTERVAL=1;BYDAY=MO,WE,FR", master("recurrence")(0).ToString())
            Assert.Equal(master("id").ToString(), CStr(host.Execute("SELECT GoogleUID FROM kalendertermine WHERE ID = @p0", id)))
            ' The cancelled slot's id is built the same way as in Instance, and that id is stored
            ' back in the exception row as GoogleInstanceID.
            Dim slot = master("id").ToString() & "_" & monday.AddDays(2).ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'")
            Assert.Equal("cancelled", Enumerable.First(events, Function(e As JToken) e("id").ToString() = slot)("status").ToString())
            Assert.Equal(slot, CStr(host.Execute("SELECT GoogleInstanceID FROM kalendertermineserieexceptions")))
            ' The child gets the instance id of its Friday slot as its GoogleUID. The count of two
            ' events shows it was not pushed as a separate event.
            Assert.Equal(master("id").ToString() & "_" & monday.AddDays(4).ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'"),
                         CStr(host.Execute("SELECT GoogleUID FROM kalendertermine WHERE ID = @p0", child)))
            Assert.Equal(2, events.Count)
            Assert.Equal("", host.ErrorLog(part))
        End Using
    End Sub

    ''' <summary>GetRecurrenceList: a series ending on a date keeps its last occurrence, instance 5 is the last weekday, and a relative yearly series gets no rule.</summary>
    <Theory>
    <InlineData(1, 3, "RRULE:FREQ=MONTHLY;UNTIL=;INTERVAL=1;BYDAY=-1FR")>
    <InlineData(2, 3, "RRULE:FREQ=MONTHLY;UNTIL=;INTERVAL=1;BYDAY=-1FR")>
    <InlineData(1, 6, Nothing)>
    <InlineData(2, 6, Nothing)>
    Public Sub Job10_PN_series_rule_ends_after_the_last_day_on_the_last_weekday(part As Integer, type As Integer, expected As String)
        Using host = NewHost()
            ' The series is set up as mask 32 (Friday) with Instance 5, no count and no open end.
            ' So it ends by date, and the pattern end is the same Friday on which the appointment
            ' starts at 09:00.
            Dim friday = NextMonday(host).AddDays(4)
            Dim id = host.AddAppointment(7, friday, friday.AddHours(1), "Letzter Freitag")
            host.Execute("UPDATE kalendertermine SET IsRecurring = 1 WHERE ID = @p0", id)
            host.Execute("INSERT INTO kalendertermineserie (KalID, RecurrenceType, `Interval`, Occurrences, EndOnOccurences, NoEndDate, DayOfWeekMask, Instance, PatternStartDate, PatternEndDate) " &
                         "VALUES (@p0, @p1, 1, 0, 0, 0, 32, 5, @p2, @p2)", id, type, friday.Date)

            host.Run(part)

            ' The appointment is the only event pushed, so it is taken at index 0.
            Dim rule = host.Calendar(Alice)(0)("recurrence")
            If expected Is Nothing Then
                Assert.Null(rule)
            Else
                ' The UNTIL value is cut out before comparing, which leaves "UNTIL=" empty in the
                ' expected text. It then only has to be at or after the Friday's start in UTC. An
                ' end at that date's midnight would fall before 09:00 and lose the last
                ' occurrence.
                Dim until = Text.RegularExpressions.Regex.Match(rule(0).ToString(), "UNTIL=(\w+)").Groups(1).Value
                Assert.Equal(expected, rule(0).ToString().Replace(until, ""))
                Assert.True(Date.ParseExact(until, "yyyyMMdd'T'HHmmss'Z'", Globalization.CultureInfo.InvariantCulture) >= friday.ToUniversalTime(), until)
            End If
        End Using
    End Sub

    ''' <summary>Google2PN_AddRecurrence: the RRULE's frequency, end and BYDAY as a kalendertermineserie row.</summary>
    <Theory>
    <InlineData(1, "RRULE:FREQ=DAILY;COUNT=3", 0, 1, 3, True, False, 0, 0)>
    <InlineData(2, "RRULE:FREQ=DAILY;COUNT=3", 0, 1, 3, True, False, 0, 0)>
    <InlineData(1, "RRULE:FREQ=WEEKLY;INTERVAL=2;UNTIL=20991231T000000Z;BYDAY=MO,WE,FR", 1, 2, 0, False, False, 42, 0)>
    <InlineData(2, "RRULE:FREQ=WEEKLY;INTERVAL=2;UNTIL=20991231T000000Z;BYDAY=MO,WE,FR", 1, 2, 0, False, False, 42, 0)>
    <InlineData(1, "RRULE:FREQ=MONTHLY", 2, 1, 0, False, True, 0, 0)>
    <InlineData(2, "RRULE:FREQ=MONTHLY", 2, 1, 0, False, True, 0, 0)>
    <InlineData(1, "RRULE:FREQ=MONTHLY;COUNT=4;BYDAY=2TU", 3, 1, 4, True, False, 4, 2)>
    <InlineData(2, "RRULE:FREQ=MONTHLY;COUNT=4;BYDAY=2TU", 3, 1, 4, True, False, 4, 2)>
    <InlineData(1, "RRULE:FREQ=MONTHLY;COUNT=4;BYDAY=-1FR", 3, 1, 4, True, False, 32, 5)>
    <InlineData(2, "RRULE:FREQ=MONTHLY;COUNT=4;BYDAY=-1FR", 3, 1, 4, True, False, 32, 5)>
    <InlineData(1, "EXDATE;TZID=Europe/Berlin:20991201T090000|RRULE:FREQ=YEARLY;INTERVAL=1", 5, 1, 0, False, True, 0, 0)>
    <InlineData(2, "EXDATE;TZID=Europe/Berlin:20991201T090000|RRULE:FREQ=YEARLY;INTERVAL=1", 5, 1, 0, False, True, 0, 0)>
    Public Sub RRULE_is_mapped_to_the_series_row(part As Integer, rrule As String, type As Integer, interval As Integer, occurrences As Integer,
                                                   endOnOccurrences As Boolean, noEndDate As Boolean, dayOfWeekMask As Integer, instance As Integer)
        ' In the cases, FREQ maps DAILY, WEEKLY, MONTHLY, MONTHLY with an nth-weekday BYDAY, and
        ' YEARLY to types 0, 1, 2, 3 and 5. A missing INTERVAL gives 1, and a rule with neither
        ' COUNT nor UNTIL sets NoEndDate. BYDAY=2TU gives mask 4 with Instance 2, and -1FR gives
        ' mask 32 with Instance 5. In the yearly case an EXDATE line comes first, so the rule must
        ' be found among the lines.
        Using host = NewHost()
            Dim monday = NextMonday(host)
            host.Calendar(Alice) = New JArray(Series("ser4", monday, rrule, Date.Now))

            host.Run(part)

            ' The series row is found through the new appointment's GoogleUID, since its ID is not
            ' known in advance.
            Dim serie = host.Rows("SELECT s.* FROM kalendertermineserie s JOIN kalendertermine k ON k.ID = s.KalID WHERE k.GoogleUID = 'ser4'")(0)
            Assert.Equal(type, CInt(serie("RecurrenceType")))
            Assert.Equal(interval, CInt(serie("Interval")))
            Assert.Equal(occurrences, CInt(serie("Occurrences")))
            Assert.Equal(endOnOccurrences, CBool(serie("EndOnOccurences")))
            Assert.Equal(noEndDate, CBool(serie("NoEndDate")))
            Assert.Equal(dayOfWeekMask, CInt(serie("DayOfWeekMask")))
            Assert.Equal(instance, CInt(serie("Instance")))
            ' EndOnDate must be set exactly when the rule has UNTIL. UNTIL=20991231T000000Z is
            ' stored as the date 2099-12-31 in PatternEndDate.
            Assert.Equal(rrule.Contains("UNTIL"), CBool(serie("EndOnDate")))
            If rrule.Contains("UNTIL") Then Assert.Equal(New Date(2099, 12, 31), CDate(serie("PatternEndDate")))
        End Using
    End Sub

End Class
