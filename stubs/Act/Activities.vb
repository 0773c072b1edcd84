' Stand-in for ACT!'s activities (the ACT! SDK cannot be had here): scheduled activities kept in the
' in-memory database, their templates, types, priorities, field descriptors and date-span lists.
Option Strict Off
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities
Imports Act.[Shared].Collections

Namespace Act.Framework.Activities

    ''' <summary>The built-in activity types (names in the data file: Call, Meeting, To-Do).</summary>
    Public Enum StandardActivityType
        [Call] = 0
        Meeting = 1
        ToDo = 2
    End Enum

    ''' <summary>Activity fields by number (the fields of the data file's Activity section).</summary>
    Public Enum ActivityField
        ActivityType = 1
        Regarding = 2
        Details = 3
        Location = 4
        Priority = 5
        EndTime = 6
        IsTimeless = 7
        IsAlarmed = 8
        LeadMinutes = 9
        IsPrivate = 10
        ''' <summary>0 = open, 1 = cleared.</summary>
        IsCleared = 40
        StartTime = 46
    End Enum

    ''' <summary>Which instances of a recurring activity a list gets. Activities are not expanded into
    ''' instances here, so both give every activity once.</summary>
    Public Enum FirstInstanceRestriction
        AllInstances = 0
        FirstInstanceOnly = 1
    End Enum

    ''' <summary>An activity type of the database (one shared instance per name).</summary>
    Public Class ActivityType
        Public ReadOnly Property Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>An activity priority of the database (one shared instance per name).</summary>
    Public Class ActivityPriority
        Public ReadOnly Property Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>A recurrence; kept on the activity as given.</summary>
    Public Class ActivityRecurSpec
    End Class

    ''' <summary>A saved activity. Its values are kept by column like every record; contacts, companies and
    ''' groups are kept in ActivityContacts, CompanyLinks and GroupLinks.</summary>
    Public Class Activity
        Inherits MutableEntity

        Public ReadOnly Property ActivityContacts As New List(Of Contacts.Contact)
        Friend ReadOnly CompanyLinks As New List(Of Global.Act.Framework.Companies.Company)
        Friend ReadOnly GroupLinks As New List(Of Global.Act.Framework.Groups.Group)

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Activity")
            Values("ISCLEARED") = False
        End Sub

        Friend Function V(column As String) As Object
            Dim value As Object = Nothing
            Values.TryGetValue(column, value)
            Return value
        End Function

        Public ReadOnly Property ActivityId As Guid
            Get
                Return ID
            End Get
        End Property

        Public Property OccurTime As DateTime
            Get
                Return CDate(V("STARTTIME"))
            End Get
            Set(value As DateTime)
                Values("STARTTIME") = value
            End Set
        End Property

        Public Property OccurEndTime As DateTime
            Get
                Return CDate(V("ENDTIME"))
            End Get
            Set(value As DateTime)
                Values("ENDTIME") = value
            End Set
        End Property

        ''' <summary>"None" for a timeless activity, else the start time of day.</summary>
        Public ReadOnly Property ListDisplayOccurTime As String
            Get
                Return If(IsTimeless, "None", OccurTime.ToLongTimeString())
            End Get
        End Property

        Public ReadOnly Property ListDisplayOccurEndTime As String
            Get
                Return If(IsTimeless, "None", OccurEndTime.ToLongTimeString())
            End Get
        End Property

        Public Property Regarding As String
            Get
                Return CStr(V("REGARDING"))
            End Get
            Set(value As String)
                Values("REGARDING") = value
            End Set
        End Property

        Public Property Details As String
            Get
                Return CStr(V("DETAILS"))
            End Get
            Set(value As String)
                Values("DETAILS") = value
            End Set
        End Property

        Public Property Location As String
            Get
                Return CStr(V("LOCATION"))
            End Get
            Set(value As String)
                Values("LOCATION") = value
            End Set
        End Property

        Public Property Type As ActivityType
            Get
                Return TryCast(V("TYPE"), ActivityType)
            End Get
            Set(value As ActivityType)
                Values("TYPE") = value
            End Set
        End Property

        Public Property Priority As ActivityPriority
            Get
                Return TryCast(V("PRIORITY"), ActivityPriority)
            End Get
            Set(value As ActivityPriority)
                Values("PRIORITY") = value
            End Set
        End Property

        Public Property IsTimeless As Boolean
            Get
                Return CBool(V("ISTIMELESS"))
            End Get
            Set(value As Boolean)
                Values("ISTIMELESS") = value
            End Set
        End Property

        Public Property IsAlarmed As Boolean
            Get
                Return CBool(V("ISALARMED"))
            End Get
            Set(value As Boolean)
                Values("ISALARMED") = value
            End Set
        End Property

        Public Property IsPrivate As Boolean
            Get
                Return CBool(V("ISPRIVATE"))
            End Get
            Set(value As Boolean)
                Values("ISPRIVATE") = value
            End Set
        End Property

        Public Property LeadMinutes As Integer
            Get
                Return CInt(V("LEADMINUTES"))
            End Get
            Set(value As Integer)
                Values("LEADMINUTES") = value
            End Set
        End Property

        Public Property RecurSpec As ActivityRecurSpec
            Get
                Return TryCast(V("RECURSPEC"), ActivityRecurSpec)
            End Get
            Set(value As ActivityRecurSpec)
                Values("RECURSPEC") = value
            End Set
        End Property

        Public Property Attachment As SupplementalFiles.Attachment
            Get
                Return TryCast(V("ATTACHMENT"), SupplementalFiles.Attachment)
            End Get
            Set(value As SupplementalFiles.Attachment)
                Values("ATTACHMENT") = value
            End Set
        End Property

        Public Property Organizer As CalendarDelegates.CalendarDelegateGrantor
            Get
                Return TryCast(V("ORGANIZER"), CalendarDelegates.CalendarDelegateGrantor)
            End Get
            Set(value As CalendarDelegates.CalendarDelegateGrantor)
                Values("ORGANIZER") = value
            End Set
        End Property

        ''' <summary>The creating user (record manager), set by SetCreateUserID.</summary>
        Friend ReadOnly Property CreateUserID As Guid
            Get
                Return If(V("CREATEUSERID"), Guid.Empty)
            End Get
        End Property

        ''' <summary>The user whose calendar it is on: the 4th argument of CreateActivity(type, start, end, id).</summary>
        Friend ReadOnly Property ScheduledForID As Guid
            Get
                Return If(V("SCHEDULEDFORID"), Guid.Empty)
            End Get
        End Property
    End Class

    ''' <summary>A new activity. Update saves it as an Activity with the same ActivityId (again on a later
    ''' Update); until then nothing is in the database.</summary>
    Public Class ActivityTemplate
        Inherits Activity

        ''' <summary>The activity this template was saved as (Nothing before the first Update).</summary>
        Friend Saved As Activity

        Friend Sub New(store As ActStore)
            MyBase.New(store)
        End Sub

        Public Property StartTime As DateTime
            Get
                Return OccurTime
            End Get
            Set(value As DateTime)
                OccurTime = value
            End Set
        End Property

        Public Property EndTime As DateTime
            Get
                Return OccurEndTime
            End Get
            Set(value As DateTime)
                OccurEndTime = value
            End Set
        End Property

        Public Sub SetCreateUserID(userId As Guid)
            Values("CREATEUSERID") = userId
        End Sub

        ''' <summary>Links the companies (Nothing links none).</summary>
        Public Sub SetCompanies(companies As Global.Act.Framework.Companies.CompanyList)
            CompanyLinks.Clear()
            If companies IsNot Nothing Then CompanyLinks.AddRange(companies.Cast(Of Global.Act.Framework.Companies.Company)())
        End Sub

        ''' <summary>Links the groups (Nothing links none).</summary>
        Public Sub SetGroups(groups As Global.Act.Framework.Groups.GroupList)
            GroupLinks.Clear()
            If groups IsNot Nothing Then GroupLinks.AddRange(groups.Cast(Of Global.Act.Framework.Groups.Group)())
        End Sub

        Public Overrides Sub Update()
            If Saved Is Nothing Then Saved = New Activity(Store) With {.ID = ID}
            For Each kv In Values
                Saved.Values(kv.Key) = kv.Value
            Next
            Saved.ActivityContacts.Clear() : Saved.ActivityContacts.AddRange(ActivityContacts)
            Saved.CompanyLinks.Clear() : Saved.CompanyLinks.AddRange(CompanyLinks)
            Saved.GroupLinks.Clear() : Saved.GroupLinks.AddRange(GroupLinks)
            Saved.Update()
        End Sub
    End Class

    ''' <summary>A field of activities. New(ActivityField) gives the field of that number.</summary>
    Public Class ActivityFieldDescriptor
        Inherits EntityFieldDescriptor

        Private Shared ReadOnly Known As (Field As ActivityField, Display As String, Column As String, Type As FieldDataType)() = {
            (ActivityField.ActivityType, "Activity Type", "TYPE", FieldDataType.Character),
            (ActivityField.Regarding, "Regarding", "REGARDING", FieldDataType.Character),
            (ActivityField.Details, "Details", "DETAILS", FieldDataType.Memo),
            (ActivityField.Location, "Location", "LOCATION", FieldDataType.Character),
            (ActivityField.Priority, "Priority", "PRIORITY", FieldDataType.Character),
            (ActivityField.StartTime, "Start Time", "STARTTIME", FieldDataType.DateTime),
            (ActivityField.EndTime, "End Time", "ENDTIME", FieldDataType.DateTime),
            (ActivityField.IsTimeless, "Timeless", "ISTIMELESS", FieldDataType.YesNo),
            (ActivityField.IsAlarmed, "Alarm", "ISALARMED", FieldDataType.YesNo),
            (ActivityField.LeadMinutes, "Lead Minutes", "LEADMINUTES", FieldDataType.Number),
            (ActivityField.IsPrivate, "Private", "ISPRIVATE", FieldDataType.YesNo),
            (ActivityField.IsCleared, "Cleared", "ISCLEARED", FieldDataType.YesNo)}

        Friend Sub New()
        End Sub

        Public Sub New(field As ActivityField)
            Kind = "Activity"
            TableName = "TBL_ACTIVITY"
            ColumnName = field.ToString().ToUpperInvariant()
            For Each k In Known
                If k.Field = field Then DisplayName = k.Display : ColumnName = k.Column : ACTFieldType = k.Type
            Next
        End Sub

        ''' <summary>The value; an activity type or priority is given by its name.</summary>
        Public Overrides Function GetValue(record As Object) As Object
            Dim value = MyBase.GetValue(record)
            If TypeOf value Is ActivityType OrElse TypeOf value Is ActivityPriority Then Return value.ToString()
            Return value
        End Function
    End Class

    ''' <summary>Keeps the activities whose field value is one of the given values (a single value or an array).</summary>
    Public Class ActivityInFilterCriteria
        Private ReadOnly Field As ActivityFieldDescriptor
        Private ReadOnly Accepted As Object()

        Public Sub New(field As ActivityFieldDescriptor, values As Object)
            Me.Field = field
            Accepted = If(TypeOf values Is Array AndAlso Not TypeOf values Is String, DirectCast(values, Array).Cast(Of Object)().ToArray(), {values})
        End Sub

        Friend Function Matches(activity As Activity) As Boolean
            Dim value = Normal(Field.GetValue(activity))
            Return Accepted.Any(Function(a) Object.Equals(Normal(a), value))
        End Function

        ''' <summary>Yes/no as 1/0, numbers as Decimal, types and priorities and text as upper-case text.</summary>
        Private Shared Function Normal(v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
            If ValueComparer.IsNumber(v) Then Return CDec(v)
            If TypeOf v Is Date OrElse TypeOf v Is Guid Then Return v
            Return v.ToString().ToUpperInvariant()
        End Function
    End Class

    ''' <summary>Orders an activity list by one activity field.</summary>
    Public Class ActivitySortCriteria
        Inherits SortCriteria
        Public Sub New(field As ActivityFieldDescriptor, direction As ListSortDirection)
            MyBase.New(field, direction)
        End Sub
    End Class

    ''' <summary>A list of activities (Nothing entries are left out), sorted by the field when one is given.</summary>
    Public Class ActivityList
        Inherits ReadOnlyCollection(Of Activity)

        Public Sub New(activities As Activity(), field As ActivityFieldDescriptor, direction As ListSortDirection)
            MyBase.New(SortCriteria.Order(If(activities, New Activity() {}).Where(Function(a) a IsNot Nothing), {New SortCriteria(field, direction)}))
        End Sub

        Friend Sub New(items As IEnumerable(Of Activity))
            MyBase.New(items.ToList())
        End Sub
    End Class

    ''' <summary>ACTFM.Activities: creates activities and lists them.</summary>
    Public Class ActivityManager
        Private ReadOnly Framework As ActFramework
        Private ReadOnly Types As New Dictionary(Of String, ActivityType)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Priorities As New Dictionary(Of String, ActivityPriority)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>A blank template; its priority is the first one of the database.</summary>
        Public Function CreateActivity() As ActivityTemplate
            Dim t As New ActivityTemplate(Framework.Store)
            t.Priority = GetActivityPriority(Framework.Store.ListOf("Priorities").FirstOrDefault())
            Return t
        End Function

        ''' <summary>A template of a type and time span on the calendar of the given user id (or delegate key).</summary>
        Public Function CreateActivity(type As ActivityType, startTime As DateTime, endTime As DateTime, scheduledForId As Guid) As ActivityTemplate
            Dim t = CreateActivity()
            t.Type = type
            t.OccurTime = startTime
            t.OccurEndTime = endTime
            t.Values("SCHEDULEDFORID") = scheduledForId
            Return t
        End Function

        ''' <summary>The activity type of this name (Nothing when the database has none).</summary>
        Public Function GetActivityType(name As String) As ActivityType
            Return Named(Types, "ActivityTypes", name, Function(n) New ActivityType(n))
        End Function

        Public Function GetActivityType(type As StandardActivityType) As ActivityType
            Return GetActivityType(If(type = StandardActivityType.ToDo, "To-Do", type.ToString()))
        End Function

        ''' <summary>The priority of this name (Nothing when the database has none).</summary>
        Public Function GetActivityPriority(name As String) As ActivityPriority
            Return Named(Priorities, "Priorities", name, Function(n) New ActivityPriority(n))
        End Function

        ''' <summary>The contact's activities by start time (activities are single instances here).</summary>
        Public Function GetActivitiesForContact(contact As Contacts.Contact, restriction As FirstInstanceRestriction) As ActivityList
            Dim hits = All().Where(Function(a) a.ActivityContacts.Any(Function(c) c Is contact OrElse c.ID = contact.ID))
            Return New ActivityList(SortCriteria.Order(hits, {New SortCriteria(New ActivityFieldDescriptor(ActivityField.StartTime), ListSortDirection.Ascending)}))
        End Function

        ''' <summary>The activities whose span overlaps startTime..endTime and that pass every filter, sorted.</summary>
        Public Function GetActivityList(sort As ActivitySortCriteria, filters As ActivityInFilterCriteria(), startTime As DateTime, endTime As DateTime) As ActivityList
            Dim hits = All().Where(Function(a) a.OccurTime <= endTime AndAlso If(a.OccurEndTime > a.OccurTime, a.OccurEndTime, a.OccurTime) >= startTime _
                AndAlso (filters Is Nothing OrElse filters.All(Function(f) f Is Nothing OrElse f.Matches(a))))
            Return New ActivityList(SortCriteria.Order(hits, {sort}))
        End Function

        Public Function GetFieldDescriptors() As ActivityFieldDescriptor()
            Return Framework.Store.FieldsOf("Activity").OfType(Of ActivityFieldDescriptor)().ToArray()
        End Function

        ''' <summary>The field by "TABLE.COLUMN", column or display name; throws when unknown.</summary>
        Public Function GetFieldDescriptor(name As String) As ActivityFieldDescriptor
            Dim found = TryCast(Framework.Store.FindField("Activity", name), ActivityFieldDescriptor)
            If found Is Nothing Then Throw New ArgumentException("Unknown field '" & name & "'.")
            Return found
        End Function

        Private Function All() As IEnumerable(Of Activity)
            Return Framework.Store.RecordsOf("Activity").Cast(Of Activity)()
        End Function

        ''' <summary>The shared instance for a name of a data-file list, or Nothing when the list lacks it.</summary>
        Private Function Named(Of T)(cache As Dictionary(Of String, T), list As String, name As String, make As Func(Of String, T)) As T
            If name Is Nothing Then Return Nothing
            Dim known = Framework.Store.ListOf(list).FirstOrDefault(Function(n) String.Equals(n, name.Trim(), StringComparison.OrdinalIgnoreCase))
            If known Is Nothing Then Return Nothing
            If Not cache.ContainsKey(known) Then cache(known) = make(known)
            Return cache(known)
        End Function
    End Class

End Namespace
