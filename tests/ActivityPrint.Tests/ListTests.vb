Imports Act.Framework.Activities
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Xunit

''' <summary>Activities and histories in a time span, record manager and sort helpers.</summary>
Public Class ListTests
    ''' <summary>
    ''' Saves an activity of the named type owned by the current user; the timeless flag is set
    ''' before Update so the saved record carries it.
    ''' </summary>
    Private Shared Sub Schedule(ByVal Fw As Act.Framework.ActFramework, ByVal Regarding As String, ByVal Start As Date, ByVal [End] As Date, Optional ByVal Type As String = "Meeting", Optional ByVal Timeless As Boolean = False)
        Dim T = Fw.Activities.CreateActivity(Fw.Activities.GetActivityType(Type), Start, [End], Fw.CurrentUser.ID)
        T.Regarding = Regarding
        T.IsTimeless = Timeless
        T.Update()
    End Sub

    Private Shared Sub Record(ByVal Fw As Act.Framework.ActFramework, ByVal Regarding As String, ByVal Type As String, ByVal Start As Date, ByVal [End] As Date, ByVal Contact As Contact, Optional ByVal Co As Company = Nothing, Optional ByVal Grp As Group = Nothing)
        ' When Contact is Nothing, an empty contact list is passed, as for a group-only history.
        ' It has no manager and is not private, and companies and groups are set afterwards,
        ' before the one Update.
        Dim H = Fw.Histories.CreateHistory(New ContactList(If(Contact Is Nothing, {}, {Contact})), Guid.Empty, Fw.Histories.GetHistoryType(Type), False, Start, [End], Regarding, "", Nothing)
        If Co IsNot Nothing Then H.CompanyList = New CompanyList({Co})
        If Grp IsNot Nothing Then H.GroupList = New GroupList({Grp})
        H.Update()
    End Sub

    Private Shared Function Activities(ByVal StartDT As Date, ByVal EndDT As Date, Optional ByVal Fields() As ActivityField = Nothing, Optional ByVal Values() As Object = Nothing) As String
        ' Joining the Regarding texts with commas lets one string check cover both which
        ' activities came back and their order. Fields and Values are passed through as the
        ' filter.
        Return String.Join(",", ActivityPrint.ACTGetActivities(StartDT, EndDT, Fields, Values).Select(Function(a) a.Regarding))
    End Function

    Private Shared Function Histories(ByVal StartDT As Date, ByVal EndDT As Date, ByVal Kind As String, Optional ByVal Types() As HistoryType = Nothing) As String
        ' Does the same for histories, reading the REGARDING field; Kind names the record kind the
        ' histories are linked to.
        Return String.Join(",", ActivityPrint.ACTGetHistories(StartDT, EndDT, Kind, Types).Cast(Of History)().Select(Function(h) h.Values("REGARDING")))
    End Function

    <Fact>
    Public Sub ListsTheActivitiesThatOverlapTheSpanInOrder()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Schedule(Fw, "Review", #3/5/2024 9:00:00 AM#, #3/5/2024 10:00:00 AM#)
            Schedule(Fw, "Standup", #3/5/2024 8:00:00 AM#, #3/5/2024 9:30:00 AM#, "Call")
            Schedule(Fw, "Lunch", #3/5/2024 12:00:00 PM#, #3/5/2024 1:00:00 PM#)
            Schedule(Fw, "Tomorrow", #3/6/2024 9:00:00 AM#, #3/6/2024 10:00:00 AM#)
            ' From 8:30 to 11:00, Standup (8:00–9:30) overlaps the start and Review (9:00–10:00)
            ' lies inside, while Lunch and Tomorrow fall outside.
            Dim Found = ActivityPrint.ACTGetActivities(#3/5/2024 8:30:00 AM#, #3/5/2024 11:00:00 AM#)
            ' Results are ordered by start time, so Standup comes first although Review was
            ' scheduled first.
            Assert.Equal({"Standup", "Review"}, Found.Select(Function(a) a.Regarding))
            Assert.All(Found, Sub(a) Assert.Contains(a, Fw.Store.RecordsOf("Activity")))
            ' Filtering on the Meeting type drops Standup, which is a Call.
            Assert.Equal("Review", Activities(#3/5/2024 8:30:00 AM#, #3/5/2024 11:00:00 AM#, {ActivityField.ActivityType}, {"Meeting"}))
        End Using
    End Sub

    <Fact>
    Public Sub OverlapCountsTouchingEndsAndTimelessActivitiesAsMidnight()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Schedule(Fw, "Spans", #3/5/2024 8:00:00 AM#, #3/5/2024 2:00:00 PM#)
            Schedule(Fw, "EndsAtStart", #3/5/2024 9:00:00 AM#, #3/5/2024 10:00:00 AM#)
            Schedule(Fw, "EndsJustBefore", #3/5/2024 9:00:00 AM#, #3/5/2024 9:59:59 AM#)
            Schedule(Fw, "Timeless", #3/5/2024 11:00:00 AM#, #3/5/2024 11:30:00 AM#, Timeless:=True)
            Schedule(Fw, "StartsAtEnd", #3/5/2024 12:00:00 PM#, #3/5/2024 1:00:00 PM#)
            Schedule(Fw, "StartsJustAfter", #3/5/2024 12:00:01 PM#, #3/5/2024 1:00:00 PM#)
            ' Between 10:00 and 12:00 the ends count as inside: EndsAtStart ends at 10:00 and
            ' StartsAtEnd starts at 12:00, but 9:59:59 and 12:00:01 do not. Timeless, though
            ' booked at 11:00, is missing because it counts at midnight.
            Assert.Equal("Spans,EndsAtStart,StartsAtEnd", Activities(#3/5/2024 10:00:00 AM#, #3/5/2024 12:00:00 PM#))
            ' From midnight to 8:00, Spans is in by touching 8:00 and Timeless by counting at
            ' midnight.
            Assert.Equal("Spans,Timeless", Activities(#3/5/2024#, #3/5/2024 8:00:00 AM#))
        End Using
    End Sub

    <Fact>
    Public Sub ListsTheHistoriesOfContactsCompaniesAndGroups()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Dim Ann = ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Ann Lee"})
            Dim Co = Fw.Companies.CreateCompany()
            Co.Update()
            Dim Team = Fw.Groups.CreateGroup()
            Team.Update()
            Record(Fw, "Call", "Call Completed", #3/5/2024 9:00:00 AM#, #3/5/2024 9:30:00 AM#, Ann)
            Record(Fw, "Meet", "Meeting Held", #3/5/2024 2:00:00 PM#, #3/5/2024 3:00:00 PM#, Ann, Co)
            Record(Fw, "Old", "Call Completed", #2/1/2024 9:00:00 AM#, #2/1/2024 9:30:00 AM#, Ann, Co)
            Record(Fw, "Todo", "To-Do Done", #3/5/2024 11:00:00 AM#, #3/5/2024 11:15:00 AM#, Nothing, Grp:=Team)
            ' Kind is matched without regard to case; Old belongs to Ann but lies outside the day.
            Assert.Equal("Call,Meet", Histories(#3/5/2024#, #3/6/2024#, "contact"))
            ' Only histories linked to a company count, so Call, which has just a contact, is left
            ' out.
            Assert.Equal("Meet", Histories(#3/5/2024#, #3/6/2024#, "Company"))
            Assert.Equal("Todo", Histories(#3/5/2024#, #3/6/2024#, "GROUP"))
            ' A type list narrows the kind's histories to those types.
            Assert.Equal("Meet", Histories(#3/5/2024#, #3/6/2024#, "Contact", {Fw.Histories.GetHistoryType("Meeting Held")}))
        End Using
    End Sub

    <Fact>
    Public Sub HistoriesAreFilteredByTypeAndInclusiveTime()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Dim Ann = ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Ann Lee"})
            Record(Fw, "Both", "E-mail Sent", #3/5/2024 8:00:00 AM#, #3/5/2024 8:30:00 AM#, Ann)
            Record(Fw, "EndsBefore", "Call Completed", #3/5/2024 9:00:00 AM#, #3/5/2024 9:59:00 AM#, Ann)
            Record(Fw, "EndsAtStart", "Call Completed", #3/5/2024 9:00:01 AM#, #3/5/2024 10:00:00 AM#, Ann)
            Record(Fw, "WrongType", "E-mail Sent", #3/5/2024 10:30:00 AM#, #3/5/2024 11:00:00 AM#, Ann)
            Record(Fw, "StartsAtEnd", "Meeting Held", #3/5/2024 12:00:00 PM#, #3/5/2024 12:30:00 PM#, Ann)
            Record(Fw, "StartsAfter", "Meeting Held", #3/5/2024 12:01:00 PM#, #3/5/2024 12:30:00 PM#, Ann)
            Dim Types = {Fw.Histories.GetHistoryType("Call Completed"), Fw.Histories.GetHistoryType("Meeting Held")}
            ' Both ends are inclusive: EndsAtStart (ending 10:00) and StartsAtEnd (starting 12:00)
            ' are kept, while EndsBefore (9:59) and StartsAfter (12:01) are not. WrongType is
            ' dropped by the type list.
            Assert.Equal("EndsAtStart,StartsAtEnd", Histories(#3/5/2024 10:00:00 AM#, #3/5/2024 12:00:00 PM#, "Contact", Types))
            ' With no type list, every type in the span is returned, so WrongType comes back.
            Assert.Equal("EndsAtStart,WrongType,StartsAtEnd", Histories(#3/5/2024 10:00:00 AM#, #3/5/2024 12:00:00 PM#, "Contact"))
            ' No history here is linked to an opportunity, so the result is empty.
            Assert.Equal("", Histories(#3/5/2024#, #3/6/2024#, "Opportunity"))
        End Using
    End Sub

    <Fact>
    Public Sub RecordManagerIDAndSortCriteriaThatOrderALookup()
        Using TheHost As New Host()
            Dim Fw = TheHost.Framework
            Dim Pat = Fw.Users.GetUser("pat")
            ' Only the display name or the words Current User are matched; the log-on name and an
            ' unknown name both give Guid.Empty.
            Assert.Equal({Fw.CurrentUser.ID, Pat.ID, Guid.Empty, Guid.Empty}, {"Current User", "Pat Morgan", "pat", "nobody"}.Select(AddressOf ActivityPrint.ACTGetRecordManagerID))
            ' Reason, Competitor, Referred By, Name; each further key breaks a tie of the ones before.
            For Each Row In {"P B A A A", "Q A B A A", "X A A B A", "Y A A A B", "Z A A A A"}
                ' Each row holds the label kept in Details, then Reason, Competitor, the Source
                ' value that Referred By sorts on, and the name suffix.
                Dim v = Row.Split(" "c)
                Dim Opp = Fw.Opportunities.CreateOpportunity("Opp " & v(4), OpportunityStatus.Open, Fw.StageManager.ActiveProcesses(0).Stages(0), #5/1/2024#, False)
                Opp.Details = v(0)
                Opp.Reason = v(1)
                Opp.Competitor = v(2)
                Opp.Source = v(3)
                Opp.Update()
            Next
            ' Only names starting with Opp match, so just these five come back, in criteria order,
            ' read off as their Details letters.
            Dim Sorted = Function(Sort As Act.Shared.Collections.SortCriteria()) String.Join("", ActivityPrint.ACTGetOpportunities({"Opportunity Name"}, {"Opp"}, {LogicalOperator.None}, {OperatorEnum.StartsWith}, {0}, {0}, Sort).Select(Function(o) o.Details))
            ' The last argument names the record kind; the others are sort fields. By Reason, P
            ' (B) goes last; Competitor then puts Q (B) before it. X, Y and Z still tie and keep
            ' the order they were created, giving XYZQP.
            Assert.Equal("XYZQP", Sorted(ActivityPrint.ACTGetSortCriteria("Reason", "Competitor", "Opportunity")))
            ' Adding Referred By moves X (B) behind Y and Z, giving YZXQP.
            Assert.Equal("YZXQP", Sorted(ActivityPrint.ACTGetSortCriteria("Reason", "Competitor", "Referred By", "Opportunity")))
            ' Adding the name puts Y (Opp B) behind Z (Opp A), giving ZYXQP.
            Assert.Equal("ZYXQP", Sorted(ActivityPrint.ACTGetSortCriteria("Reason", "Competitor", "Referred By", "Opportunity Name", "Opportunity")))
        End Using
    End Sub
End Class
