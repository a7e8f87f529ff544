' Stand-in for the Google.Apis.Calendar.v3 client package and Google's calendar server (neither can
' be had here). The service keeps each calendar's events in one JSON file,
' <application data>\Google.Apis.Calendar.v3\<calendarId>.json, and does the server's work there.
Imports System.IO
Imports System.Net
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports Newtonsoft.Json

Namespace Google.Apis.Calendar.v3

    Public Class CalendarService
        Inherits BaseClientService

        ''' <summary>
        ''' The initializer is passed to the base class, but no request here uses it to send HTTP
        ''' calls. Credentials, the API key and the network therefore play no part, whereas the real
        ''' service sends authorised requests to Google.
        ''' </summary>
        Public Sub New(initializer As BaseClientService.Initializer)
            MyBase.New(initializer)
            Events = New EventsResource(Me)
        End Sub

        Public ReadOnly Property Events As EventsResource

        Public Class Scope
            Public Const Calendar As String = "https://www.googleapis.com/auth/calendar"
        End Class

        Public Overrides ReadOnly Property Name As String = "calendar"
        Public Overrides ReadOnly Property BaseUri As String = "https://www.googleapis.com/calendar/v3/"
        Public Overrides ReadOnly Property BasePath As String = "calendar/v3/"
        Public Overrides ReadOnly Property Features As IList(Of String) = New List(Of String)
    End Class

    Public Class EventsResource
        Private ReadOnly service As IClientService

        Public Sub New(service As IClientService)
            Me.service = service
        End Sub

        Public Function List(calendarId As String) As ListRequest
            Return New ListRequest(service, calendarId)
        End Function

        Public Function Insert(body As [Event], calendarId As String) As InsertRequest
            Return New InsertRequest(service, body, calendarId)
        End Function

        Public Function Update(body As [Event], calendarId As String, eventId As String) As UpdateRequest
            Return New UpdateRequest(service, body, calendarId, eventId)
        End Function

        Public Function Instances(calendarId As String, eventId As String) As InstancesRequest
            Return New InstancesRequest(service, calendarId, eventId)
        End Function

        Public Class ListRequest
            Private ReadOnly calendarId As String
            Public Property TimeMin As DateTime?
            Public Property TimeMax As DateTime?
            Public Property ShowDeleted As Boolean?
            Public Property MaxResults As Integer?

            Public Sub New(service As IClientService, calendarId As String)
                Me.calendarId = calendarId
            End Sub

            ''' <summary>
            ''' The real list call returns one page of up to MaxResults items (default 250) with a
            ''' NextPageToken for the rest. This stub never sets NextPageToken, so a caller that
            ''' pages through results sees only this first page.
            ''' </summary>
            Public Function Execute() As Events
                Dim found As New List(Of [Event])
                For Each ev As [Event] In CalendarStore.Load(calendarId)
                    If ev.Status = "cancelled" AndAlso ShowDeleted <> True Then Continue For
                    Dim overlaps As Boolean
                    If ev.Recurrence IsNot Nothing AndAlso ev.Recurrence.Count > 0 Then
                        overlaps = Recurrence.Occurrences(ev, TimeMin, TimeMax, 1).Count > 0
                    Else
                        overlaps = CalendarStore.Overlaps(ev, TimeMin, TimeMax)
                    End If
                    If overlaps Then found.Add(ev)
                    If found.Count >= MaxResults.GetValueOrDefault(250) Then Exit For
                Next
                Return New Events With {.Items = found}
            End Function
        End Class

        Public Class InsertRequest
            Private ReadOnly body As [Event]
            Private ReadOnly calendarId As String

            Public Sub New(service As IClientService, body As [Event], calendarId As String)
                Me.body = body
                Me.calendarId = calendarId
            End Sub

            Public Function Execute() As [Event]
                Dim events As List(Of [Event]) = CalendarStore.Load(calendarId)
                Dim ev As [Event] = CalendarStore.Copy(body)
                ' A new id is always generated, so an id set on the body is ignored. The real
                ' insert keeps a valid client-supplied event id.
                ev.Id = Guid.NewGuid().ToString("N")
                ev.Status = "confirmed"
                ev.Created = DateTime.Now
                ev.Updated = ev.Created
                ev.HtmlLink = "https://www.google.com/calendar/event?eid=" & ev.Id
                ev.Organizer = New [Event].OrganizerData With {.Email = calendarId}
                ev.Sequence = 0
                events.Add(ev)
                CalendarStore.Save(calendarId, events)
                Return ev
            End Function
        End Class

        Public Class UpdateRequest
            Private ReadOnly body As [Event]
            Private ReadOnly calendarId As String
            Private ReadOnly eventId As String

            Public Sub New(service As IClientService, body As [Event], calendarId As String, eventId As String)
                Me.body = body
                Me.calendarId = calendarId
                Me.eventId = eventId
            End Sub

            Public Function Execute() As [Event]
                Dim events As List(Of [Event]) = CalendarStore.Load(calendarId)
                Dim stored As [Event] = CalendarStore.Stored(events, eventId)
                If Not SameTime(stored.Start, body.Start) OrElse Not SameTime(stored.End, body.End) Then
                    stored.Sequence = stored.Sequence.GetValueOrDefault() + 1
                End If
                ' Only these fields are copied from the body. Others, such as ColorId, Reminders
                ' or Transparency, keep their stored values. The real update replaces the whole
                ' event with the body.
                stored.Summary = body.Summary
                stored.Description = body.Description
                stored.Location = body.Location
                stored.Start = body.Start
                stored.End = body.End
                ' Recurrence is only overwritten on a series master or a single event. A stored
                ' instance keeps Recurrence as Nothing.
                stored.Attendees = body.Attendees
                If stored.RecurringEventId Is Nothing Then stored.Recurrence = body.Recurrence
                If body.Status IsNot Nothing Then stored.Status = body.Status
                stored.Updated = DateTime.Now
                CalendarStore.Save(calendarId, events)
                Return CalendarStore.Copy(stored)
            End Function

            Private Shared Function SameTime(a As EventDateTime, b As EventDateTime) As Boolean
                If a Is Nothing OrElse b Is Nothing Then Return a Is b
                Return Nullable.Equals(a.DateTime, b.DateTime) AndAlso a.Date = b.Date
            End Function
        End Class

        Public Class DeleteRequest
            Private ReadOnly calendarId As String
            Private ReadOnly eventId As String

            Public Sub New(service As IClientService, calendarId As String, eventId As String)
                Me.calendarId = calendarId
                Me.eventId = eventId
            End Sub

            Public Function Execute() As String
                Dim events As List(Of [Event]) = CalendarStore.Load(calendarId)
                Dim stored As [Event] = CalendarStore.Stored(events, eventId)
                stored.Status = "cancelled"
                stored.Updated = DateTime.Now
                CalendarStore.Save(calendarId, events)
                Return ""
            End Function
        End Class

        Public Class InstancesRequest
            Private ReadOnly calendarId As String
            Private ReadOnly eventId As String
            Public Property TimeMin As DateTime?
            Public Property TimeMax As DateTime?
            Public Property ShowDeleted As Boolean?
            Public Property MaxResults As Integer?

            Public Sub New(service As IClientService, calendarId As String, eventId As String)
                Me.calendarId = calendarId
                Me.eventId = eventId
            End Sub

            Public Function Execute() As Events
                Dim events As List(Of [Event]) = CalendarStore.Load(calendarId)
                Dim master As [Event] = CalendarStore.Find(events, eventId)
                Dim found As New List(Of [Event])
                Dim limit As Integer = MaxResults.GetValueOrDefault(250)
                ' Cancelled occurrences are asked for beyond the limit, since they may be left out below.
                For Each start As DateTime In Recurrence.Occurrences(master, TimeMin, TimeMax, limit + events.Count)
                    Dim instance As [Event] = events.Find(Function(e) e.Id = CalendarStore.InstanceId(master.Id, start))
                    If instance Is Nothing Then instance = CalendarStore.Occurrence(master, start)
                    If instance.Status = "cancelled" AndAlso ShowDeleted <> True Then Continue For
                    found.Add(CalendarStore.Copy(instance))
                    If found.Count >= limit Then Exit For
                Next
                Return New Events With {.Items = found}
            End Function
        End Class
    End Class

    ''' <summary>The server side: the calendar files and the events in them.</summary>
    Friend Module CalendarStore

        Private Function FilePath(calendarId As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Google.Apis.Calendar.v3", calendarId & ".json")
        End Function

        Function Load(calendarId As String) As List(Of [Event])
            Dim file As String = FilePath(calendarId)
            If Not IO.File.Exists(file) Then Return New List(Of [Event])
            Return If(JsonConvert.DeserializeObject(Of List(Of [Event]))(IO.File.ReadAllText(file)), New List(Of [Event]))
        End Function

        Sub Save(calendarId As String, events As List(Of [Event]))
            Dim file As String = FilePath(calendarId)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, JsonConvert.SerializeObject(events, Formatting.Indented, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}))
        End Sub

        Function Copy(ev As [Event]) As [Event]
            Return JsonConvert.DeserializeObject(Of [Event])(JsonConvert.SerializeObject(ev))
        End Function

        ''' <summary>The stored event with this id; else Google's answer, 404.</summary>
        Function Find(events As List(Of [Event]), eventId As String) As [Event]
            Dim ev As [Event] = events.Find(Function(e) e.Id = eventId)
            If ev Is Nothing Then Throw New GoogleApiException("calendar", "Not Found") With {.HttpStatusCode = HttpStatusCode.NotFound}
            Return ev
        End Function

        Function InstanceId(masterId As String, start As DateTime) As String
            Return masterId & "_" & start.ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'")
        End Function

        ''' <summary>The occurrence of a series that starts at start, as the master describes it.</summary>
        Function Occurrence(master As [Event], start As DateTime) As [Event]
            Dim ev As [Event] = Copy(master)
            Dim duration As TimeSpan = master.End.DateTime.Value - master.Start.DateTime.Value
            ev.Id = InstanceId(master.Id, start)
            ev.RecurringEventId = master.Id
            ev.Recurrence = Nothing
            ev.OriginalStartTime = New EventDateTime With {.DateTime = start, .TimeZone = master.Start.TimeZone}
            ev.Start = New EventDateTime With {.DateTime = start, .TimeZone = master.Start.TimeZone}
            ev.End = New EventDateTime With {.DateTime = start + duration, .TimeZone = master.End.TimeZone}
            Return ev
        End Function

        ''' <summary>
        ''' The stored event with this id. A not yet stored instance id (master id, "_", start in UTC)
        ''' is stored as a new exception of its series; any other id gives 404.
        ''' </summary>
        Function Stored(events As List(Of [Event]), eventId As String) As [Event]
            Dim ev As [Event] = events.Find(Function(e) e.Id = eventId)
            If ev IsNot Nothing Then Return ev
            Dim cut As Integer = eventId.LastIndexOf("_"c)
            Dim start As DateTime
            If cut < 0 OrElse Not DateTime.TryParseExact(eventId.Substring(cut + 1), "yyyyMMdd'T'HHmmss'Z'", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal, start) Then
                Return Find(events, eventId)
            End If
            ev = Occurrence(Find(events, eventId.Substring(0, cut)), start)
            events.Add(ev)
            Return ev
        End Function

        Function Overlaps(ev As [Event], timeMin As DateTime?, timeMax As DateTime?) As Boolean
            Dim first As DateTime = If(ev.Start.DateTime, DateTime.Parse(ev.Start.Date))
            Dim last As DateTime = If(ev.End.DateTime, DateTime.Parse(ev.End.Date))
            Return (Not timeMax.HasValue OrElse first < timeMax.Value) AndAlso (Not timeMin.HasValue OrElse last > timeMin.Value)
        End Function

    End Module

End Namespace
