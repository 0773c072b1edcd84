' Stand-in for ACT!'s notes and histories (the ACT! SDK cannot be had here): their records, types,
' lists, field descriptors and managers.
Option Strict Off
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports Act.Framework.Companies
Imports Act.Framework.ComponentModel
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.MutableEntities
Imports Act.Framework.Opportunities
Imports Act.Framework.SupplementalFiles

Namespace Act.Framework.Notes

    Public Enum SystemNoteType
        ''' <summary>The ordinary note type ("Note").</summary>
        Normal = 100
    End Enum

    Public Class NoteType
        Public ReadOnly Property Name As String

        Public Sub New(systemType As SystemNoteType)
            Name = If(systemType = SystemNoteType.Normal, "Note", systemType.ToString())
        End Sub

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A note. Its links are kept in the list properties; the attachment in Attachment.</summary>
    Public Class Note
        Inherits MutableEntity

        Friend ReadOnly Type As NoteType
        Friend Attachment As Attachment

        Friend Sub New(store As ActStore, type As NoteType, text As String, noteDate As DateTime, isPrivate As Boolean, contacts As ContactList, attachment As Attachment)
            MyBase.New(store, "Note")
            Me.Type = type
            Me.Attachment = attachment
            ContactList = contacts
            Values("NOTETEXT") = text
            Values("NOTEDATE") = noteDate
            Values("ISPRIVATE") = isPrivate
            Values("NOTETYPE") = type?.Name
            Values("ATTACHMENT") = attachment?.DisplayName
        End Sub

        Public Property ContactList As ContactList
        Public Property CompanyList As CompanyList
        Public Property GroupList As GroupList
        Public Property OpportunityList As OpportunityList

        Public Property CreateUserID As Guid
            Get
                Return CType(Me.Value("CREATEUSERID"), Guid)
            End Get
            Set(value As Guid)
                Values("CREATEUSERID") = value
            End Set
        End Property

        Public Property ManageUserID As Guid
            Get
                Return CType(Me.Value("MANAGEUSERID"), Guid)
            End Get
            Set(value As Guid)
                Me.AssignManager(value)
            End Set
        End Property
    End Class

    Public Class NoteFieldDescriptor
        Inherits EntityFieldDescriptor

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>ACTFM.Notes. The notes it creates are saved by Update (the 11-argument form saves at once).</summary>
    Public Class NoteManager
        Inherits MutableEntityManager

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Note")
        End Sub

        Public Function CreateNote(type As NoteType, text As String, noteDate As DateTime, isPrivate As Boolean, contact As Contact) As Note
            Return New Note(Store, type, text, noteDate, isPrivate, New ContactList({contact}), Nothing)
        End Function

        Public Function CreateNote(type As NoteType, text As String, noteDate As DateTime, isPrivate As Boolean, contacts As ContactList) As Note
            Return New Note(Store, type, text, noteDate, isPrivate, contacts, Nothing)
        End Function

        Public Function CreateNote(type As NoteType, text As String, noteDate As DateTime, isPrivate As Boolean, contacts As ContactList, attachment As Attachment) As Note
            Return New Note(Store, type, text, noteDate, isPrivate, contacts, attachment)
        End Function

        Public Function CreateNote(type As NoteType, text As String, noteDate As DateTime, isPrivate As Boolean, contacts As ContactList, groups As GroupList, companies As CompanyList, opportunities As OpportunityList, attachment As Attachment, createUserId As Guid, manageUserId As Guid) As Note
            Dim note As New Note(Store, type, text, noteDate, isPrivate, contacts, attachment)
            note.GroupList = groups
            note.CompanyList = companies
            note.OpportunityList = opportunities
            note.CreateUserID = createUserId
            note.ManageUserID = manageUserId
            note.Update()
            Return note
        End Function

        ''' <summary>The note types of the database (its NoteTypes list).</summary>
        Public Function GetNoteTypes() As NoteType()
            Return Store.ListOf("NoteTypes").Select(Function(n) New NoteType(n)).ToArray()
        End Function

        Public Function GetFieldDescriptors() As NoteFieldDescriptor()
            Return Store.FieldsOf(Kind).OfType(Of NoteFieldDescriptor)().ToArray()
        End Function
    End Class

End Namespace

