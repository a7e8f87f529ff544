' Stand-in for Google's calendar server: the expansion of a series' RRULE into its occurrences, for
' what the two parts write and read (FREQ DAILY, WEEKLY, MONTHLY, YEARLY; INTERVAL, COUNT, UNTIL,
' BYDAY with or without an ordinal such as 2TU).
Imports System.Globalization
Imports Google.Apis.Calendar.v3.Data

Namespace Google.Apis.Calendar.v3

    Friend Module Recurrence

        Private ReadOnly DayCodes As String() = {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}

        ''' <summary>The starts of the master's occurrences that overlap [timeMin, timeMax), at most max of them.</summary>
        Function Occurrences(master As [Event], timeMin As DateTime?, timeMax As DateTime?, max As Integer) As List(Of DateTime)
            Dim result As New List(Of DateTime)
            Dim first As DateTime = master.Start.DateTime.Value
            Dim duration As TimeSpan = master.End.DateTime.Value - first
            Dim rule As New Dictionary(Of String, String)
            For Each line As String In master.Recurrence
                If Not line.StartsWith("RRULE:") Then Continue For
                For Each part As String In line.Substring(6).Split(";"c)
                    Dim pair As String() = part.Split("="c)
                    If pair.Length = 2 Then rule(pair(0)) = pair(1)
                Next
            Next
            If Not rule.ContainsKey("FREQ") Then Return result
            Dim interval As Integer = If(rule.ContainsKey("INTERVAL"), Integer.Parse(rule("INTERVAL")), 1)
            Dim count As Integer = If(rule.ContainsKey("COUNT"), Integer.Parse(rule("COUNT")), Integer.MaxValue)
            Dim until As DateTime = DateTime.MaxValue
            If rule.ContainsKey("UNTIL") Then
                Dim text As String = rule("UNTIL")
                If text.Length = 8 Then
                    until = DateTime.ParseExact(text, "yyyyMMdd", CultureInfo.InvariantCulture).AddDays(1).AddTicks(-1)
                Else
                    until = DateTime.ParseExact(text, "yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal)
                End If
            End If
            Dim byDay As String() = If(rule.ContainsKey("BYDAY"), rule("BYDAY").Split(","c), New String() {})

            Dim seen As Integer = 0
            For period As Integer = 0 To 100000
                Dim candidates As List(Of DateTime) = Period_Starts(rule("FREQ"), first, period * interval, byDay)
                If candidates Is Nothing Then Exit For
                For Each start As DateTime In candidates
                    If start < first Then Continue For
                    If seen >= count OrElse start > until Then Return result
                    seen += 1
                    If timeMax.HasValue AndAlso start >= timeMax.Value Then Return result
                    If timeMin.HasValue AndAlso start + duration <= timeMin.Value Then Continue For
                    result.Add(start)
                    If result.Count >= max Then Return result
                Next
            Next
            Return result
        End Function

        ''' <summary>The sorted starts in the period that lies steps periods after the first one.</summary>
        Private Function Period_Starts(freq As String, first As DateTime, steps As Integer, byDay As String()) As List(Of DateTime)
            Dim result As New List(Of DateTime)
            Select Case freq
                Case "DAILY"
                    result.Add(first.AddDays(steps))
                Case "WEEKLY"
                    ' Weeks start on Monday, as Google's default WKST.
                    Dim monday As DateTime = first.AddDays(-((CInt(first.DayOfWeek) + 6) Mod 7)).AddDays(7 * steps)
                    If byDay.Length = 0 Then result.Add(first.AddDays(7 * steps))
                    For Each code As String In byDay
                        result.Add(monday.AddDays((Array.IndexOf(DayCodes, code) + 6) Mod 7))
                    Next
                Case "MONTHLY"
                    Dim month As DateTime = New DateTime(first.Year, first.Month, 1).AddMonths(steps) + first.TimeOfDay
                    If byDay.Length = 0 AndAlso first.Day <= DateTime.DaysInMonth(month.Year, month.Month) Then result.Add(month.AddDays(first.Day - 1))
                    For Each code As String In byDay
                        result.AddRange(Weekdays_InMonth(month, code))
                    Next
                Case "YEARLY"
                    If first.Month <> 2 OrElse first.Day <> 29 OrElse DateTime.IsLeapYear(first.Year + steps) Then result.Add(first.AddYears(steps))
                Case Else
                    Return Nothing
            End Select
            result.Sort()
            Return result
        End Function

        ''' <summary>The days of the month that a BYDAY entry names: all such weekdays, or the nth (from the end when negative).</summary>
        Private Function Weekdays_InMonth(month As DateTime, code As String) As List(Of DateTime)
            Dim days As New List(Of DateTime)
            Dim weekday As Integer = Array.IndexOf(DayCodes, code.Substring(code.Length - 2))
            For day As Integer = 0 To DateTime.DaysInMonth(month.Year, month.Month) - 1
                If CInt(month.AddDays(day).DayOfWeek) = weekday Then days.Add(month.AddDays(day))
            Next
            If code.Length = 2 Then Return days
            Dim ordinal As Integer = Integer.Parse(code.Substring(0, code.Length - 2))
            Dim index As Integer = If(ordinal > 0, ordinal - 1, days.Count + ordinal)
            If index < 0 OrElse index >= days.Count Then Return New List(Of DateTime)
            Return New List(Of DateTime) From {days(index)}
        End Function

    End Module

End Namespace
