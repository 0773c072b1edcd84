' Stand-in for ACT!'s contacts (the ACT! SDK cannot be had here): contact and secondary-contact records,
' contact lists, contact field descriptors and the contact manager.
Option Strict Off
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Act.Framework.MutableEntities

Namespace Act.Framework.Contacts

    ''' <summary>A contact. Setting FullName also splits it into the first, middle and last name fields.</summary>
    Public Class Contact
        Inherits MutableEntity

        Private Shared ReadOnly Prefixes As String() = {"MR", "MRS", "MS", "MISS", "DR", "PROF"}
        Private Shared ReadOnly Suffixes As String() = {"JR", "SR", "II", "III", "IV", "PHD", "MD", "ESQ"}

        ''' <summary>The company the contact is linked to (ContactManager.SetCompanyLink).</summary>
        Friend CompanyLink As Global.Act.Framework.Companies.Company

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Contact")
        End Sub

        Public Property FullName As String
            Get
                Return CStr(Me.Value("FULLNAME"))
            End Get
            Set(value As String)
                ' A title before and a suffix after the name are not name parts: "Dr. John Q Smith Jr"
                ' gives John, Q and Smith.
                Dim parts As New List(Of String)(If(value, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
                If parts.Count > 1 AndAlso Prefixes.Contains(parts(0).TrimEnd("."c).ToUpperInvariant()) Then parts.RemoveAt(0)
                If parts.Count > 1 AndAlso Suffixes.Contains(parts(parts.Count - 1).Trim("."c, ","c).ToUpperInvariant()) Then parts.RemoveAt(parts.Count - 1)
                Dim middle = If(parts.Count > 2, String.Join(" ", parts.GetRange(1, parts.Count - 2)), "")
                ContactFields.SetNameParts(value, If(parts.Count > 0, parts(0), ""), middle, If(parts.Count > 1, parts(parts.Count - 1).TrimEnd(","c), ""))
            End Set
        End Property

        Public ReadOnly Property FirstName As String
            Get
                Return CStr(Me.Value("FIRSTNAME"))
            End Get
        End Property

        Public ReadOnly Property LastName As String
            Get
                Return CStr(Me.Value("LASTNAME"))
            End Get
        End Property

        ''' <summary>The company name field.</summary>
        Public Property Company As String
            Get
                Return CStr(Me.Value("COMPANYNAME"))
            End Get
            Set(value As String)
                Values("COMPANYNAME") = value
            End Set
        End Property

        Public ReadOnly Property ContactFields As ContactFields
            Get
                Return New ContactFields(Me)
            End Get
        End Property

        Public Sub SetRecordManager(user As Users.User)
            Me.AssignManager(user)
        End Sub
    End Class

    ''' <summary>The name fields of a contact, written together.</summary>
    Public Class ContactFields
        Private ReadOnly Owner As Contact

        Friend Sub New(owner As Contact)
            Me.Owner = owner
        End Sub

        ''' <summary>Writes the full name and its parts as given (no parsing).</summary>
        Public Sub SetNameParts(fullName As String, firstName As String, middleName As String, lastName As String)
            Owner.Values("FULLNAME") = fullName
            Owner.Values("FIRSTNAME") = firstName
            Owner.Values("MIDDLENAME") = middleName
            Owner.Values("LASTNAME") = lastName
        End Sub
    End Class

    ''' <summary>A secondary contact of a contact (kind "SecondaryContact").</summary>
    Public Class SecondaryContact
        Inherits MutableEntity

        ''' <summary>The contact this one belongs to.</summary>
        Friend Contact As Global.Act.Framework.Contacts.Contact

        Friend Sub New(store As ActStore, contact As Contact)
            MyBase.New(store, "SecondaryContact")
            Me.Contact = contact
        End Sub
    End Class

    Public Class ContactList
        Inherits ReadOnlyCollection(Of Contact)

        Friend Sub New(items As IEnumerable(Of Contact))
            MyBase.New(If(items, Enumerable.Empty(Of Contact)()).ToList())
        End Sub
    End Class

    Public Class ContactFieldDescriptor
        Inherits EntityFieldDescriptor

        Friend Sub New()
        End Sub

        ''' <summary>Writing a contact's full name field also splits the name into its parts.</summary>
        Public Overrides Sub SetValue(record As Object, value As Object)
            MyBase.SetValue(record, value)
            If TypeOf record Is Contact AndAlso String.Equals(ColumnName, "FULLNAME", StringComparison.OrdinalIgnoreCase) Then CType(record, Contact).FullName = CStr(value)
        End Sub
    End Class

    ''' <summary>ACTFM.Contacts.</summary>
    Public Class ContactManager
        Inherits MutableEntityManager

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Contact")
        End Sub

        Private ReadOnly Property All As IEnumerable(Of Contact)
            Get
                Return Store.RecordsOf(Kind).Cast(Of Contact)()
            End Get
        End Property

        ''' <summary>A new contact; Update saves it.</summary>
        Public Function CreateContact() As Contact
            Return New Contact(Store)
        End Function

        ''' <summary>Links the contact to the company and sets its company name field.</summary>
        Public Sub SetCompanyLink(contact As Contact, company As Companies.Company)
            contact.CompanyLink = company
            contact.Company = company.Name
        End Sub

        Public Function GetContactAsContactList(contact As Contact) As ContactList
            Return New ContactList(If(contact Is Nothing, New Contact() {}, {contact}))
        End Function

        ''' <summary>The saved contacts with these IDs, in the order of the IDs.</summary>
        Public Function GetContactsByID(sort As Object, ids As Guid()) As ContactList
            Return New ContactList(ids.Select(Function(id) All.FirstOrDefault(Function(c) c.ID = id)).Where(Function(c) c IsNot Nothing))
        End Function

        ''' <summary>All saved contacts.</summary>
        Public Function GetContacts(sort As Object) As ContactList
            Return New ContactList(All)
        End Function

        Public Function GetContactFieldDescriptors() As ContactFieldDescriptor()
            Return Store.FieldsOf(Kind).OfType(Of ContactFieldDescriptor)().ToArray()
        End Function

        Public Function GetSecondaryContactFieldDescriptors() As ContactFieldDescriptor()
            Return Store.FieldsOf("SecondaryContact").OfType(Of ContactFieldDescriptor)().ToArray()
        End Function

        ''' <summary>The contact field for "TABLE.COLUMN" (or a column or display name); throws when unknown.</summary>
        Public Function GetContactFieldDescriptor(name As String) As ContactFieldDescriptor
            Return CType(GetFieldDescriptor(name), ContactFieldDescriptor)
        End Function
    End Class

End Namespace
