' Stand-in for ACT!'s companies and groups (the ACT! SDK cannot be had here): their records, lists, field
' descriptors and managers.
Option Strict Off
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Act.Framework.Contacts
Imports Act.Framework.MutableEntities

Namespace Act.Framework.Companies

    Public Class Company
        Inherits MutableEntity

        ''' <summary>The contacts added with AppendStaticContacts.</summary>
        Friend ReadOnly StaticContacts As New List(Of Contact)

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Company")
        End Sub

        Public Property Name As String
            Get
                Return CStr(Me.Value("NAME"))
            End Get
            Set(value As String)
                Values("NAME") = value
            End Set
        End Property

        ''' <summary>Adds the contacts to the company's contacts (each once).</summary>
        Public Sub AppendStaticContacts(contacts As ContactList)
            StaticContacts.AddRange(contacts.Where(Function(c) Not StaticContacts.Contains(c)).ToList())
        End Sub

        Public Sub SetRecordManager(user As Users.User)
            Me.AssignManager(user)
        End Sub
    End Class

    Public Class CompanyList
        Inherits ReadOnlyCollection(Of Company)

        Friend Sub New(items As IEnumerable(Of Company))
            MyBase.New(If(items, Enumerable.Empty(Of Company)()).ToList())
        End Sub
    End Class

    Public Class CompanyFieldDescriptor
        Inherits EntityFieldDescriptor

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>ACTFM.Companies.</summary>
    Public Class CompanyManager
        Inherits MutableEntityManager

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Company")
        End Sub

        Public Function CreateCompany() As Company
            Return New Company(Store)
        End Function

        ''' <summary>All saved companies.</summary>
        Public Function GetCompanies(sort As Object) As CompanyList
            ' The sort argument is ignored in this stub, so the companies are not ordered by it,
            ' unlike ACT!, which returns the list sorted by the given criteria.
            Return New CompanyList(Store.RecordsOf(Kind).Cast(Of Company)())
        End Function

        Public Function GetCompanyFieldDescriptors() As CompanyFieldDescriptor()
            Return Store.FieldsOf(Kind).OfType(Of CompanyFieldDescriptor)().ToArray()
        End Function

        Public Function GetCompanyFieldDescriptor(name As String) As CompanyFieldDescriptor
            Return CType(GetFieldDescriptor(name), CompanyFieldDescriptor)
        End Function
    End Class

End Namespace

Namespace Act.Framework.Groups

    Public Class Group
        Inherits MutableEntity

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Group")
        End Sub

        Public Property Name As String
            Get
                Return CStr(Me.Value("NAME"))
            End Get
            Set(value As String)
                Values("NAME") = value
            End Set
        End Property

        Public Sub SetRecordManager(user As Users.User)
            Me.AssignManager(user)
        End Sub
    End Class

    Public Class GroupList
        Inherits ReadOnlyCollection(Of Group)

        Friend Sub New(items As IEnumerable(Of Group))
            MyBase.New(If(items, Enumerable.Empty(Of Group)()).ToList())
        End Sub
    End Class

    Public Class GroupFieldDescriptor
        Inherits EntityFieldDescriptor

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>ACTFM.Groups.</summary>
    Public Class GroupManager
        Inherits MutableEntityManager

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Group")
        End Sub

        Public Function CreateGroup() As Group
            Return New Group(Store)
        End Function

        ''' <summary>All saved groups.</summary>
        Public Function GetGroups(sort As Object) As GroupList
            ' The sort argument is ignored in this stub, so the groups are not ordered by it,
            ' unlike ACT!, which returns the list sorted by the given criteria.
            Return New GroupList(Store.RecordsOf(Kind).Cast(Of Group)())
        End Function

        Public Function GetGroupFieldDescriptors() As GroupFieldDescriptor()
            Return Store.FieldsOf(Kind).OfType(Of GroupFieldDescriptor)().ToArray()
        End Function

        Public Function GetGroupFieldDescriptor(name As String) As GroupFieldDescriptor
            Return CType(GetFieldDescriptor(name), GroupFieldDescriptor)
        End Function
    End Class

End Namespace
