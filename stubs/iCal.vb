' Replacement for the iCal library (namespace iCal), see README.md: an RFC 5545 writer for events,
' tasks and alarms with the members that Engine calls.

Namespace iCal

    Public Enum AlarmAction
        Display
    End Enum

    Public Enum TodoStatus
        NeedsAction
        InProcess
        Completed
        Cancelled
    End Enum

    Public Enum FrequencyType
        Daily
        Weekly
        Monthly
        Yearly
    End Enum

    Public Enum RecurrenceRestrictionType
        RestrictSecondly
    End Enum

    Public Class iCalDateTime
        Public ReadOnly Value As Date

        Public Sub New(ByVal Value As Date)
            Me.Value = Value
        End Sub
    End Class

    Public Class Trigger
        Public ReadOnly Duration As TimeSpan

        Public Sub New(ByVal Duration As TimeSpan)
            Me.Duration = Duration
        End Sub
    End Class

    Public Class Alarm
        Public Duration As TimeSpan
        Public Trigger As Trigger
        Public Action As AlarmAction
        Public Description As String
    End Class

    Public Interface IWeekDay
        ReadOnly Property DayOfWeek As DayOfWeek
    End Interface

    Public Class WeekDay
        Implements IWeekDay

        Public ReadOnly Property DayOfWeek As DayOfWeek Implements IWeekDay.DayOfWeek

        Public Sub New(ByVal Day As DayOfWeek)
            DayOfWeek = Day
        End Sub
    End Class

    ''' <summary>
    ''' A recurrence rule. RestrictionType rules evaluation, not the text, and is not written.
    ''' </summary>
    Public Class RecurrencePattern
        Public RestrictionType As RecurrenceRestrictionType
        Public Frequency As FrequencyType
        Public Interval As Integer
        Public ByDay As New List(Of IWeekDay)
        Public ByMonthDay As New List(Of Integer)
        Public ByMonth As New List(Of Integer)
        Public Until As Date
    End Class

    ''' <summary>
    ''' What events and to-dos share; a value left unset is not written.
    ''' </summary>
    Public MustInherit Class Component
        Public Start As iCalDateTime
        Public Summary As String
        Public Description As String
        Public Priority As Integer?
        Public ReadOnly Alarms As New List(Of Alarm)
    End Class

    Public Class [Event]
        Inherits Component
        Public [End] As iCalDateTime
        Public IsAllDay As Boolean
        Public Location As String
        Public [Class] As String
        Public ReadOnly RecurrenceRules As New List(Of RecurrencePattern)
        Friend ReadOnly Properties As New List(Of KeyValuePair(Of String, String))

        Public Sub AddProperty(ByVal Name As String, ByVal Value As String)
            Properties.Add(New KeyValuePair(Of String, String)(Name, Value))
        End Sub
    End Class

    Public Class Todo
        Inherits Component
        Public Created As iCalDateTime
        Public Completed As iCalDateTime
        Public Status As TodoStatus?
        Public PercentComplete As Integer?
    End Class

    Public Class iCalendar
        Friend ReadOnly Components As New List(Of Component)

        ''' <summary>
        ''' Adds a new event or to-do to the calendar and returns it.
        ''' </summary>
        Public Function Create(Of T As {Component, New})() As T
            Dim Item As New T
            Components.Add(Item)
            Return Item
        End Function
    End Class

End Namespace

Namespace iCal.Serialization.iCalendar

    ''' <summary>
    ''' Writes a calendar as RFC 5545 text: CRLF lines folded at 75 octets, TEXT values escaped,
    ''' date-times local, DATE values for all-day events.
    ''' </summary>
    Public Class iCalendarSerializer

        Public Function SerializeToString(ByVal Calendar As Global.iCal.iCalendar) As String
            Dim Output As New Text.StringBuilder
            Dim Write As Action(Of String, String) = Sub(Name, Value) Fold(Output, Name & ":" & Value)
            Write("BEGIN", "VCALENDAR")
            Write("VERSION", "2.0")
            Write("PRODID", "-//Migrate//iCal//EN")
            For Each Item As Global.iCal.Component In Calendar.Components
                Dim Appointment = TryCast(Item, Global.iCal.Event)
                Dim Task = TryCast(Item, Global.iCal.Todo)
                Dim AllDay As Boolean = Appointment IsNot Nothing AndAlso Appointment.IsAllDay
                Dim Kind As String = If(Appointment Is Nothing, "VTODO", "VEVENT")
                Write("BEGIN", Kind)
                ' A new UID is drawn each time the calendar is serialized, so writing the same
                ' calendar twice gives each event or to-do a different UID. In the iCal library,
                ' by contrast, a component keeps the UID it was given when it was created.
                Write("UID", Guid.NewGuid.ToString)
                Write("DTSTAMP", Date.UtcNow.ToString("yyyyMMdd\THHmmss\Z"))
                If Item.Start IsNot Nothing Then Write(If(AllDay, "DTSTART;VALUE=DATE", "DTSTART"), Stamp(Item.Start.Value, AllDay))
                If Appointment IsNot Nothing AndAlso Appointment.End IsNot Nothing Then Write(If(AllDay, "DTEND;VALUE=DATE", "DTEND"), Stamp(Appointment.End.Value, AllDay))
                If Task IsNot Nothing AndAlso Task.Created IsNot Nothing Then Write("CREATED", Stamp(Task.Created.Value, False))
                If Task IsNot Nothing AndAlso Task.Completed IsNot Nothing Then Write("COMPLETED", Stamp(Task.Completed.Value, False))
                If Item.Summary IsNot Nothing Then Write("SUMMARY", Escape(Item.Summary))
                If Item.Description IsNot Nothing Then Write("DESCRIPTION", Escape(Item.Description))
                If Item.Priority.HasValue Then Write("PRIORITY", Item.Priority.ToString)
                If Appointment IsNot Nothing Then
                    If Appointment.Location IsNot Nothing Then Write("LOCATION", Escape(Appointment.Location))
                    If Appointment.Class IsNot Nothing Then Write("CLASS", Appointment.Class)
                    For Each Extra In Appointment.Properties
                        Write(Extra.Key, Escape(Extra.Value))
                    Next
                    For Each Rule As Global.iCal.RecurrencePattern In Appointment.RecurrenceRules
                        Write("RRULE", Recurrence(Rule, AllDay))
                    Next
                Else
                    If Task.Status.HasValue Then Write("STATUS", {"NEEDS-ACTION", "IN-PROCESS", "COMPLETED", "CANCELLED"}(Task.Status.Value))
                    If Task.PercentComplete.HasValue Then Write("PERCENT-COMPLETE", Task.PercentComplete.ToString)
                End If
                For Each Alarm As Global.iCal.Alarm In Item.Alarms
                    Write("BEGIN", "VALARM")
                    Write("ACTION", Alarm.Action.ToString.ToUpperInvariant)
                    If Alarm.Description IsNot Nothing Then Write("DESCRIPTION", Escape(Alarm.Description))
                    If Alarm.Trigger IsNot Nothing Then Write("TRIGGER", Duration(Alarm.Trigger.Duration))
                    Write("DURATION", Duration(Alarm.Duration))
                    Write("END", "VALARM")
                Next
                Write("END", Kind)
            Next
            Write("END", "VCALENDAR")
            Return Output.ToString
        End Function

        Private Shared Function Recurrence(ByVal Rule As Global.iCal.RecurrencePattern, ByVal AllDay As Boolean) As String
            Dim Parts As New List(Of String) From {"FREQ=" & Rule.Frequency.ToString.ToUpperInvariant}
            If Rule.Until <> Nothing Then Parts.Add("UNTIL=" & Stamp(Rule.Until, AllDay))
            If Rule.Interval > 0 Then Parts.Add("INTERVAL=" & Rule.Interval)
            If Rule.ByDay.Count > 0 Then Parts.Add("BYDAY=" & String.Join(",", Rule.ByDay.Select(Function(Day) Day.DayOfWeek.ToString.Substring(0, 2).ToUpperInvariant)))
            If Rule.ByMonthDay.Count > 0 Then Parts.Add("BYMONTHDAY=" & String.Join(",", Rule.ByMonthDay))
            If Rule.ByMonth.Count > 0 Then Parts.Add("BYMONTH=" & String.Join(",", Rule.ByMonth))
            Return String.Join(";", Parts)
        End Function

        Private Shared Function Stamp(ByVal Value As Date, ByVal DateOnly As Boolean) As String
            Return Value.ToString(If(DateOnly, "yyyyMMdd", "yyyyMMdd\THHmmss"), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' An RFC 5545 duration: five minutes are PT5M, one day and two hours P1DT2H.
        ''' </summary>
        Private Shared Function Duration(ByVal Span As TimeSpan) As String
            Dim Sign As String = If(Span < TimeSpan.Zero, "-", "")
            Span = Span.Duration
            Dim Time As String = If(Span.Hours > 0, Span.Hours & "H", "") & If(Span.Minutes > 0, Span.Minutes & "M", "") & If(Span.Seconds > 0, Span.Seconds & "S", "")
            If Time = "" AndAlso Span.Days = 0 Then Time = "0S"
            Return Sign & "P" & If(Span.Days > 0, Span.Days & "D", "") & If(Time = "", "", "T" & Time)
        End Function

        Private Shared Function Escape(ByVal Value As String) As String
            Return Value.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
        End Function

        ''' <summary>
        ''' Appends a content line, folded so that no line is longer than 75 octets.
        ''' </summary>
        Private Shared Sub Fold(ByVal Output As Text.StringBuilder, ByVal Line As String)
            Dim Octets As Integer = 0
            For Each C As Char In Line
                Dim Size As Integer = Text.Encoding.UTF8.GetByteCount({C})
                If Octets + Size > 75 Then
                    Output.Append(vbCrLf & " ")
                    Octets = 1
                End If
                Output.Append(C)
                Octets += Size
            Next
            Output.Append(vbCrLf)
        End Sub
    End Class

End Namespace