Namespace Act.Framework.Histories

    ''' <summary>A history type of the database (one shared instance per name).</summary>
    Public Class HistoryType
        Friend ReadOnly Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A history. Its contacts are in ContactLinks, its file in Attachment.</summary>
    Public Class History
        Inherits MutableEntity

        Friend ReadOnly ContactLinks As ContactList
        Friend ReadOnly ActivityId As Guid
        Friend ReadOnly Attachment As Attachment

        Friend Sub New(store As ActStore, contacts As ContactList, activityId As Guid, type As HistoryType, isPrivate As Boolean, startTime As DateTime, endTime As DateTime, regarding As String, details As String, attachment As Attachment)
            MyBase.New(store, "History")
            ContactLinks = If(contacts, New ContactList(Nothing))
            Me.ActivityId = activityId
            Me.HistoryType = type
            Me.Attachment = attachment
            Me.IsPrivate = isPrivate
            Values("HISTORYTYPE") = type?.Name
            Values("STARTTIME") = startTime
            Values("ENDTIME") = endTime
            Values("DURATION") = CInt((endTime - startTime).TotalMinutes)
            Values("REGARDING") = regarding
            Values("DETAILS") = details
            Values("ATTACHMENT") = attachment?.DisplayName
        End Sub

        Public ReadOnly Property HistoryType As HistoryType
        Public Property CompanyList As CompanyList
        Public Property GroupList As GroupList

        Public Property IsPrivate As Boolean
            Get
                Return CBool(Me.Value("ISPRIVATE"))
            End Get
            Set(value As Boolean)
                Values("ISPRIVATE") = value
            End Set
        End Property

        Public ReadOnly Property StartTime As DateTime
            Get
                Return CDate(Me.Value("STARTTIME"))
            End Get
        End Property

        Public ReadOnly Property EndTime As DateTime
            Get
                Return CDate(Me.Value("ENDTIME"))
            End Get
        End Property

        Public Property ManageUserID As Guid
            Get
                Return CType(Me.Value("MANAGEUSERID"), Guid)
            End Get
            Set(value As Guid)
                Me.AssignManager(value)
            End Set
        End Property
    End Class

    Public Class HistoryList
        Inherits ReadOnlyCollection(Of History)

        Friend Sub New(items As IEnumerable(Of History))
            MyBase.New(If(items, Enumerable.Empty(Of History)()).ToList())
        End Sub
    End Class

    Public Class HistoryFieldDescriptor
        Inherits EntityFieldDescriptor

        Friend Sub New()
        End Sub

        ''' <summary>The index-th history field of the database last logged on to (blank when it has none).</summary>
        Public Sub New(index As Integer)
            Dim fields = ActFramework.LoggedOnStore?.FieldsOf("History")
            If fields Is Nothing OrElse index < 0 OrElse index >= fields.Count Then Return
            Dim f = fields(index)
            DisplayName = f.DisplayName
            ColumnName = f.ColumnName
            TableName = f.TableName
            ACTFieldType = f.ACTFieldType
            Length = f.Length
            IsReadOnly = f.IsReadOnly
            Kind = f.Kind
        End Sub
    End Class

    Public Class HistorySortCriteria
        Friend ReadOnly Field As HistoryFieldDescriptor
        Friend ReadOnly Direction As ListSortDirection

        Public Sub New(field As HistoryFieldDescriptor, direction As ListSortDirection)
            Me.Field = field
            Me.Direction = direction
        End Sub
    End Class

    ''' <summary>ACTFM.Histories. The histories it creates are saved by Update.</summary>
    Public Class HistoryManager
        Inherits MutableEntityManager

        Private ReadOnly Types As New Dictionary(Of String, HistoryType)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(store As ActStore)
            MyBase.New(store, "History")
        End Sub

        Public Function CreateHistory(contact As Contact, activityId As Guid, type As HistoryType, isPrivate As Boolean, startTime As DateTime, endTime As DateTime, regarding As String, details As String) As History
            Return CreateHistory(contact, activityId, type, isPrivate, startTime, endTime, regarding, details, Nothing)
        End Function

        Public Function CreateHistory(contact As Contact, activityId As Guid, type As HistoryType, isPrivate As Boolean, startTime As DateTime, endTime As DateTime, regarding As String, details As String, attachment As Attachment) As History
            Return New History(Store, New ContactList({contact}), activityId, type, isPrivate, startTime, endTime, regarding, details, attachment)
        End Function

        Public Function CreateHistory(contacts As ContactList, activityId As Guid, type As HistoryType, isPrivate As Boolean, startTime As DateTime, endTime As DateTime, regarding As String, details As String, attachment As Attachment) As History
            Return New History(Store, contacts, activityId, type, isPrivate, startTime, endTime, regarding, details, attachment)
        End Function

        ''' <summary>The history type of this name in the database's HistoryTypes list (the same object each time); Nothing when unknown.</summary>
        Public Function GetHistoryType(name As String) As HistoryType
            Dim known = Store.ListOf("HistoryTypes").FirstOrDefault(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            If known Is Nothing Then Return Nothing
            If Not Types.ContainsKey(known) Then Types(known) = New HistoryType(known)
            Return Types(known)
        End Function

        ''' <summary>The saved histories of the contact, by start time.</summary>
        Public Function GetHistories(sort As Object, contact As Contact) As HistoryList
            ' This stub ignores the sort argument in all three overloads and always orders by
            ' start time, whereas ACT! orders the returned list by the sort criteria passed in.
            Return Where(Function(h) h.ContactLinks.Contains(contact))
        End Function

        ''' <summary>The saved histories linked to the company, by start time.</summary>
        Public Function GetHistories(sort As Object, company As Company, aggregation As AggregationType, x As Object, y As Object) As HistoryList
            Return Where(Function(h) h.CompanyList IsNot Nothing AndAlso h.CompanyList.Contains(company))
        End Function

        ''' <summary>The saved histories linked to the group, by start time.</summary>
        Public Function GetHistories(sort As Object, grp As Group, aggregation As AggregationType, x As Object, y As Object) As HistoryList
            Return Where(Function(h) h.GroupList IsNot Nothing AndAlso h.GroupList.Contains(grp))
        End Function

        Public Function GetFieldDescriptors() As HistoryFieldDescriptor()
            Return Store.FieldsOf(Kind).OfType(Of HistoryFieldDescriptor)().ToArray()
        End Function

        Private Function Where(test As Func(Of History, Boolean)) As HistoryList
            Return New HistoryList(Store.RecordsOf(Kind).Cast(Of History)().Where(test).OrderBy(Function(h) h.StartTime))
        End Function
    End Class

End Namespace
