' Copies one Google Calendar event into a new row of the Access table KalenderTermine through DAO
' and returns the new row's ID, or 0 when no row was added or an error occurred. Each call opens
' its own DBEngine and database at AccessDatenpfad. It maps start and end, summary, description,
' Google identifiers and recurrence flags into the row. For an instance of a recurring series, it
' fetches the parent row's GUID with GetKalGUID_FromGoogleUID_PN_Access and stamps the series'
' LastUpdated through SetLastUpdated_KalTermin_Serie_Access_DAO.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports DAO
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services

Partial Public Class GoogleCalendar
    Inherits Form

    Private Function GetEvents_AddEventToPN(ByVal calendarEvent As [Event], ByVal MitarbNr As Integer, ByVal SyncTime As Date) As Integer
        Try

            Dim PNTableAppend As DAO.Recordset
            Dim PNDbase As DAO.Database
            Dim PNDbEngine As New DAO.DBEngine
            Dim AppointmentID As Integer = 0

            PNDbase = PNDbEngine.OpenDatabase(AccessDatenpfad)
            ' The filter ID = -1 is meant to match no row, which gives an empty updatable
            ' recordset that is used only for AddNew. If a row with ID -1 exists, EOF is False,
            ' nothing is appended and the method returns 0.
            PNTableAppend = PNDbase.OpenRecordset("SELECT * FROM KalenderTermine WHERE ID = -1")

            If PNTableAppend.EOF Then
                PNTableAppend.AddNew()

                Dim LastUpdated As Date = New DateTime(calendarEvent.Updated.Value.Year, calendarEvent.Updated.Value.Month, calendarEvent.Updated.Value.Day, calendarEvent.Updated.Value.Hour, calendarEvent.Updated.Value.Minute, calendarEvent.Updated.Value.Second)

                PNTableAppend.Fields("MitarbeiterNr").Value = MitarbNr
                If calendarEvent.Start.DateTime.HasValue Then
                    ' Date and time go into separate fields, and the time is anchored on Access's
                    ' zero date of 1899-12-30. A start at 14:30:15 stores the bare date in
                    ' vonDatum and 1899-12-30 14:30:15 in vonZeit.
                    PNTableAppend.Fields("vonDatum").Value = New DateTime(calendarEvent.Start.DateTime.Value.Year, calendarEvent.Start.DateTime.Value.Month, calendarEvent.Start.DateTime.Value.Day)
                    Dim TimeValue As DateTime = New DateTime(1899, 12, 30, calendarEvent.Start.DateTime.Value.Hour, calendarEvent.Start.DateTime.Value.Minute, calendarEvent.Start.DateTime.Value.Second)
                    PNTableAppend.Fields("vonZeit").Value = TimeValue
                Else
                    ' All-day events carry only Start.Date, so the start time defaults to 06:00.
                    PNTableAppend.Fields("vonDatum").Value = calendarEvent.Start.Date
                    Dim TimeValue As DateTime = New DateTime(1899, 12, 30, 6, 0, 0)
                    PNTableAppend.Fields("vonZeit").Value = TimeValue
                End If
                PNTableAppend.Fields("LastUpdated").Value = calendarEvent.Updated.Value
                If calendarEvent.End.DateTime.HasValue Then
                    PNTableAppend.Fields("bisDatum").Value = New DateTime(calendarEvent.End.DateTime.Value.Year, calendarEvent.End.DateTime.Value.Month, calendarEvent.End.DateTime.Value.Day)
                    Dim TimeValue As DateTime = New DateTime(1899, 12, 30, calendarEvent.End.DateTime.Value.Hour, calendarEvent.End.DateTime.Value.Minute, calendarEvent.End.DateTime.Value.Second)
                    PNTableAppend.Fields("bisZeit").Value = TimeValue
                Else
                    ' Google's all-day end date is exclusive, so one day is subtracted. A
                    ' single-day event therefore gets a bisDatum equal to its start day, and its
                    ' bisZeit defaults to 22:00.
                    Dim NewDate As Date = DateAdd(DateInterval.Day, -1, CDate(calendarEvent.End.Date))
                    PNTableAppend.Fields("bisDatum").Value = NewDate
                    Dim TimeValue As DateTime = New DateTime(1899, 12, 30, 22, 0, 0)
                    PNTableAppend.Fields("bisZeit").Value = TimeValue
                End If

                If calendarEvent.Summary IsNot Nothing Then
                    ' Suchbegriff keeps at most 50 characters, because Mid is 1-based. A
                    ' 60-character summary keeps characters 1 to 50.
                    If calendarEvent.Summary.Length > 50 Then
                        PNTableAppend.Fields("Suchbegriff").Value = Mid(calendarEvent.Summary.ToString, 1, 50)
                    Else
                        PNTableAppend.Fields("Suchbegriff").Value = calendarEvent.Summary.ToString
                    End If
                Else
                    PNTableAppend.Fields("Suchbegriff").Value = ""
                End If
                If calendarEvent.Description IsNot Nothing Then
                    PNTableAppend.Fields("Beschreibung").Value = calendarEvent.Description.ToString
                Else
                    PNTableAppend.Fields("Beschreibung").Value = ""
                End If
                PNTableAppend.Fields("GoogleUID").Value = calendarEvent.Id.ToString
                ' The sync time is cut to whole seconds, which drops milliseconds.
                Dim SyncTimeUpdate As Date = New DateTime(SyncTime.Year, SyncTime.Month, SyncTime.Day, SyncTime.Hour, SyncTime.Minute, SyncTime.Second)
                PNTableAppend.Fields("GoogleSyncTime").Value = SyncTimeUpdate
                PNTableAppend.Fields("GoogleSyncMaster").Value = "Google"
                PNTableAppend.Fields("GoogleEditURL").Value = calendarEvent.HtmlLink.ToString

                ' Only the presence of recurrence rules is recorded here, not the rules
                ' themselves.
                If calendarEvent.Recurrence IsNot Nothing Then
                    PNTableAppend.Fields("IsRecurring").Value = True
                Else
                    PNTableAppend.Fields("IsRecurring").Value = False
                End If

                ' For an instance of a series, the parent row's GUID is looked up by the series'
                ' Google ID. The series row then gets this instance's Updated time.
                If calendarEvent.RecurringEventId IsNot Nothing Then
                    Dim MasterGUID_PN As String = GetKalGUID_FromGoogleUID_PN_Access(calendarEvent.RecurringEventId)
                    PNTableAppend.Fields("ParentRecurringGUID").Value = MasterGUID_PN
                    SetLastUpdated_KalTermin_Serie_Access_DAO(calendarEvent.RecurringEventId, calendarEvent.Updated.Value)
                Else
                    PNTableAppend.Fields("ParentRecurringGUID").Value = ""
                End If

                ' The ID is read while the new record is still in edit mode, so the AutoNumber
                ' assigned at AddNew is captured before Update saves the row.
                AppointmentID = PNTableAppend.Fields("ID").Value
                PNTableAppend.Update()
                PNTableAppend.Close()
            End If

            PNDbase.Close()

            Return AppointmentID

        Catch ex As Exception
            ' The log includes the event's Google ID and summary. The return value of 0 is the
            ' same as in the no-append case.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbNewLine & "Google_UID : " & calendarEvent.Id & vbNewLine & "Suchbegriff: " & calendarEvent.Summary)
            Return 0
        End Try
    End Function

End Class
