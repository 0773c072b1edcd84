Friend Enum ScheduleType
    Daily
    Weekly
    Monthly
End Enum

Friend Enum WhichDays
    First
    Second
    Third
    Fourth
    Fifth
    ''' <summary>
    ''' Explicit values keep Fifth 4, LastFourth 5, LastFifth 6, Last 7.
    ''' </summary>
    Last = 7
    LastFourth = 5
    LastFifth = 6
End Enum
