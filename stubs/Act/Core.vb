' Stand-in for ACT!'s framework (the ACT! SDK cannot be had here): the shared core of the
' in-memory ACT! database - field types, the field descriptor base, the record base and the store.
Option Strict Off
Imports System.Collections.Generic

Namespace Act.Framework.Database

    ''' <summary>ACT! field data types. The numbers are the ones the plug-in casts and compares.</summary>
    Public Enum FieldDataType
        [Boolean] = 0
        YesNo = 0
        Character = 1
        InitialCaps = 2
        Lowercase = 3
        Uppercase = 4
        Email = 5
        Phone = 6
        Number = 7
        Currency = 8
        [Decimal] = 9
        DateTime = 10
        [Date] = 11
        AnnualEvent = 12
        Time = 13
        Memo = 14
        Picture = 15
        Address = 16
        URL = 17
    End Enum

End Namespace

Namespace Act.Framework.MutableEntities

    ''' <summary>One field of one record kind: its names, type and size, and access to its value on a record.</summary>
    Public Class EntityFieldDescriptor
        Public Property DisplayName As String
        Public Property ColumnName As String
        Public Property TableName As String
        Public Property ACTFieldType As Act.Framework.Database.FieldDataType
        ''' <summary>Size in characters (0 when the type has none).</summary>
        Public Property Length As Integer
        Public Property IsReadOnly As Boolean
        Public Property IsBrowsable As Boolean = True
        ''' <summary>The record kind the field belongs to ("Contact", "Company", ...).</summary>
        Public Property Kind As String

        Public ReadOnly Property Name As String
            Get
                Return ColumnName
            End Get
        End Property

        Public Overridable Function GetValue(record As Object) As Object
            Dim values = CType(record, MutableEntity).Values
            Dim value As Object = Nothing
            If values.TryGetValue(ColumnName, value) Then Return value
            Return Nothing
        End Function

        Public Overridable Sub SetValue(record As Object, value As Object)
            If IsReadOnly Then Throw New InvalidOperationException("'" & DisplayName & "' is a read-only field and does not allow changes.")
            If TypeOf value Is String AndAlso Length > 0 AndAlso CStr(value).Length > Length Then
                Throw New ArgumentException("The value for '" & DisplayName & "' exceeds the field length of " & Length & ".")
            End If
            CType(record, MutableEntity).Values(ColumnName) = value
        End Sub

        ''' <summary>Creates the descriptor class that belongs to a record kind.</summary>
        Friend Shared Function ForKind(kind As String) As EntityFieldDescriptor
            Select Case kind.ToUpperInvariant()
                Case "CONTACT", "SECONDARYCONTACT" : Return New Act.Framework.Contacts.ContactFieldDescriptor()
                Case "COMPANY" : Return New Act.Framework.Companies.CompanyFieldDescriptor()
                Case "GROUP" : Return New Act.Framework.Groups.GroupFieldDescriptor()
                Case "NOTE" : Return New Act.Framework.Notes.NoteFieldDescriptor()
                Case "HISTORY" : Return New Act.Framework.Histories.HistoryFieldDescriptor()
                Case "ACTIVITY" : Return New Act.Framework.Activities.ActivityFieldDescriptor()
                Case "OPPORTUNITY" : Return New Act.Framework.Opportunities.OpportunityFieldDescriptor()
                Case "PRODUCT" : Return New Act.Framework.Opportunities.ProductFieldDescriptor()
                Case Else : Return New EntityFieldDescriptor()
            End Select
        End Function
    End Class

    ''' <summary>A record of the database. Values are kept by column name; Update saves the record.</summary>
    Public Class MutableEntity
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend Store As Act.Framework.ActStore
        ''' <summary>The record kind ("Contact", "Company", ...), the key of the store's lists.</summary>
        Friend Kind As String

        Public Property ID As Guid = Guid.NewGuid()

        Friend Sub New(store As Act.Framework.ActStore, kind As String)
            Me.Store = store
            Me.Kind = kind
        End Sub

        ''' <summary>True once Update has put the record into the store.</summary>
        Friend ReadOnly Property IsSaved As Boolean
            Get
                Return Store.RecordsOf(Kind).Contains(Me)
            End Get
        End Property

        ''' <summary>Saves the record: a new record is added to the store; the edit date is set.</summary>
        Public Overridable Sub Update()
            If Not IsSaved Then
                Store.RecordsOf(Kind).Add(Me)
                If Not Values.ContainsKey("CREATEDATE") Then Values("CREATEDATE") = DateTime.Now
            End If
            Values("EDITDATE") = DateTime.Now
        End Sub
    End Class

    ''' <summary>Base of the record managers: gives the descriptors of one record kind.</summary>
    Public Class MutableEntityManager
        Friend ReadOnly Store As Act.Framework.ActStore
        Friend ReadOnly Kind As String

        Friend Sub New(store As Act.Framework.ActStore, kind As String)
            Me.Store = store
            Me.Kind = kind
        End Sub

        ''' <summary>The descriptor for "TABLE.COLUMN" (or a display name); throws when unknown.</summary>
        Public Function GetFieldDescriptor(name As String) As Object
            Dim found = Store.FindField(Kind, name)
            If found Is Nothing Then Throw New ArgumentException("Unknown field '" & name & "'.")
            Return found
        End Function
    End Class

End Namespace

Namespace Act.Framework

    ''' <summary>The in-memory ACT! database: the records and fields of each kind, and the named lists of the data file.</summary>
    Friend Class ActStore
        Public ReadOnly Fields As New Dictionary(Of String, List(Of MutableEntities.EntityFieldDescriptor))(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Records As New Dictionary(Of String, List(Of MutableEntities.MutableEntity))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Named lists of names from the data file, e.g. "ActivityTypes", "Priorities", "HistoryTypes", "NoteTypes".</summary>
        Public ReadOnly Lists As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The users of the database (from the data file).</summary>
        Public ReadOnly Users As New List(Of Global.Act.Framework.Users.User)

        Public Function RecordsOf(kind As String) As List(Of MutableEntities.MutableEntity)
            If Not Records.ContainsKey(kind) Then Records(kind) = New List(Of MutableEntities.MutableEntity)
            Return Records(kind)
        End Function

        Public Function FieldsOf(kind As String) As List(Of MutableEntities.EntityFieldDescriptor)
            If Not Fields.ContainsKey(kind) Then Fields(kind) = New List(Of MutableEntities.EntityFieldDescriptor)
            Return Fields(kind)
        End Function

        Public Function ListOf(name As String) As List(Of String)
            If Not Lists.ContainsKey(name) Then Lists(name) = New List(Of String)
            Return Lists(name)
        End Function

        ''' <summary>A field of a kind by "TABLE.COLUMN", column name or display name (case-insensitive); Nothing when unknown.</summary>
        Public Function FindField(kind As String, name As String) As MutableEntities.EntityFieldDescriptor
            If name Is Nothing Then Return Nothing
            For Each f In FieldsOf(kind)
                If String.Equals(f.TableName & "." & f.ColumnName, name, StringComparison.OrdinalIgnoreCase) _
                    OrElse String.Equals(f.ColumnName, name, StringComparison.OrdinalIgnoreCase) _
                    OrElse String.Equals(f.DisplayName, name, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function
    End Class

End Namespace
