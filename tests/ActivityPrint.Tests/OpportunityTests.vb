Imports Act.Framework.Companies
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Xunit

''' <summary>Create an opportunity, find opportunities.</summary>
Public Class OpportunityTests
    ''' <summary>The named form with the usual defaults; Process/Stage/Status/Manager/User1/Name vary.</summary>
    Private Shared Function Create(ByVal Name As String, Optional ByVal Status As String = "Open", Optional ByVal Process As String = "Standard Sales", Optional ByVal Stage As String = "Qualified", Optional ByVal Manager As String = "chris", Optional ByVal User1 As String = "") As Opportunity
        ' The positional arguments are: no contact or companies, name, probability 50, status,
        ' open and close dates, not private, process, stage, amount 100, six empty product arrays,
        ' the manager, details "D", User1, and blank remaining fields. That "D" is why every
        ' expected Details value in the name theory ends in "D".
        Return ActivityPrint.ACTCreateOpportunity(Nothing, Nothing, Nothing, Name, 50, Status, #3/1/2024#, #4/1/2024#, False, Process, Stage, 100, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                  Manager, "D", User1, "", "", "", "", "", "", "", "", "", "")
    End Function

    Private Shared Function StageOf(ByVal Opp As Opportunity) As String
        ' Gives "process/stage" so that one string can check both where the opportunity landed.
        Return Opp.Stage.Owner.Name & "/" & Opp.Stage.Name
    End Function

    ''' <summary>A saved opportunity made straight through the framework.</summary>
    Private Shared Function Saved(ByVal Fw As Act.Framework.ActFramework, ByVal Name As String, ByVal Reason As String, Optional ByVal Probability As Integer = 0, Optional ByVal IsPrivate As Boolean = False) As Opportunity
        ' Created directly in the first stage of the first active process, bypassing
        ' ActivityPrint's name and stage handling.
        Dim Opp = Fw.Opportunities.CreateOpportunity(Name, OpportunityStatus.Open, Fw.StageManager.ActiveProcesses(0).Stages(0), #5/1/2024#, IsPrivate)
        Opp.Reason = Reason
        Opp.Probability = Probability
        ' Update saves the reason and probability along with the record.
        Opp.Update()
        Return Opp
    End Function

    Private Shared Function Names(ByVal Opps As IEnumerable(Of Opportunity)) As String
        ' The names are sorted so the check does not depend on the order the lookup returns.
        Return String.Join(",", Opps.Select(Function(o) o.Values("NAME")).OrderBy(Function(n) n))
    End Function

    <Fact>
    Public Sub CreatesAnOpportunityInTheNamedStageWithProductsStatusManagerAndFields()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Dim Buyer = ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Ann Lee"})
            Dim Co = Fw.Companies.CreateCompany()
            Co.Name = "Acme"
            Co.Update()
            ' The process "service renewal" and the stage "QUOTE" are matched ignoring case.
            ' "Closed - won" becomes the status Won, and the login "pat" becomes the manager's
            ' display name. The six parallel arrays give product names, item numbers, quantities,
            ' prices and discounts.
            Dim Opp = ActivityPrint.ACTCreateOpportunity(Buyer, Nothing, New CompanyList({Co}), "Spring order", 60, "Closed - won", #3/1/2024#, #4/15/2024#, False, "service renewal", "QUOTE", 1234.5,
                                                         {"Widget", "Service Plan"}, {"W-100", "S-200"}, {"3", "1"}, {"10", "40"}, {"25", "120"}, {"0", "5"},
                                                         "pat", "Call back in May", "Blue", "North", "", "", "", "", "", "", "Budget", "Web Site", "Rival Inc")
            Assert.Contains(Opp, Fw.Store.RecordsOf("Opportunity"))
            Assert.Equal("Service Renewal/Quote", StageOf(Opp))
            Assert.Equal("Won", Opp.Values("STATUS"))
            ' The strings "3", "25" and "0" arrive as numbers on each product, pairing array
            ' entries by index.
            Assert.Equal({"Widget W-100 3x25-0", "Service Plan S-200 1x120-5"}, Opp.Products.Select(Function(p) p.Name & " " & p.ItemNumber & " " & p.Quantity & "x" & p.Price & "-" & p.Discount))
            Assert.Equal("Pat Morgan", Opp.Values("RECORDMANAGER"))
            Assert.Equal({"Blue", "North"}, {Opp.User1, Opp.User2})
            ' The amount is stored as a Decimal.
            Assert.Equal(1234.5D, Opp.Amount)
            Assert.Equal(#3/1/2024#, Opp.OpenDate)
            Assert.Equal({"Call back in May", "Budget", "Web Site", "Rival Inc"}, {Opp.Details, Opp.Reason, Opp.Source, Opp.Competitor})
            Assert.Equal({Buyer}, Opp.GetContacts(Nothing))
            Assert.Equal({Co}, Opp.CompanyLinks)
        End Using
    End Sub

    ''' <summary>
    ''' Rows: a process and stage that both match, ignoring case, are used. A stage missing from its
    ''' process, an unknown process, or no stage falls back to Standard Sales' first stage. An empty
    ''' process takes the first process that has the stage, and Nothing takes the last.
    ''' </summary>
    <Theory>
    <InlineData("standard sales", "PROPOSAL", "Standard Sales/Proposal")>
    <InlineData("Service Renewal", "Proposal", "Standard Sales/Initial Contact")>
    <InlineData("Old Sales", "Lead", "Standard Sales/Initial Contact")>
    <InlineData("Extra Sales", Nothing, "Standard Sales/Initial Contact")>
    <InlineData("", "quote", "Service Renewal/Quote")>
    <InlineData(Nothing, "quote", "Extra Sales/Quote")>
    Public Sub StageIsFoundByProcessAndStageNameElseTheFirstStage(ByVal Process As String, ByVal Stage As String, ByVal Expected As String)
        Using TheHost As New Host()
            ' A second active process with a "Quote" stage: an empty process takes the first, Nothing the last.
            TheHost.Framework.StageManager.Processes.Add(New Process("Extra Sales", True, {"Quote"}))
            Assert.Equal(Expected, StageOf(Create("Deal", Process:=Process, Stage:=Stage)))
        End Using
    End Sub

    ''' <summary>
    ''' Rows: Nothing becomes "New Opportunity", and a trailing "-" is dropped. A name longer than
    ''' 65 characters is split at a "-" or ":", with the separator dropped and the rest put before
    ''' the details on its own line. With no separator, the first 65 characters are kept and the
    ''' remaining 5 go to the details.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, "New Opportunity", "D")>
    <InlineData("Quick deal-", "Quick deal", "D")>
    <InlineData("Annual maintenance contract for the northern region warehouses - renewal of 2024", "Annual maintenance contract for the northern region warehouses ", " renewal of 2024" & vbCrLf & "D")>
    <InlineData("Annual maintenance contract for the northern region warehouses: renewal of 2024", "Annual maintenance contract for the northern region warehouses", " renewal of 2024" & vbCrLf & "D")>
    <InlineData("abcdefghijabcdefghijabcdefghijabcdefghijabcdefghijabcdefghijabcdefghij", "abcdefghijabcdefghijabcdefghijabcdefghijabcdefghijabcdefghijabcde", "fghij" & vbCrLf & "D")>
    Public Sub NameIsDefaultedTrimmedOrSplitIntoTheDetails(ByVal Name As String, ByVal ExpectedName As String, ByVal ExpectedDetails As String)
        Using TheHost As New Host()
            Dim Opp = Create(Name)
            Assert.Equal(ExpectedName, Opp.Values("NAME"))
            Assert.Equal(ExpectedDetails, Opp.Details)
        End Using
    End Sub

    <Fact>
    Public Sub StatusByWordManagerFallsBackToTheUserAndUserFieldsAreCut()
        Using TheHost As New Host()
            ' Expected mapping: "Closed - won" → Won, "LOST" → Lost, "Inactive" → Active. "open,
            ' not won", Nothing and "pending" all → Open.
            Dim Statuses = {"Closed - won", "LOST", "Inactive", "open, not won", Nothing, "pending"}
            Assert.Equal({"Won", "Lost", "Active", "Open", "Open", "Open"}, Statuses.Select(Function(s) Create("Deal", Status:=s).Values("STATUS")))
            ' An unknown manager name falls back to a user's name instead of failing, and a
            ' 60-character User1 is cut to 50 characters.
            Dim Opp = Create("Deal", Manager:="nobody", User1:=New String("x"c, 60))
            Assert.Equal("Chris Taylor", Opp.Values("RECORDMANAGER"))
            Assert.Equal(New String("x"c, 50), Opp.User1)
        End Using
    End Sub

    <Fact>
    Public Sub IndexFormTakesProcessAndStageByIndexAndLinksTheRecord()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Dim Buyer = ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Ann Lee"})
            Dim Products = Fw.Store.RecordsOf("Product").Cast(Of Product)().ToArray()
            ' The index form takes zero-based indexes: process 1 (Service Renewal), stage 2
            ' (Renewed). Quantities pair with the products by position, and the prices come from
            ' the products themselves.
            Dim Opp = ActivityPrint.ACTCreateOpportunity(Buyer, "Renewal", 70, #6/30/2024#, True, 1, 2, 480, Products, {2.0, 3.0}, "Pat Morgan")
            Assert.Contains(Opp, Fw.Store.RecordsOf("Opportunity"))
            Assert.Equal("Service Renewal/Renewed", StageOf(Opp))
            Assert.Equal({Buyer}, Opp.GetContacts(Nothing))
            Assert.Equal(70, Opp.Probability)
            Assert.Equal({"Widget 2x25", "Service Plan 3x120"}, Opp.Products.Select(Function(p) p.Name & " " & p.Quantity & "x" & CDbl(p.Price)))
            Assert.Equal("Pat Morgan", Opp.Values("RECORDMANAGER"))
            Assert.Equal(480D, Opp.Amount)
            Assert.Equal(True, Opp.Values("ISPRIVATE"))
            ' Nothing to link to: the short create, without the link and the probability.
            Dim Loose = ActivityPrint.ACTCreateOpportunity(Nothing, "Loose", 70, #6/30/2024#, False, 0, 1, 0)
            Assert.Equal("Standard Sales/Qualified", StageOf(Loose))
            Assert.Equal(0, Loose.Probability)
            Assert.Empty(Loose.GetContacts(Nothing))
            ' An index out of range (the inactive process is not counted) throws before anything is saved.
            Assert.Throws(Of IndexOutOfRangeException)(Function() ActivityPrint.ACTCreateOpportunity(Buyer, "X", 0, #6/30/2024#, False, 2, 0, 0))
            ' Stage index 5 does not exist in process 0.
            Assert.Throws(Of IndexOutOfRangeException)(Function() ActivityPrint.ACTCreateOpportunity(Buyer, "X", 0, #6/30/2024#, False, 0, 5, 0))
            ' Only the two successful creates were saved; the throwing calls left nothing behind.
            Assert.Equal(2, Fw.Store.RecordsOf("Opportunity").Count)
        End Using
    End Sub

    <Fact>
    Public Sub FindsOpportunitiesByCriteriaAndByFieldValues()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Saved(Fw, "Spring widgets", "Price", 40)
            Saved(Fw, "Spring service", "Timing", 60)
            Saved(Fw, "Spring parts", "Timing", 20)
            Saved(Fw, "Autumn widgets", "Price", 80)
            ' Name starts with Spring And (Reason = Price Or Probability > 50)
            Dim Found = ActivityPrint.ACTGetOpportunities({"Opportunity Name", "Reason", "Probability"}, {"Spring", "Price", "50"},
                                                          {LogicalOperator.And, LogicalOperator.Or, LogicalOperator.None},
                                                          {OperatorEnum.StartsWith, OperatorEnum.Equal, OperatorEnum.GreaterThan}, {0, 1, 0}, {0, 0, 1})
            ' Name starts with Spring And (Reason = Price Or Probability > 50). Spring widgets
            ' matches on Price and Spring service on 60. Spring parts fails both, and Autumn fails
            ' the name.
            Assert.Equal("Spring service,Spring widgets", Names(Found))
            ' The two-array form requires every field to equal its value.
            Assert.Equal("Autumn widgets", Names(ActivityPrint.ACTGetOpportunities({"Reason", "Opportunity Name"}, {"Price", "Autumn widgets"})))
            ' Nothing for both arrays returns all four opportunities.
            Assert.Equal(4, ActivityPrint.ACTGetOpportunities(Nothing, Nothing).Length)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyValuesAndTheDataOperatorsLookForEmptyOrFilledFields()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Saved(Fw, "A", "Price")
            ' B stores an empty reason and C stores Nothing; both must count as having no data.
            Saved(Fw, "B", "")
            Saved(Fw, "C", Nothing)
            ' Returns the operator left in the array as well as the names, so each check can see
            ' whether the call rewrote it.
            Dim Find = Function(Value As Object, Op As OperatorEnum) As Tuple(Of String, OperatorEnum)
                           Dim Ops = {Op}
                           Dim Found = ActivityPrint.ACTGetOpportunities({"Reason"}, {Value}, {LogicalOperator.None}, Ops, {0}, {0})
                           Return Tuple.Create(Names(Found), Ops(0))
                       End Function
            ' An empty value turns the operator into "does not contain data" (NotEqual into "contains data"), in the caller's array too.
            Assert.Equal(Tuple.Create("B,C", CType(101, OperatorEnum)), Find("", OperatorEnum.Equal))
            ' A Nothing value with NotEqual is rewritten to 100 and keeps only A.
            Assert.Equal(Tuple.Create("A", CType(100, OperatorEnum)), Find(Nothing, OperatorEnum.NotEqual))
            ' With 100 or 101 passed directly, the value is ignored and the operator is left
            ' unchanged.
            Assert.Equal(Tuple.Create("A", CType(100, OperatorEnum)), Find("ignored", CType(100, OperatorEnum)))
            Assert.Equal(Tuple.Create("B,C", CType(101, OperatorEnum)), Find("ignored", CType(101, OperatorEnum)))
            ' A blank field name returns Nothing instead of a list.
            Assert.Null(ActivityPrint.ACTGetOpportunities({" "}, {"x"}, {LogicalOperator.None}, {OperatorEnum.Equal}, {0}, {0}))
        End Using
    End Sub

    <Fact>
    Public Sub YesNoNumberAndDateValuesAreComparedInTheFieldsForm()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Saved(Fw, "A", "", 40, True).OpenDate = #5/1/2024#
            ' B has probability 60 and is not private, which the probability and yes/no checks
            ' below rely on.
            Dim B = Saved(Fw, "B", "", 60)
            ' B's open date carries 8:00 AM, to test the time being dropped.
            B.OpenDate = #5/2/2024 8:00:00 AM#
            ' Runs one criterion with no join, reusing Names for a sorted result.
            Dim Find = Function(Field As String, Values As Object(), Op As OperatorEnum) Names(ActivityPrint.ACTGetOpportunities({Field}, Values, {LogicalOperator.None}, {Op}, {0}, {0}))
            Dim YesNo As Object() = {"yes"}
            ' No message text may be produced by any of the conversions inside.
            Assert.Empty(Host.Dismissed(Sub()
                                            ' A yes/no value becomes True/False, also in the caller's array.
                                            Assert.Equal("A", Find("Private", YesNo, OperatorEnum.Equal))
                                            ' The caller's array now holds ValueEnum.True instead
                                            ' of "yes".
                                            Assert.Equal(ValueEnum.True, YesNo(0))
                                            ' A number from a database column: 1 is yes, whatever its type.
                                            Assert.Equal("A", Find("Private", {1L}, OperatorEnum.Equal))
                                            ' Only B's probability, 60, is above 50.
                                            Assert.Equal("B", Find("Probability", {50}, OperatorEnum.GreaterThan))
                                            ' A date is sent without its time, so 9:00 on the day matches 8:00.
                                            Assert.Equal("B", Find("Open Date", {#5/2/2024 9:00:00 AM#}, OperatorEnum.Equal))
                                        End Sub))
        End Using
    End Sub
End Class
