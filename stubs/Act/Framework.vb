' Stand-in for ACT!'s framework (the ACT! SDK cannot be had here): the framework object that logs on to
' a database (the data file SampleDatabase.xml), its managers, and the schema-level types.
Option Strict Off
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.CustomEntities
Imports Act.Framework.Database
Imports Act.Framework.Features
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.Lookups
Imports Act.Framework.MetaData
Imports Act.Framework.MutableEntities
Imports Act.Framework.Notes
Imports Act.Framework.Opportunities
Imports Act.Framework.PickLists
Imports Act.Framework.Products
Imports Act.Framework.Roles
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users

Namespace Act.Framework

    ''' <summary>The record kinds that have schema fields; the names are the store's kinds.</summary>
    Public Enum RecordType
        Contact
        Company
        Group
        Opportunity
    End Enum

    Public Enum DatabaseLockReason
        ClientSchema
    End Enum

    ''' <summary>ACT!'s framework: the managers of one database. LogOn loads the database from its data file.</summary>
    Public Class ActFramework
        ''' <summary>The database last logged on to (read by New HistoryFieldDescriptor(Integer)).</summary>
        Friend Shared LoggedOnStore As ActStore

        Private _currentUser As User
        Private _currentDatabase As String
        Private _currentHost As String
        Private _activities As ActivityManager
        Private _lookups As LookupManager

        Friend ReadOnly Property Store As New ActStore
        Public ReadOnly Property Contacts As ContactManager
        Public ReadOnly Property Companies As CompanyManager
        Public ReadOnly Property Groups As GroupManager
        Public ReadOnly Property Notes As NoteManager
        Public ReadOnly Property Histories As HistoryManager
        Public ReadOnly Property Opportunities As OpportunityManager
        Public ReadOnly Property Products As ProductManager
        Public ReadOnly Property Users As UserManager
        Public ReadOnly Property PickLists As New PickListManager
        Public ReadOnly Property SupplementalFileManager As SupplementalFileManager
        Public ReadOnly Property CalendarDelegates As CalendarDelegateManager
        Public ReadOnly Property StageManager As New StageManager
        Public ReadOnly Property Features As New FeatureManager
        Public ReadOnly Property CustomEntities As New CustomEntityManager
        Public ReadOnly Property SchemaMetaData As SchemaMetaData
        Public ReadOnly Property Database As New DatabaseManager
        Public ReadOnly Property Templates As TemplateManager
        Public ReadOnly Property Fields As FieldManager

        Public Sub New()
            Contacts = New ContactManager(Store)
            Companies = New CompanyManager(Store)
            Groups = New GroupManager(Store)
            Notes = New NoteManager(Store)
            Histories = New HistoryManager(Store)
            Opportunities = New OpportunityManager(Store)
            Products = New ProductManager(Store)
            Users = New UserManager(Store)
            SupplementalFileManager = New SupplementalFileManager(Me)
            CalendarDelegates = New CalendarDelegateManager(Store)
            SchemaMetaData = New SchemaMetaData(Store)
            Templates = New TemplateManager(Me)
            Fields = New FieldManager(Store)
        End Sub

        Public ReadOnly Property Activities As ActivityManager
            Get
                If _activities Is Nothing Then _activities = New ActivityManager(Me)
                Return _activities
            End Get
        End Property

        Public ReadOnly Property Lookups As LookupManager
            Get
                If _lookups Is Nothing Then _lookups = New LookupManager(Me)
                Return _lookups
            End Get
        End Property

        ''' <summary>The user logged on (Nothing before LogOn).</summary>
        Public ReadOnly Property CurrentUser As User
            Get
                Return _currentUser
            End Get
        End Property

        ''' <summary>The database's name (the data file's name attribute).</summary>
        Public ReadOnly Property CurrentDatabase As String
            Get
                Return _currentDatabase
            End Get
        End Property

        ''' <summary>The database server's name (the data file's host attribute).</summary>
        Public ReadOnly Property CurrentHost As String
            Get
                Return _currentHost
            End Get
        End Property

        ''' <summary>
        ''' Loads the database from its data file (lists, fields of each record kind, roles, users with
        ''' their My Record contacts, processes, picklists, products) and logs the user on by logon
        ''' name or display name. Throws for an unknown user.
        ''' </summary>
        Public Sub LogOn(databaseFile As String, userLogOn As String)
            Dim root = XDocument.Load(databaseFile).Root
            _currentDatabase = root.@name
            _currentHost = root.@host
            For Each l In root.<list>
                Store.ListOf(l.@name).AddRange(From i In l.<item> Select i.Value)
            Next
            For Each fs In root.<fields>
                For Each f In fs.<field>
                    Store.FieldsOf(fs.@kind).Add(NewField(fs.@kind, fs.@table, f.@display, f.@column,
                        CType([Enum].Parse(GetType(FieldDataType), f.@type), FieldDataType), CInt(If(f.@length, "0")), f.@readonly = "true"))
                Next
            Next
            Dim roleList = root.<role>.ToDictionary(Function(r) r.@name, Function(r) New Role(r.@name, r.@all = "true", From x In r.<feature> Select x.Value))
            For Each u In root.<user>
                Dim myRecord = Contacts.CreateContact()
                Dim user As New User(u.@logon, u.@name, roleList(u.@role), u.@syncHandhelds = "true", u.@accountingLink = "true", myRecord.ID)
                Store.Users.Add(user)
                myRecord.FullName = user.DisplayName
                myRecord.AssignManager(user)
                myRecord.Update()
            Next
            For Each p In root.<process>
                StageManager.Processes.Add(New Process(p.@name, p.@active <> "false", From s In p.<stage> Select s.@name))
            Next
            For Each pl In root.<picklist>
                PickLists.Lists.Add(New PickList(pl.@name, From i In pl.<item> Select i.Value))
            Next
            For Each p In root.<product>
                Dim product As New Product(Store)
                product.Name = p.@name
                product.ItemNumber = p.@itemNumber
                product.Price = Decimal.Parse(p.@price, CultureInfo.InvariantCulture)
                product.Cost = Decimal.Parse(p.@cost, CultureInfo.InvariantCulture)
                product.Update()
            Next
            _currentUser = Users.GetUser(userLogOn)
            If _currentUser Is Nothing Then Throw New ArgumentException("There is no user '" & userLogOn & "' in the database.")
            LoggedOnStore = Store
        End Sub

        ''' <summary>A new field descriptor of the class that belongs to the record kind.</summary>
        Friend Shared Function NewField(kind As String, table As String, display As String, column As String, type As FieldDataType, length As Integer, Optional isReadOnly As Boolean = False) As EntityFieldDescriptor
            Dim f = EntityFieldDescriptor.ForKind(kind)
            f.Kind = kind
            f.TableName = table
            f.DisplayName = display
            f.ColumnName = column
            f.ACTFieldType = type
            f.Length = length
            f.IsReadOnly = isReadOnly
            Return f
        End Function
    End Class

    ''' <summary>Value access shared by the record classes.</summary>
    Friend Module RecordValues
        ''' <summary>The value of a column of a record (Nothing when never set).</summary>
        <Extension>
        Friend Function Value(record As MutableEntity, column As String) As Object
            Dim v As Object = Nothing
            record.Values.TryGetValue(column, v)
            Return v
        End Function

        ''' <summary>Makes the user the record's manager: its ID and, in the "Record Manager" field, its display name.</summary>
        <Extension>
        Friend Sub AssignManager(record As MutableEntity, user As User)
            If user Is Nothing Then Throw New ArgumentNullException("user")
            record.Values("MANAGEUSERID") = user.ID
            record.Values("RECORDMANAGER") = user.DisplayName
        End Sub

        ''' <summary>Makes the user with this ID the record's manager (only the ID when no user has it).</summary>
        <Extension>
        Friend Sub AssignManager(record As MutableEntity, userId As Guid)
            Dim user = record.Store.Users.FirstOrDefault(Function(u) u.ID = userId)
            If user IsNot Nothing Then record.AssignManager(user) Else record.Values("MANAGEUSERID") = userId
        End Sub
    End Module

End Namespace

Namespace Act.Framework.MetaData

    ''' <summary>A record kind of the schema.</summary>
    Public Class Entity
        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>ACTFM.SchemaMetaData: the entities of the database by name (any case).</summary>
    Public Class SchemaMetaData
        Private ReadOnly Store As ActStore

        Friend Sub New(store As ActStore)
            Me.Store = store
        End Sub

        Public ReadOnly Property EntityByName As Dictionary(Of String, Entity)
            Get
                Return Store.Fields.Keys.ToDictionary(Function(k) k, Function(k) New Entity(k), StringComparer.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

End Namespace

Namespace Act.Framework.Database

    ''' <summary>A field as the schema sees it. Name is the display name; GetSize is bytes (2 per character).</summary>
    Public Class FieldDescriptor
        Private ReadOnly Field As EntityFieldDescriptor

        Friend Sub New(field As EntityFieldDescriptor)
            Me.Field = field
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Field.DisplayName
            End Get
        End Property

        Public Function GetSize() As Integer
            Return 2 * Field.Length
        End Function
    End Class

    Public Class FieldDescriptorCollection
        Inherits ReadOnlyCollection(Of FieldDescriptor)

        Friend Sub New(items As IList(Of FieldDescriptor))
            MyBase.New(items)
        End Sub
    End Class

    ''' <summary>ACTFM.Fields: the schema fields of a record type.</summary>
    Public Class FieldManager
        Private ReadOnly Store As ActStore

        Friend Sub New(store As ActStore)
            Me.Store = store
        End Sub

        Public Function GetFields(recordType As RecordType) As FieldDescriptorCollection
            Return New FieldDescriptorCollection(Store.FieldsOf(recordType.ToString()).Select(Function(f) New FieldDescriptor(f)).ToList())
        End Function
    End Class

    ''' <summary>A phone field to add to a record type (saved with ACTFM.Templates.Save).</summary>
    Public Class PhoneTemplate
        Friend ReadOnly Name As String
        Friend ReadOnly RecordType As RecordType

        Public Sub New(name As String, recordType As RecordType)
            Me.Name = name
            Me.RecordType = recordType
        End Sub
    End Class

    ''' <summary>ACTFM.Database: the schema lock that schema changes need.</summary>
    Public Class DatabaseManager
        Friend IsLocked As Boolean

        Public Sub LockDatabase(reason As DatabaseLockReason)
            IsLocked = True
        End Sub

        Public Sub UnlockDatabase()
            IsLocked = False
        End Sub
    End Class

    ''' <summary>ACTFM.Templates: saves field templates into the schema.</summary>
    Public Class TemplateManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>
        ''' Adds the phone field "Name Phone" and its "Name Extension" field to the record type. Needs the
        ''' schema locked; throws when the field exists.
        ''' </summary>
        Public Sub Save(template As PhoneTemplate)
            If Not Framework.Database.IsLocked Then Throw New InvalidOperationException("The database must be locked to change its schema.")
            Dim kind = template.RecordType.ToString()
            Dim display = template.Name & " Phone"
            If Framework.Store.FindField(kind, display) IsNot Nothing Then Throw New InvalidOperationException("The field '" & display & "' already exists.")
            Dim fields = Framework.Store.FieldsOf(kind)
            Dim table = fields.Select(Function(f) f.TableName).FirstOrDefault()
            Dim column = template.Name.ToUpperInvariant().Replace(" ", "_")
            fields.Add(ActFramework.NewField(kind, table, display, column & "_PHONE", FieldDataType.Phone, 32))
            fields.Add(ActFramework.NewField(kind, table, template.Name & " Extension", column & "_EXT", FieldDataType.Character, 8))
        End Sub
    End Class

End Namespace

Namespace Act.Framework.ComponentModel

    Public Enum AggregationType
        NotSet
    End Enum

End Namespace

Namespace Act.Framework.CustomEntities

    ''' <summary>ACTFM.CustomEntities: managers of sub-entities by type.</summary>
    Public Class CustomEntityManager
        Public Function GetSubEntityManager(Of T)(name As String) As SubEntityManager(Of T)
            Return New SubEntityManager(Of T)(name)
        End Function
    End Class

    Public Class SubEntityManager(Of T)
        Friend ReadOnly Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>A new, blank entity of the type.</summary>
        Public Function CreateCustomEntity() As T
            Return CType(Activator.CreateInstance(GetType(T), True), T)
        End Function
    End Class

End Namespace
