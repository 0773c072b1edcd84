' Two routines drive the Act framework through ACTFM. ACTCreateOpportunity picks a stage by its
' position among the active processes and creates an open opportunity. It then attaches products
' and sets the manager, amount and open date, saving once at the end. ACTUpdateCompany merges
' incoming ACTCompany values into an existing Company record. A field is written only when the
' incoming value is non-blank and the stored field is blank or the incoming edit date is later
' than the stored EDITDATE. Option Strict Off lets the late-bound member calls and mixed
' date/string comparisons below compile.
Option Strict Off
Option Explicit On

Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Conditions
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.ImportExport
Imports Act.Framework.Reminders
Imports Act.Framework.Roles
Imports Act.Framework.Tickets
Imports Act.Framework.Authentication
Imports Act.Framework.Users
Imports Act.Framework.Features
Imports Act.Framework.Attachments
Imports Act.Framework.Opportunities
Imports System.Drawing
Imports System.Collections.Generic


Imports System.Data.SqlClient


Partial Public Module ACTFMFunctions


#Region "Opportunity Functions"

    '**************************************************************************************************************************************************************************
    '' NAME:		ACTCreateOpportunity
    '' DESC:		Creates an Opportunity
    '''' INPUT:	LinkTo - Account or Account ID to Link the Company To, RecordManager - Account, Account ID or Account Name, Name - Name of the Opportunity,
    ''          Probability - Probability of the Opportunity, estCloseDate - Estimated Closing date of the Opportunity, 
    ''          MakeItPrivate - True if the Opportunity is Private, False if it isn't
    '' RETURN:  Opportunity
    '**************************************************************************************************************************************************************************
    Function ACTCreateOpportunity(ByVal LinkTo As Object, ByVal Name As String, ByVal Probability As Integer, _
                                ByVal estCloseDate As Date, ByVal MakeItPrivate As Boolean, _
              ByVal Process As Integer, ByVal Stage As Integer, ByVal OppTotal As Double, Optional ByVal Products As Product() = Nothing, Optional ByVal ProductQuantity() As Double = Nothing, Optional ByVal RecordManager As String = "") As Opportunity
        Dim ACTOpportunity As Opportunity

        ' Process and Stage are zero-based positions, not IDs. For example, Process = 1 and Stage
        ' = 0 select the first stage of the second active process. These lookups sit outside any
        ' Try, so an out-of-range index throws to the caller before anything is created.
        Dim processObj(-1) As Process
        processObj = ACTFM.StageManager.ActiveProcesses

        Dim stageObj(-1) As Stage


        stageObj = processObj(Process).Stages
        Dim ChosenStage As Stage = Nothing
        ChosenStage = stageObj(Stage)

        Dim OppManager As User

        Try
            ' If the overload that takes LinkTo and Probability throws, the fallback creates the
            ' opportunity without the link and without the probability.
            ACTOpportunity = ACTFM.Opportunities.CreateOpportunity(Name, LinkTo, OpportunityStatus.Open, ChosenStage, Probability, estCloseDate, MakeItPrivate)
        Catch ex As Exception
            ACTOpportunity = ACTFM.Opportunities.CreateOpportunity(Name, OpportunityStatus.Open, ChosenStage, estCloseDate, MakeItPrivate)
        End Try

        'Below is for adding a product to an opportunity through a custom entity.
        Try
            ' Products(i) is paired with ProductQuantity(i), so ProductQuantity must have at least
            ' as many entries as Products. A failure on any item switches to the custom-entity
            ' route.
            If Not Products Is Nothing Then
                Dim i As Integer
                Dim currentProduct As Product
                For i = 0 To Products.Length - 1
                    currentProduct = Products(i)
                    ACTOpportunity.AddProduct(currentProduct, ProductQuantity(i))
                Next
            End If
        Catch ex As Exception
            Try
                Dim oppProducts As New List(Of Object)
                ' The fallback rebuilds the whole product list from index 0 as OpportunityProduct
                ' sub-entities. Their properties are set late-bound, copying name, price, item
                ' number and cost from each Product and the quantity from the parallel array.
                Dim subManager As Object = ACTFM.CustomEntities.GetSubEntityManager(Of OpportunityProduct)("OpportunityProduct")
                Dim oppProduct As Object
                Dim index As Integer

                For index = 0 To Products.Length - 1
                    oppProduct = subManager.CreateCustomEntity()

                    oppProduct.Name = Products(index).Name
                    oppProduct.Price = Products(index).Price
                    oppProduct.Quantity = ProductQuantity(index)
                    oppProduct.ItemNumber = Products(index).ItemNumber
                    oppProduct.Cost = Products(index).Cost

                    oppProducts.Add(oppProduct)
                Next

                ' Any failure here is swallowed, so the opportunity is still returned, possibly
                ' with no products attached.
                ACTOpportunity.UpdateProducts(oppProducts.ToArray(), Nothing)
            Catch ex2 As Exception
                'do nothing
            End Try
        End Try

        ' RecordManager defaults to an empty string when omitted. A failure while assigning the
        ' manager is ignored, leaving the opportunity's manager unchanged.
        OppManager = ACTFM.Users.GetUser(RecordManager)
        Try
            ACTOpportunity.SetManager(OppManager, ACTFM.Features)
        Catch ex As Exception

        End Try

        Try
            ' The amount comes from the caller's total and is not computed from the products added
            ' above.
            ACTOpportunity.Amount = OppTotal
        Catch ex As Exception

        End Try
        ' The open date is stamped with the current local time on every call, regardless of
        ' estCloseDate.
        ACTOpportunity.OpenDate = Date.Now()
        Try
            ' Saves the manager, amount and open date set after creation.
            ACTOpportunity.Update()
        Catch ex As Exception
        End Try
        ' The opportunity is returned even if the final save failed, so the caller gets no signal
        ' of a lost update.
        Return ACTOpportunity
    End Function

    
#End Region

#Region "Update Functions"

    '**************************************************************************************************************************************************************************
    '' NAME:		ACTUpdateCompany
    '' DESC:		Updates the fields in a company object to be written to the Framework
    '' INPUT:	Company - Company record to write to
    '''         ACTCompany - values we are writing
    '' RETURN:  company object w/ updated values
    '**************************************************************************************************************************************************************************
    Function ACTUpdateCompany(ByVal Company As Company, ByVal ACTCompany As ACTCompany) As Company
        'Adding fields to this list will allow them to be updated.


        If ACTCompany.EditDate = "" Then
            ' An empty edit date is replaced with the earliest date so CDate below cannot fail on
            ' "". With that value, the "incoming is newer" test cannot win against a real stored
            ' date, so fields are only filled where they are blank.
            ACTCompany.EditDate = "1/1/0001"
        End If

        ' Name ignores the edit-date rule: any non-blank name that differs from the current one
        ' overwrites it.
        If Trim(ACTCompany.Name) <> "" And Company.Name <> ACTCompany.Name Then
            SetData(Company, "Name", ACTCompany.Name, False)
        End If

        ' Each address field follows the same merge rule. For example, a stored City of "Leeds"
        ' with an EDITDATE earlier than the incoming EditDate is replaced by an incoming "York".
        ' If the stored EDITDATE is later, "Leeds" is kept. A blank incoming value never clears a
        ' field.
        If Trim(ACTCompany.Address1) <> "" And (GetData(Company, "Address1", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Address1", ACTCompany.Address1, False)
        End If

        If Trim(ACTCompany.Address2) <> "" And (GetData(Company, "Address2", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Address2", ACTCompany.Address2, False)
        End If

        If Trim(ACTCompany.Address3) <> "" And (GetData(Company, "Address3", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Address3", ACTCompany.Address3, False)
        End If

        If Trim(ACTCompany.City) <> "" And (GetData(Company, "City", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "City", ACTCompany.City, False)
        End If

        If Trim(ACTCompany.State) <> "" And (GetData(Company, "State", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "State", ACTCompany.State, False)
        End If

        If Trim(ACTCompany.Zip) <> "" And (GetData(Company, "Zip", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Zip", ACTCompany.Zip, False)
        End If

        If Trim(ACTCompany.Phone) <> "" And (GetData(Company, "Phone", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Phone", ACTCompany.Phone, False)
        End If

        If Trim(ACTCompany.Website) <> "" And (GetData(Company, "Website", False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Website", ACTCompany.Website, False)
        End If

        ' Extra fields are matched by index, Fields(i) with Values(i), for FieldCount entries.
        ' Those counts must agree, or the loop runs past the arrays or skips entries.
        If Not ACTCompany.Fields Is Nothing Then
            Dim i As Integer
            For i = 0 To ACTCompany.FieldCount - 1
                If ACTCompany.EditDate <> "" Then
                    'Outlook/Act onsync
                    If ACTCompany.Values(i) <> "" And (GetData(Company, ACTCompany.Fields(i), False, False, True) = "" Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
                        SetData(Company, ACTCompany.Fields(i), ACTCompany.Values(i), False)
                    End If
                ElseIf ACTCompany.Values(i) <> "" And GetData(Company, ACTCompany.Fields(i), False, False, True) = "" Then
                    SetData(Company, ACTCompany.Fields(i), ACTCompany.Values(i), False)
                End If

            Next
        End If
        ' All the SetData changes above are saved together by this single Update, so nothing is
        ' saved if the method throws earlier.
        Company.Update() 'Go
        Return Company
    End Function

#End Region

End Module
