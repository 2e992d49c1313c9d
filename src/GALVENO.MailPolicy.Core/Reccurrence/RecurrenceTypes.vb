Namespace Reccurrence

    ''' <summary>
    ''' Represents the recurrence type.
    ''' </summary>
    <Serializable()> _
    Public Enum RecurrenceType

        ''' <summary>
        ''' Daily.
        ''' </summary>
        Daily = 1

        ''' <summary>
        ''' Weekly.
        ''' </summary>
        Weekly = 2

        ''' <summary>
        ''' Monthly.
        ''' </summary>
        Monthly = 3

        ''' <summary>
        ''' Monthly nth (same occurrence in month).
        ''' </summary>
        MontNth = 4

        ''' <summary>
        ''' Yearly.
        ''' </summary>
        Yearly = 5

        ''' <summary>
        ''' Yearly nth (same occurrence in month).
        ''' </summary>
        YearNth = 6

        ''' <summary>
        ''' No recurrence.
        ''' </summary>
        NoRecurrence = -1
    End Enum

    ''' <summary>
    ''' Represents days to recur.
    ''' </summary>
    <Serializable()> _
    <Flags()> _
    Public Enum ScheduleDayOfWeek

        ''' <summary>
        ''' Sunday day.
        ''' </summary>
        Sunday = 2 ^ 0

        ''' <summary>
        ''' Monday day.
        ''' </summary>
        Monday = 2 ^ 1

        ''' <summary>
        ''' Tuesday day.
        ''' </summary>
        Tuesday = 2 ^ 2

        ''' <summary>
        ''' Wednesday day.
        ''' </summary>
        Wednesday = 2 ^ 3

        ''' <summary>
        ''' Thursday day.
        ''' </summary>
        Thursday = 2 ^ 4

        ''' <summary>
        ''' Friday day.
        ''' </summary>
        Friday = 2 ^ 5

        ''' <summary>
        ''' Saturday day.
        ''' </summary>
        Saturday = 2 ^ 6

    End Enum

    ''' <summary>
    ''' Represents month of the year.
    ''' </summary>
    <Serializable()> _
    Public Enum Month

        ''' <summary>
        ''' January month.
        ''' </summary>
        January = 1

        ''' <summary>
        ''' February month.
        ''' </summary>
        February = 2

        ''' <summary>
        ''' March month.
        ''' </summary>
        March = 3

        ''' <summary>
        ''' April month.
        ''' </summary>
        April = 4

        ''' <summary>
        ''' May month.
        ''' </summary>
        May = 5

        ''' <summary>
        ''' June month.
        ''' </summary>
        June = 6

        ''' <summary>
        ''' July month.
        ''' </summary>
        July = 7

        ''' <summary>
        ''' August month.
        ''' </summary>
        August = 8

        ''' <summary>
        ''' September month.
        ''' </summary>
        September = 9

        ''' <summary>
        ''' October month.
        ''' </summary>
        October = 10

        ''' <summary>
        ''' November month.
        ''' </summary>
        November = 11

        ''' <summary>
        ''' December month.
        ''' </summary>
        December = 12

        ''' <summary>
        ''' No month.
        ''' </summary>
        None = -1

    End Enum

    ''' <summary>
    ''' Represents occurrence in month when component is relatively scheduled.
    ''' </summary>
    <Serializable()> _
    Public Enum OccurrenceInMonth

        ''' <summary>
        ''' First occurrence in month.
        ''' </summary>
        First = 1
        ''' <summary>
        ''' Second occurrence in month.
        ''' </summary>
        Second = 2

        ''' <summary>
        ''' Third occurrence in month.
        ''' </summary>
        Third = 3

        ''' <summary>
        ''' Fourth occurrence in month.
        ''' </summary>
        Fourth = 4

        ''' <summary>
        ''' Last occurrence in month.
        ''' </summary>
        Last = 5

        ''' <summary>
        ''' No occurrence in month (specific date in month).
        ''' </summary>
        None = -1
    End Enum

    ''' <summary>
    ''' Represents the daily recurrence mode.
    ''' </summary>
    <Serializable()> _
    Public Enum DailyRecurrenceMode

        ''' <summary>
        ''' Use interval.
        ''' </summary>
        UseInterval = 0

        ''' <summary>
        ''' Every weekdays.
        ''' </summary>
        WeekDays = 1

        ''' <summary>
        ''' Every weekend.
        ''' </summary>
        WeekendDays = 2
    End Enum
End Namespace
