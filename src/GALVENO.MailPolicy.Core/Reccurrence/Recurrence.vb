' Describes a repeating calendar pattern and answers whether, and when, it occurs. IsOccursAt
' tests a moment in order: first the pattern's date range, then its daily time window unless
' AllDayEvent is set, then the rule for the chosen RecurrenceType. GetOccurences walks forward one
' day at a time, calling IsOccursAt to collect the next matches. The shared helpers reduce dates
' to week and month starts and map weekdays and months to schedule flags and localized names,
' which Description and GetOccurenncesDescriptions use to build readable text. Start and end times
' are kept as tick counts with TimeSpan views over them.
Imports System.Runtime.Serialization

Namespace Reccurrence
    ''' <summary>
    ''' Represents recurrence pattern of DMS calendar events
    ''' </summary>
    <Serializable()>
    <DataContract()>
    Public Class Recurrence
        ''' <summary>
        ''' Gets or sets day of month for recurrent events - value must be between 1 and 31
        ''' </summary>
        Private _dayOfMonth As Int32 = 1
        ''' <summary>
        ''' Gets or sets days of week for recurrent events (duplicate values are not allowed)
        ''' </summary>
        Private _daysOfWeekMask As ScheduleDayOfWeek = ScheduleDayOfWeek.Monday
        ''' <summary>
        ''' Gets or sets occurence in month for recurrent events
        ''' </summary>
        Private _instance As OccurrenceInMonth = OccurrenceInMonth.First
        ''' <summary>
        ''' Gets or sets recurrence interval for recurrent events
        ''' </summary>
        Private _interval As Int32 = 1
        ''' <summary>
        ''' Gets or sets month of year for recurrent events
        ''' </summary>
        Private _month As Reccurrence.Month = Reccurrence.Month.January
        ''' <summary>
        ''' Gets or sets whether end date is specified for recurring schedule
        ''' </summary>
        Private _noEndDate As Boolean = True
        ''' <summary>
        ''' Gets or sets start of recurring schedule
        ''' </summary>
        Private _patternStartDate As DateTime = DateTime.Now
        ''' <summary>
        ''' Gets or sets end of recurring schedule
        ''' </summary>
        Private _patternEndDate As DateTime = DateTime.MaxValue
        ''' <summary>
        ''' Gets or sets value represented start time of recurring events
        ''' </summary>
        ''' <remarks>Actually it is ticks of TimeOfDay of event start</remarks>
        Private _startTimeValue As Long = TimeSpan.FromHours(8).Ticks
        ''' <summary>
        ''' Gets or sets value represented end time of recurring events
        ''' </summary>
        ''' <remarks>Actually it is ticks of TimeOfDay of event end</remarks>
        Private _endTimeValue As Long = TimeSpan.FromHours(17).Ticks
        ''' <summary>
        ''' Gets or sets whether event is all day event
        ''' </summary>
        Private _allDayEvent As Boolean = False
        ''' <summary>
        ''' Gets or sets recurrence type for recurrent events
        ''' </summary>
        Private _reccurenceType As RecurrenceType = RecurrenceType.Daily
        ''' <summary>
        ''' Gets or sets daily recurrence mode for recurrent events whose RecurrenceType is Daily
        ''' </summary>
        Private _dailyRecurrenceMode As DailyRecurrenceMode = DailyRecurrenceMode.UseInterval

        ''' <summary>
        ''' The setter clamps to 1..31, so 0 becomes 1 and 40 becomes 31. It does not check month
        ''' length, so with 31 the Monthly rule in IsOccursAt never matches 30-day months or
        ''' February.
        ''' </summary>
        <DataMember()>
        Public Property DayOfMonth() As Int32
            Get
                Return Me._dayOfMonth
            End Get
            Set(ByVal value As Int32)
                If (value < 1) Then
                    value = 1
                End If
                If (value > 31) Then
                    value = 31
                End If
                Me._dayOfMonth = value
            End Set
        End Property

        ''' <summary>
        ''' Stored unchanged. IsOccursAt and GetWeekDaysStrings treat it as a bit mask, so several
        ''' weekdays are selected by combining flags with Or.
        ''' </summary>
        <DataMember()>
        Public Property DayOfWeek() As ScheduleDayOfWeek
            Get
                Return Me._daysOfWeekMask
            End Get
            Set(ByVal value As ScheduleDayOfWeek)
                Me._daysOfWeekMask = value
            End Set
        End Property

        <DataMember()>
        Public Property OccurrenceInMonth() As OccurrenceInMonth
            Get
                Return Me._instance
            End Get
            Set(ByVal value As OccurrenceInMonth)
                Me._instance = value
            End Set
        End Property

        ''' <summary>
        ''' Clamped to 1..999, so the Mod by Interval in IsOccursAt never divides by zero. For
        ''' example, 0 becomes 1 (every period) and 1500 becomes 999.
        ''' </summary>
        <DataMember()>
        Public Property Interval() As Int32
            Get
                Return Me._interval
            End Get
            Set(ByVal value As Int32)
                If (value < 1) Then
                    value = 1
                End If
                If (value > 999) Then
                    value = 999
                End If
                Me._interval = value
            End Set
        End Property

        ''' <summary>
        ''' IsOccursAt compares CInt of this with a calendar month number, and Description passes it
        ''' to GetMonthName. The code therefore relies on the Month values being 1 through 12.
        ''' </summary>
        <DataMember()>
        Public Property MonthOfYear() As Reccurrence.Month
            Get
                Return Me._month
            End Get
            Set(ByVal value As Reccurrence.Month)
                Me._month = value
            End Set
        End Property

        ''' <summary>
        ''' When True, PatternEndDate is ignored by IsOccursAt, GetOccurences and Description.
        ''' </summary>
        <DataMember()>
        Public Property NoEndDate() As Boolean
            Get
                Return Me._noEndDate
            End Get
            Set(ByVal value As Boolean)
                Me._noEndDate = value
            End Set
        End Property

        <DataMember()>
        Public Property PatternStartDate() As DateTime
            Get
                Return Me._patternStartDate
            End Get
            Set(ByVal value As DateTime)
                Me._patternStartDate = value
            End Set
        End Property


        <DataMember()>
        Public Property PatternEndDate() As DateTime
            Get
                Return Me._patternEndDate
            End Get
            Set(ByVal value As DateTime)
                Me._patternEndDate = value
            End Set
        End Property


        ''' <summary>
        ''' The default of 8 hours in ticks means 08:00. The time window in IsOccursAt compares a
        ''' moment's TimeOfDay against this value inclusively.
        ''' </summary>
        <DataMember()>
        Public Property StartTimeValue() As Long
            Get
                Return Me._startTimeValue
            End Get
            Set(ByVal value As Long)
                Me._startTimeValue = value
            End Set
        End Property

        ''' <summary>
        ''' StartTime and EndTime carry no DataMember and are excluded from XML, so only the tick
        ''' values are serialized. Both views read and write the same fields.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        Public Property StartTime() As TimeSpan
            Get
                Return TimeSpan.FromTicks(Me.StartTimeValue)
            End Get
            Set(ByVal value As TimeSpan)
                Me.StartTimeValue = value.Ticks
            End Set
        End Property


        <DataMember()>
        Public Property EndTimeValue() As Long
            Get
                Return Me._endTimeValue
            End Get
            Set(ByVal value As Long)
                Me._endTimeValue = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnore()>
        Public Property EndTime() As TimeSpan
            Get
                Return TimeSpan.FromTicks(Me.EndTimeValue)
            End Get
            Set(ByVal value As TimeSpan)
                Me.EndTimeValue = value.Ticks
            End Set
        End Property

        <DataMember()>
        Public Property AllDayEvent() As Boolean
            Get
                Return Me._allDayEvent
            End Get
            Set(ByVal value As Boolean)
                Me._allDayEvent = value
            End Set
        End Property

        <DataMember()>
        Public Property RecurrenceType() As RecurrenceType
            Get
                Return Me._reccurenceType
            End Get
            Set(ByVal value As RecurrenceType)
                Me._reccurenceType = value
            End Set
        End Property

        <DataMember()>
        Public Property DailyRecurrenceMode() As DailyRecurrenceMode
            Get
                Return Me._dailyRecurrenceMode
            End Get
            Set(ByVal value As DailyRecurrenceMode)
                Me._dailyRecurrenceMode = value
            End Set
        End Property

        ''' <summary>
        ''' Returns True when the given moment falls inside the pattern. The date range and time
        ''' window are checked first, and only then the rule for the recurrence type.
        ''' </summary>
        Public Function IsOccursAt(ByVal time As DateTime) As Boolean
            ' Validate Pattern Start
            If time.Date < Me.PatternStartDate.Date Then
                ' The comparison uses dates only, so any time on the start day passes this step.
                Return False
            End If

            ' Validate Pattern End
            If (Not Me.NoEndDate) And (time.Date > Me.PatternEndDate.Date) Then
                ' A moment on the end date itself still passes, because only later dates are
                ' rejected.
                Return False
            End If

            ' Skip the time check for all-day events
            If Not Me.AllDayEvent Then
                ' Validate Time Range
                If (time.TimeOfDay < Me.StartTime) OrElse (time.TimeOfDay > Me.EndTime) Then
                    ' Both bounds are inclusive: with 08:00–17:00, a moment at 17:00:00 passes and
                    ' one at 17:00:01 fails. An EndTime earlier than StartTime rejects every timed
                    ' moment.
                    Return False
                End If
            End If

            Select Case (Me.RecurrenceType)
                Case RecurrenceType.Daily
                    Select Case (Me.DailyRecurrenceMode)
                        Case DailyRecurrenceMode.UseInterval
                            If (Me.PatternStartDate.Date = time.Date) Then
                                Return True
                            End If
                            ' Dates before the start were rejected above, so the day count is
                            ' never negative. With Interval 3, a date 6 days after the start gives
                            ' 6 Mod 3 = 0 and matches, while 7 days gives 1 and does not.
                            Return ((time.Date - Me.PatternStartDate.Date).TotalDays Mod Me.Interval) = 0

                        Case DailyRecurrenceMode.WeekDays
                            ' Monday through Friday match every week. No interval is applied in
                            ' this mode or the weekend one.
                            Return (time.DayOfWeek <> System.DayOfWeek.Sunday) And (time.DayOfWeek <> System.DayOfWeek.Saturday)

                        Case DailyRecurrenceMode.WeekendDays
                            Return (time.DayOfWeek = System.DayOfWeek.Sunday) Or (time.DayOfWeek = System.DayOfWeek.Saturday)
                    End Select

                Case RecurrenceType.Weekly
                    ' The moment's weekday flag must be set in the mask. With a Monday|Wednesday
                    ' mask, a Wednesday gives mask And Wednesday = Wednesday and passes, while a
                    ' Tuesday gives 0 and fails.
                    If ((GetDayOfWeek(time) And Me.DayOfWeek) <> GetDayOfWeek(time)) Then
                        Return False
                    End If
                    If (GetWeekStart(Me.PatternStartDate) = GetWeekStart(time)) Then
                        Return True
                    End If
                    ' Both week starts are Monday midnights, so their difference is a whole number
                    ' of weeks. With Interval 2, a week starting 14 days after the pattern's week
                    ' gives 2 Mod 2 = 0 and matches, while 21 days gives 1 and does not.
                    Return (((GetWeekStart(time) - GetWeekStart(Me.PatternStartDate)).TotalDays / 7) Mod Me.Interval) = 0

                Case RecurrenceType.Monthly
                    ' The day must equal DayOfMonth exactly, so a month shorter than DayOfMonth
                    ' has no occurrence.
                    If (time.Day <> Me.DayOfMonth) Then
                        Return False
                    End If
                    If (GetMonthStart(Me.PatternStartDate) = GetMonthStart(time)) Then
                        Return True
                    End If
                    ' Months are numbered from year 1 as (Year-1)*12+Month. With Interval 2, a
                    ' start in November and a moment in January of the next year differ by 2 and
                    ' match, while December differs by 1 and does not.
                    Return (((((time.Year - 1) * 12) + time.Month) - (((Me.PatternStartDate.Year - 1) * 12) + Me.PatternStartDate.Month)) Mod Me.Interval) = 0

                Case RecurrenceType.Yearly
                    If (time.Day <> Me.DayOfMonth) Then
                        Return False
                    End If
                    ' Yearly ignores Interval and matches each year on the chosen month and day.
                    Return (time.Month = CInt(Me.MonthOfYear))
            End Select

            ' Reached when RecurrenceType is none of the four handled values. It is also reached
            ' when the Daily case meets a DailyRecurrenceMode it does not list, because the inner
            ' Select ends without returning.
            Throw New NotSupportedException("Current ReccurenceType is not supported")
        End Function


        ''' <summary>
        ''' Each System.DayOfWeek value has its own case, so the result is one single schedule flag,
        ''' the form that IsOccursAt tests against the mask.
        ''' </summary>
        Public Shared Function GetDayOfWeek(ByVal dateTime As DateTime) As ScheduleDayOfWeek
            Select Case (dateTime.DayOfWeek)
                Case System.DayOfWeek.Monday
                    Return Core.Reccurrence.ScheduleDayOfWeek.Monday
                Case System.DayOfWeek.Tuesday
                    Return Core.Reccurrence.ScheduleDayOfWeek.Tuesday
                Case System.DayOfWeek.Wednesday
                    Return Core.Reccurrence.ScheduleDayOfWeek.Wednesday
                Case System.DayOfWeek.Thursday
                    Return Core.Reccurrence.ScheduleDayOfWeek.Thursday
                Case System.DayOfWeek.Friday
                    Return Core.Reccurrence.ScheduleDayOfWeek.Friday
                Case System.DayOfWeek.Saturday
                    Return Core.Reccurrence.ScheduleDayOfWeek.Saturday
                Case System.DayOfWeek.Sunday
                    Return Core.Reccurrence.ScheduleDayOfWeek.Sunday
            End Select
        End Function

        Public Shared Function GetWeekStart(ByVal dateTime As DateTime) As DateTime
            ' This moves back to Monday and drops the time. For example, a Wednesday (DayOfWeek 3)
            ' gets -2 days and a Sunday (DayOfWeek 0) gets -6 days.
            Return dateTime.AddDays(-((CInt(dateTime.DayOfWeek) + 6) Mod 7)).Date
        End Function


        Public Shared Function GetMonthStart(ByVal dateTime As DateTime) As DateTime
            ' Moves back Day-1 days and drops the time, so the 17th at 15:30 becomes the 1st at
            ' midnight. IsOccursAt compares two of these to detect the same month.
            Return dateTime.AddDays(-dateTime.Day + 1).Date
        End Function


        ''' <summary>
        ''' Collects up to occurences matching moments from start onward. Each loop pass tests one
        ''' day, and at most maxSearchRange days are examined. The list can therefore be shorter
        ''' than requested when the range runs out or the pattern ends.
        ''' </summary>
        Public Function GetOccurences(ByVal start As DateTime, ByVal occurences As Integer, Optional ByVal maxSearchRange As Integer = 1000) As System.Collections.Generic.List(Of DateTime)
            Dim list As New List(Of DateTime)()

            If (Me.PatternStartDate.Date > start.Date) Then
                ' This moves to the last second of the day before the pattern starts. IsOccursAt
                ' rejects that candidate, and the first AddDays step then lands on the pattern's
                ' start day.
                start = Me.PatternStartDate.Date.AddSeconds(-1)
            End If

            If (Me.AllDayEvent = False) Then
                If (start.TimeOfDay < Me.StartTime) Then
                    ' The first candidate keeps the caller's time of day when it is past
                    ' StartTime. For example, 10:00 with an 08:00–17:00 window is tested as 10:00
                    ' that day, while a time after 17:00 makes that first day fail.
                    start = start.Date + Me.StartTime
                End If
            End If

            While (maxSearchRange <> 0)
                ' With an end date set, the search stops as soon as the candidate's date passes
                ' it, even if days remain in the search range.
                If (Not Me.NoEndDate) And (start.Date > Me.PatternEndDate.Date) Then
                    Exit While
                End If

                If (Me.IsOccursAt(start)) Then
                    list.Add(start)
                End If

                ' The check runs after each test, so the loop stops as soon as the requested count
                ' is reached.
                If (list.Count = occurences) Then
                    Exit While
                End If

                start = start.AddDays(1)

                If Not Me.AllDayEvent Then
                    ' Every later timed candidate is tested at StartTime, and that time appears in
                    ' the returned values. All-day candidates keep whatever time of day the first
                    ' candidate had.
                    start = start.Date + Me.StartTime
                End If

                maxSearchRange -= 1
            End While

            Return list
        End Function

        ''' <summary>
        ''' Returns the localized "never" text for an empty list. Otherwise it returns the dates as
        ''' yyyy-MM-dd joined by "; ", followed by the time range for timed events.
        ''' </summary>
        Public Function GetOccurenncesDescriptions(ByVal dates As List(Of DateTime)) As Object
            Dim sDescription As String = String.Empty
            If (dates.Count = 0) Then
                Return My.Resources.Recurrence_Never
            End If

            For Each date1 As DateTime In dates
                sDescription = sDescription & date1.ToString("yyyy-MM-dd") & "; "
            Next
            ' This removes the two-character "; " left after the last date, so two dates give "d1;
            ' d2".
            sDescription = sDescription.Substring(0, sDescription.Length - 2)
            If Me.AllDayEvent = False Then
                sDescription = sDescription & " " & String.Format(My.Resources.Recurrence_Time, Me.StartTime, Me.EndTime)
            End If

            Return sDescription
        End Function


        ''' <summary>
        ''' Only Daily and Monthly patterns are reset, to an interval of 1 and, for Daily, to
        ''' interval mode. Weekly and Yearly settings are left as they are.
        ''' </summary>
        Public Sub SetDefaultValues()
            Select Case Me.RecurrenceType
                Case RecurrenceType.Daily
                    Me.Interval = 1
                    Me.DailyRecurrenceMode = DailyRecurrenceMode.UseInterval

                Case RecurrenceType.Monthly
                    Me.Interval = 1

                Case Else
            End Select
        End Sub


        Public ReadOnly Property Description() As String
            Get
                Dim sDescription As String = String.Empty
                ' Each branch adds the text for one type. A RecurrenceType not listed adds
                ' nothing, so the result then starts with the space before the effective date.
                Select Case Me.RecurrenceType
                    Case RecurrenceType.Daily
                        Select Case Me.DailyRecurrenceMode
                            Case DailyRecurrenceMode.UseInterval
                                sDescription = sDescription & String.Format(My.Resources.Recurrence_DailyUseInterval, Me.Interval)

                            Case DailyRecurrenceMode.WeekDays
                                sDescription = sDescription & String.Format(My.Resources.Recurrence_DailyWeekDay)

                            Case DailyRecurrenceMode.WeekendDays
                                sDescription = sDescription & String.Format(My.Resources.Recurrence_DailyWeekendDay)

                            Case Else
                        End Select

                    Case RecurrenceType.Weekly
                        sDescription = sDescription & String.Format(My.Resources.Recurrence_Weekly, Me.Interval, String.Join(", ", GetWeekDaysStrings(Me.DayOfWeek).ToArray()))

                    Case RecurrenceType.Monthly
                        sDescription = sDescription & String.Format(My.Resources.Recurrence_Monthly, Me.DayOfMonth, Me.Interval)

                    Case RecurrenceType.Yearly
                        sDescription = sDescription & String.Format(My.Resources.Recurrence_Yearly, Recurrence.GetMonthName(CInt(Me.MonthOfYear)), Me.DayOfMonth)

                    Case Else
                End Select
                ' The effective date is always appended. The end date and the time range follow
                ' only when NoEndDate is False and AllDayEvent is False respectively.
                sDescription = sDescription & " " & String.Format(My.Resources.Recurrence_Effective, Me.PatternStartDate.ToString("yyyy-MM-dd"))
                If Not Me.NoEndDate Then
                    sDescription = sDescription & " " & String.Format(My.Resources.Recurrence_Until, Me.PatternEndDate.ToString("yyyy-MM-dd"))
                End If
                If Me.AllDayEvent = False Then
                    sDescription = sDescription & " " & String.Format(My.Resources.Recurrence_Time, Me.StartTime, Me.EndTime)
                End If
                Return sDescription
            End Get
        End Property

        ''' <summary>
        ''' Names are added in fixed order from Monday to Sunday, whatever order the flags were
        ''' combined in. An empty mask gives an empty list.
        ''' </summary>
        Public Shared Function GetWeekDaysStrings(ByVal daysOfWeek As ScheduleDayOfWeek) As System.Collections.Generic.List(Of String)
            Dim weekDaysStrings As New List(Of String)()

            If (daysOfWeek And ScheduleDayOfWeek.Monday) = ScheduleDayOfWeek.Monday Then
                weekDaysStrings.Add(My.Resources.Day_Monday)
            End If
            If (daysOfWeek And ScheduleDayOfWeek.Tuesday) = ScheduleDayOfWeek.Tuesday Then
                weekDaysStrings.Add(My.Resources.Day_Tuesday)
            End If
            If (daysOfWeek And ScheduleDayOfWeek.Wednesday) = ScheduleDayOfWeek.Wednesday Then
                weekDaysStrings.Add(My.Resources.Day_Wednesday)
            End If
            If (daysOfWeek And ScheduleDayOfWeek.Thursday) = ScheduleDayOfWeek.Thursday Then
                weekDaysStrings.Add(My.Resources.Day_Thursday)
            End If
            If (daysOfWeek And ScheduleDayOfWeek.Friday) = ScheduleDayOfWeek.Friday Then
                weekDaysStrings.Add(My.Resources.Day_Friday)
            End If
            If (daysOfWeek And ScheduleDayOfWeek.Saturday) = ScheduleDayOfWeek.Saturday Then
                weekDaysStrings.Add(My.Resources.Day_Saturday)
            End If
            If (daysOfWeek And ScheduleDayOfWeek.Sunday) = ScheduleDayOfWeek.Sunday Then
                weekDaysStrings.Add(My.Resources.Day_Sunday)
            End If

            Return weekDaysStrings
        End Function


        ''' <summary>
        ''' Maps 1 to 12 to localized month names. Any other number gives the literal "unknown".
        ''' </summary>
        Public Shared Function GetMonthName(ByVal month As Integer) As String
            Select Case (month)
                Case 1
                    Return My.Resources.Month_January

                Case 2
                    Return My.Resources.Month_February

                Case 3
                    Return My.Resources.Month_March

                Case 4
                    Return My.Resources.Month_April

                Case 5
                    Return My.Resources.Month_May

                Case 6
                    Return My.Resources.Month_June

                Case 7
                    Return My.Resources.Month_July

                Case 8
                    Return My.Resources.Month_August

                Case 9
                    Return My.Resources.Month_September

                Case 10
                    Return My.Resources.Month_October

                Case 11
                    Return My.Resources.Month_November

                Case 12
                    Return My.Resources.Month_December

                Case Else
                    Return "unknown"
            End Select
        End Function

    End Class
End Namespace
