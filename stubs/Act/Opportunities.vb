' Stand-in for ACT!'s opportunities and products (the ACT! SDK cannot be had here): opportunity records,
' their products, sales processes and stages, field descriptors and managers.
Option Strict Off
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Features
Imports Act.Framework.Groups
Imports Act.Framework.MutableEntities
Imports Act.Framework.Users

Namespace Act.Framework.Opportunities

    Public Enum OpportunityStatus
        Open
        Won
        Lost
        Active
    End Enum

    ''' <summary>A product line given to CreateOpportunity.</summary>
    Public Structure OpportunityProductInfo
        Public Name As String
        Public ItemNumber As String
        Public Cost As Decimal
        Public Price As Decimal
        Public Quantity As Decimal
        Public Discount As Decimal
    End Structure

    ''' <summary>A sales process (from the data file) and its stages.</summary>
    Public Class Process
        Public ReadOnly Property Name As String
        Public ReadOnly Property Stages As Stage()
        Friend ReadOnly IsActive As Boolean

        Friend Sub New(name As String, isActive As Boolean, stageNames As IEnumerable(Of String))
            Me.Name = name
            Me.IsActive = isActive
            Stages = stageNames.Select(Function(s) New Stage(Me, s)).ToArray()
        End Sub
    End Class

    Public Class Stage
        Public ReadOnly Property Name As String
        Friend ReadOnly Owner As Process

        Friend Sub New(owner As Process, name As String)
            Me.Owner = owner
            Me.Name = name
        End Sub
    End Class

    ''' <summary>ACTFM.StageManager.</summary>
    Public Class StageManager
        Friend ReadOnly Processes As New List(Of Process)

        Public ReadOnly Property ActiveProcesses As Process()
            Get
                Return Processes.Where(Function(p) p.IsActive).ToArray()
            End Get
        End Property
    End Class

    ''' <summary>A product of the database's product list (from the data file).</summary>
    Public Class Product
        Inherits MutableEntity

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Product")
        End Sub

        Public Property Name As String
            Get
                Return CStr(Me.Value("NAME"))
            End Get
            Set(value As String)
                Values("NAME") = value
            End Set
        End Property

        Public Property ItemNumber As String
            Get
                Return CStr(Me.Value("ITEMNUMBER"))
            End Get
            Set(value As String)
                Values("ITEMNUMBER") = value
            End Set
        End Property

        Public Property Price As Decimal
            Get
                Return CDec(Me.Value("PRICE"))
            End Get
            Set(value As Decimal)
                Values("PRICE") = value
            End Set
        End Property

        Public Property Cost As Decimal
            Get
                Return CDec(Me.Value("COST"))
            End Get
            Set(value As Decimal)
                Values("COST") = value
            End Set
        End Property
    End Class

    ''' <summary>A product line of an opportunity.</summary>
    Public Class OpportunityProduct
        Public Property Name As String
        Public Property ItemNumber As String
        Public Property Cost As Decimal
        Public Property Price As Decimal
        Public Property Quantity As Decimal
        Public Property Discount As Decimal

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>An opportunity. Its links are kept in ContactLinks, CompanyLinks, GroupLinks; its stage in Stage.</summary>
    Public Class Opportunity
        Inherits MutableEntity

        Friend ReadOnly ContactLinks As New List(Of Contact)
        Friend ReadOnly CompanyLinks As New List(Of Company)
        Friend ReadOnly GroupLinks As New List(Of Group)
        Friend ReadOnly ProductLines As New List(Of OpportunityProduct)
        Friend ReadOnly Stage As Stage

        Friend Sub New(store As ActStore, name As String, status As OpportunityStatus, stage As Stage, estimatedClose As DateTime, isPrivate As Boolean)
            MyBase.New(store, "Opportunity")
            If stage Is Nothing Then Throw New ArgumentNullException("stage", "An opportunity needs a stage.")
            Me.Stage = stage
            Values("NAME") = name
            Values("STATUS") = status.ToString()
            Values("PROCESS") = stage.Owner.Name
            Values("STAGE") = stage.Name
            Values("ESTCLOSEDATE") = estimatedClose
            Values("ISPRIVATE") = isPrivate
        End Sub

        Private Property Text(column As String) As String
            Get
                Return CStr(Me.Value(column))
            End Get
            Set(value As String)
                Values(column) = value
            End Set
        End Property

        Public Property Details As String
            Get
                Return Text("DETAILS")
            End Get
            Set(value As String)
                Text("DETAILS") = value
            End Set
        End Property

        Public Property Reason As String
            Get
                Return Text("REASON")
            End Get
            Set(value As String)
                Text("REASON") = value
            End Set
        End Property

        Public Property Competitor As String
            Get
                Return Text("COMPETITOR")
            End Get
            Set(value As String)
                Text("COMPETITOR") = value
            End Set
        End Property

        ''' <summary>The "Referred By" field.</summary>
        Public Property Source As String
            Get
                Return Text("REFERREDBY")
            End Get
            Set(value As String)
                Text("REFERREDBY") = value
            End Set
        End Property

        Public Property OpenDate As DateTime
            Get
                Return CDate(Me.Value("OPENDATE"))
            End Get
            Set(value As DateTime)
                Values("OPENDATE") = value
            End Set
        End Property

        Public Property Probability As Integer
            Get
                Return CInt(Me.Value("PROBABILITY"))
            End Get
            Set(value As Integer)
                Values("PROBABILITY") = value
            End Set
        End Property

        Public Property ProductTotal As Decimal
            Get
                Return CDec(Me.Value("PRODUCTTOTAL"))
            End Get
            Set(value As Decimal)
                Values("PRODUCTTOTAL") = value
            End Set
        End Property

        Public Property Amount As Decimal
            Get
                Return CDec(Me.Value("AMOUNT"))
            End Get
            Set(value As Decimal)
                Values("AMOUNT") = value
            End Set
        End Property

        ''' <summary>The opportunity user fields USER1..USER8 by index 0..7.</summary>
        Public Property OpportunityFields(index As Integer) As Object
            Get
                Return Me.Value(UserColumn(index))
            End Get
            Set(value As Object)
                Values(UserColumn(index)) = value
            End Set
        End Property

        Private Shared Function UserColumn(index As Integer) As String
            If index < 0 OrElse index > 7 Then Throw New ArgumentOutOfRangeException("index")
            Return "USER" & (index + 1)
        End Function

        Public Property User1 As Object
            Get
                Return OpportunityFields(0)
            End Get
            Set(value As Object)
                OpportunityFields(0) = value
            End Set
        End Property

        Public Property User2 As Object
            Get
                Return OpportunityFields(1)
            End Get
            Set(value As Object)
                OpportunityFields(1) = value
            End Set
        End Property

        Public Property User3 As Object
            Get
                Return OpportunityFields(2)
            End Get
            Set(value As Object)
                OpportunityFields(2) = value
            End Set
        End Property

        Public Property User4 As Object
            Get
                Return OpportunityFields(3)
            End Get
            Set(value As Object)
                OpportunityFields(3) = value
            End Set
        End Property

        Public Property User5 As Object
            Get
                Return OpportunityFields(4)
            End Get
            Set(value As Object)
                OpportunityFields(4) = value
            End Set
        End Property

        Public Property User6 As Object
            Get
                Return OpportunityFields(5)
            End Get
            Set(value As Object)
                OpportunityFields(5) = value
            End Set
        End Property

        Public Property User7 As Object
            Get
                Return OpportunityFields(6)
            End Get
            Set(value As Object)
                OpportunityFields(6) = value
            End Set
        End Property

        Public Property User8 As Object
            Get
                Return OpportunityFields(7)
            End Get
            Set(value As Object)
                OpportunityFields(7) = value
            End Set
        End Property

        ''' <summary>The product lines.</summary>
        Public ReadOnly Property Products As OpportunityProduct()
            Get
                Return ProductLines.ToArray()
            End Get
        End Property

        Public Sub AddProduct(name As String, itemNumber As String, cost As Decimal, price As Decimal, quantity As Decimal, discount As Decimal)
            ProductLines.Add(New OpportunityProduct With {.Name = name, .ItemNumber = itemNumber, .Cost = cost, .Price = price, .Quantity = quantity, .Discount = discount})
        End Sub

        Public Sub AddProduct(product As Product, quantity As Double)
            AddProduct(product.Name, product.ItemNumber, product.Cost, product.Price, CDec(quantity), 0D)
        End Sub

        ''' <summary>Replaces the product lines with the given ones (OpportunityProduct entities).</summary>
        Public Sub UpdateProducts(products As Object(), x As Object)
            ProductLines.Clear()
            ProductLines.AddRange(products.Cast(Of OpportunityProduct)())
        End Sub

        Public Sub SetManager(user As User, features As FeatureManager)
            Me.AssignManager(user)
        End Sub

        ''' <summary>The linked contacts.</summary>
        Public Function GetContacts(sort As Object) As ContactList
            ' The sort argument is ignored here as well, so the linked contacts come back in the
            ' order they were linked, unlike ACT!, which sorts them by the given criteria.
            Return New ContactList(ContactLinks)
        End Function
    End Class

    Public Class OpportunityList
        Inherits ReadOnlyCollection(Of Opportunity)

        Friend Sub New(items As IEnumerable(Of Opportunity))
            MyBase.New(If(items, Enumerable.Empty(Of Opportunity)()).ToList())
        End Sub
    End Class

    Public Class OpportunityFieldDescriptor
        Inherits EntityFieldDescriptor

        Friend Sub New()
        End Sub
    End Class

    Public Class ProductFieldDescriptor
        Inherits EntityFieldDescriptor

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>ACTFM.Opportunities. CreateOpportunity returns a saved opportunity.</summary>
    Public Class OpportunityManager
        Inherits MutableEntityManager

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Opportunity")
        End Sub

        Public Function CreateOpportunity(name As String, status As OpportunityStatus, stage As Stage, estimatedClose As DateTime, isPrivate As Boolean) As Opportunity
            Dim opp As New Opportunity(Store, name, status, stage, estimatedClose, isPrivate)
            opp.Update()
            Return opp
        End Function

        ''' <summary>linkTo is a contact, company or group, a list of contacts, or the ID (Guid or text) of a saved one.</summary>
        Public Function CreateOpportunity(name As String, linkTo As Object, status As OpportunityStatus, stage As Stage, probability As Integer, estimatedClose As DateTime, isPrivate As Boolean) As Opportunity
            Dim opp As New Opportunity(Store, name, status, stage, estimatedClose, isPrivate)
            If TypeOf linkTo Is Guid OrElse TypeOf linkTo Is String Then
                Dim id = If(TypeOf linkTo Is Guid, CType(linkTo, Guid), Guid.Parse(CStr(linkTo)))
                linkTo = {"Company", "Contact", "Group"}.SelectMany(Function(k) Store.RecordsOf(k)).FirstOrDefault(Function(r) r.ID = id)
            End If
            If TypeOf linkTo Is Contact Then
                opp.ContactLinks.Add(CType(linkTo, Contact))
            ElseIf TypeOf linkTo Is ContactList Then
                opp.ContactLinks.AddRange(CType(linkTo, ContactList))
            ElseIf TypeOf linkTo Is Company Then
                opp.CompanyLinks.Add(CType(linkTo, Company))
            ElseIf TypeOf linkTo Is Group Then
                opp.GroupLinks.Add(CType(linkTo, Group))
            Else
                Throw New ArgumentException("There is no record to link the opportunity to.", "linkTo")
            End If
            opp.Probability = probability
            opp.Update()
            Return opp
        End Function

        Public Function CreateOpportunity(name As String, details As String, isPrivate As Boolean, contact As Contact, stage As Stage, openDate As DateTime, estimatedClose As DateTime, probability As Integer, actualClose As DateTime, amount As Decimal, reason As String, status As OpportunityStatus, manager As User, competitor As String, source As String,
                                          user1 As Object, user2 As Object, user3 As Object, user4 As Object, user5 As Object, user6 As Object, user7 As Object, user8 As Object,
                                          products As OpportunityProductInfo(), groups As GroupList, companies As CompanyList, createDate As DateTime) As Opportunity
            If products Is Nothing Then Throw New ArgumentNullException("products")
            Dim opp As New Opportunity(Store, name, status, stage, estimatedClose, isPrivate)
            If contact IsNot Nothing Then opp.ContactLinks.Add(contact)
            If groups IsNot Nothing Then opp.GroupLinks.AddRange(groups)
            If companies IsNot Nothing Then opp.CompanyLinks.AddRange(companies)
            If manager IsNot Nothing Then opp.AssignManager(manager)
            opp.Details = details
            opp.OpenDate = openDate
            opp.Probability = probability
            opp.Amount = amount
            opp.Reason = reason
            opp.Competitor = competitor
            opp.Source = source
            Dim users = {user1, user2, user3, user4, user5, user6, user7, user8}
            For i = 0 To 7
                opp.OpportunityFields(i) = users(i)
            Next
            For Each p In products
                opp.AddProduct(p.Name, p.ItemNumber, p.Cost, p.Price, p.Quantity, p.Discount)
            Next
            opp.Update()
            Return opp
        End Function

        Public Function GetOpportunityAsOpportunityList(opportunity As Opportunity) As OpportunityList
            Return New OpportunityList({opportunity})
        End Function

        ''' <summary>All saved opportunities.</summary>
        Public Function GetOpportunities(sort As Object) As OpportunityList
            ' The sort argument is ignored in this stub, so saved opportunities come back in the
            ' store's own order, unlike ACT!, which orders the returned list by the given sort
            ' criteria.
            Return New OpportunityList(Store.RecordsOf(Kind).Cast(Of Opportunity)())
        End Function

        Public Function GetFieldDescriptors() As OpportunityFieldDescriptor()
            Return Store.FieldsOf(Kind).OfType(Of OpportunityFieldDescriptor)().ToArray()
        End Function
    End Class

End Namespace

Namespace Act.Framework.Products

    ''' <summary>ACTFM.Products: the product fields.</summary>
    Public Class ProductManager
        Inherits MutableEntityManager

        Friend Sub New(store As ActStore)
            MyBase.New(store, "Product")
        End Sub

        Public Function GetFieldDescriptors() As Opportunities.ProductFieldDescriptor()
            Return Store.FieldsOf(Kind).OfType(Of Opportunities.ProductFieldDescriptor)().ToArray()
        End Function
    End Class

End Namespace
