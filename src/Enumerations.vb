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

''' <summary>
''' The record kinds that have their own fields in the schema; GetACTEntityType maps them to ACT!'s
''' RecordType.
''' </summary>
Public Enum EntityType
    Contact
    Company
    Group
    Opportunity
End Enum

''' <summary>
''' The project's own classification of a field's data (not ACT!'s FieldDataType).
''' </summary>
Public Enum FieldType
    Character
    Number
    [Decimal]
    [Date]
    DateTime
    YesNo
End Enum
