Namespace Scheduling
    Friend Enum ScheduleKind
        Daily
        Weekly
        Monthly
    End Enum

    ''' <summary>
    ''' Which occurrence of a weekday in its month. RecurrenceSchedule casts its count straight to
    ''' this type, so the values are fixed.
    ''' </summary>
    Friend Enum WeekPosition
        First = 0
        Second = 1
        Third = 2
        Fourth = 3
        Fifth = 4
        FourthAndLast = 5
        FifthAndLast = 6
        Last = 7
    End Enum
End Namespace
