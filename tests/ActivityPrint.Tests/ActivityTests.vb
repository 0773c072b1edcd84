Imports System.IO
Imports Act.Framework.Activities
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Xunit

''' <summary>Schedule an activity.</summary>
Public Class ActivityTests
    ''' <summary>
    ''' Fixed start time shared by every test, so expected occurrence times can be built as offsets
    ''' from it, such as Start.AddHours(1) for a one-hour meeting.
    ''' </summary>
    Private Shared ReadOnly Start As New Date(2024, 5, 6, 14, 0, 0)

    ''' <summary>
    ''' Returns every record of kind "Activity" in the framework's store, in store order. Several
    ''' tests index into this list, so the order in which activities were created decides which
    ''' element each assertion reads.
    ''' </summary>
    Private Shared Function Saved(ByVal TheHost As Host) As List(Of Activity)
        Return TheHost.Framework.Store.RecordsOf("Activity").Cast(Of Activity)().ToList()
    End Function

    <Fact>
    Public Sub SchedulesAnActivityForSeveralContactsWithAFile()
        Using TheHost As New Host()
            ' People returns a contact list for the given full names; those contacts are the
            ' attendees passed to ACTCreateActivity.
            Dim Contacts = HistoryTests.People(TheHost, "Ann Lee", "Bob Ray")
            Dim Co = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            Dim Grp = ActivityPrint.ACTCreateGroup(New ActivityPrint.ACTGroup() With {.Name = "Board"})
            Dim Bytes = New Byte() {1, 2, 3}
            Dim Done As Boolean
            ' Host.Dismissed runs the call and returns the texts of the message boxes it
            ' dismissed. An empty result means the call showed no error. The positional flags
            ' after "Plan" are timeless False, alarm True, lead 15; the True after "Agenda" is
            ' private. The later assertions check each of these.
            Assert.Empty(Host.Dismissed(Sub() Done = ActivityPrint.ACTCreateActivity(Contacts, Start, Start.AddHours(1), TheHost.Framework.Activities.GetActivityType("Meeting"), "Plan", False, True, 15, "Agenda", True,
                                                                                   "High", "Room 2", "pat morgan", Bytes, "agenda.txt", New CompanyList({Co}), New GroupList({Grp}))))
            Assert.True(Done)
            ' Assert.Single checks that exactly one activity was stored and returns it.
            Dim Appt = Assert.Single(Saved(TheHost))
            Assert.Equal(Contacts, Appt.ActivityContacts)
            ' Type and priority are matched by their names, so "Meeting" and "High" must resolve
            ' to the framework's own objects.
            Assert.Equal({"Meeting", "High", "Plan", "Agenda", "Room 2"}, {Appt.Type.Name, Appt.Priority.Name, Appt.Regarding, Appt.Details, Appt.Location})
            Assert.Equal({Start, Start.AddHours(1)}, {Appt.OccurTime, Appt.OccurEndTime})
            ' The order in the array pairs with the flags passed above: alarm True, private True,
            ' timeless False.
            Assert.Equal({True, True, False}, {Appt.IsAlarmed, Appt.IsPrivate, Appt.IsTimeless})
            Assert.Equal(15, Appt.LeadMinutes)
            ' The record manager is found by display name in any case; the activity is on that user's calendar.
            Assert.Equal(TheHost.Framework.Users.GetUser("pat").ID, Appt.ScheduledForID)
            Assert.Equal({Co}, Appt.CompanyLinks)
            Assert.Equal({Grp}, Appt.GroupLinks)
            Assert.Equal("agenda.txt", Appt.Attachment.DisplayName)
            ' The attachment holds the bytes passed in, so a temporary file was written from
            ' FileBytes.
            Assert.Equal(Bytes, File.ReadAllBytes(Appt.Attachment.FilePath))
            ' Removes the temporary file so files do not pile up across runs.
            File.Delete(Appt.Attachment.SourcePath)
        End Using
    End Sub

    <Fact>
    Public Sub CleansTheFileNameAndNeverOverwritesATempFile()
        Using TheHost As New Host()
            Dim Contacts = HistoryTests.People(TheHost, "Ann Lee")
            ' A GUID-based name makes the temporary file unique to this run, so the " - 1" suffix
            ' asserted below can only come from the second save in this loop.
            Dim Name = "n" & Guid.NewGuid().ToString("N")
            For Each Content In {"first", "second"}
                ' Both saves use the same file name, which holds characters not allowed in a path.
                Assert.Empty(Host.Dismissed(Sub() ActivityPrint.ACTCreateActivity(Contacts, Start, Start, Nothing, "File", FileBytes:=Text.Encoding.ASCII.GetBytes(Content), FileName:="a/b:c?" & Name & ".txt")))
            Next
            Dim Files = Saved(TheHost).Select(Function(a) a.Attachment).ToList()
            ' The display name keeps the name as given, with "/", ":" and "?" still in it.
            Assert.Equal({"a/b:c?" & Name & ".txt", "a/b:c?" & Name & ".txt"}, Files.Select(Function(f) f.DisplayName))
            ' The path on disk has those characters removed: "a/b:c?" becomes "abc".
            Assert.EndsWith("abc" & Name & ".txt", Files(0).SourcePath)
            ' The second file with the same cleaned name gets " - 1" before the extension instead
            ' of replacing the first.
            Assert.EndsWith("abc" & Name & " - 1.txt", Files(1).SourcePath)
            ' Reading both contents back proves that the first file was not overwritten.
            Assert.Equal({"first", "second"}, Files.Select(Function(f) File.ReadAllText(f.SourcePath)))
            Files.ForEach(Sub(f) File.Delete(f.SourcePath))
        End Using
    End Sub

    <Fact>
    Public Sub FillsInTheTypeAttendeeAndOrganizerAndKeepsTheDefaultPriority()
        Using TheHost As New Host()
            ' People with no names gives an empty contact list.
            Dim NoContacts = HistoryTests.People(TheHost)
            ' The typed Nothing locals make the call pick the overload that takes CompanyList,
            ' GroupList and ActivityType before the dates.
            Dim NoCompanies As CompanyList = Nothing
            Dim NoGroups As GroupList = Nothing
            Dim NoType As ActivityType = Nothing
            Dim Done As Boolean
            ' No type gives a To-Do. "Urgent" is no known priority, so the default "Low" stays. "
            ' PAT ", with spaces and capitals, still finds the user, who becomes the organizer.
            ' With no contacts, the current user's own record becomes the single attendee.
            Assert.Empty(Host.Dismissed(Sub() Done = ActivityPrint.ACTCreateActivity(NoContacts, NoCompanies, NoGroups, Start, Start.AddMinutes(30), NoType, "Call back",
                                                                                   ScheduledFor:=" PAT ", Priority:="Urgent", Location:="Desk")))
            Assert.True(Done)
            Dim Appt = Assert.Single(Saved(TheHost))
            Assert.Equal({"To-Do", "Low", "Call back", "Desk"}, {Appt.Type.Name, Appt.Priority.Name, Appt.Regarding, Appt.Location})
            Assert.Equal(TheHost.Framework.Users.GetUser("pat").ID, Appt.Organizer.Key)
            Assert.Equal(TheHost.Framework.CurrentUser.MyRecord, Assert.Single(Appt.ActivityContacts).ID)
            Assert.Empty(Appt.CompanyLinks)
            ' Without ScheduledFor the record manager (by name or logon) organizes it and is its record manager.
            Assert.True(ActivityPrint.ACTCreateActivity(NoContacts, NoCompanies, NoGroups, Start, Start, NoType, "Follow up", RecordManager:="pat"))
            ' Index 1 is the second activity saved in this test; the user's ID must be both its
            ' organizer and its creator.
            Dim Pat = TheHost.Framework.Users.GetUser("pat").ID
            Assert.Equal({Pat, Pat}, {Saved(TheHost)(1).Organizer.Key, Saved(TheHost)(1).CreateUserID})
        End Using
    End Sub

    <Fact>
    Public Sub SchedulesOnTheCalendarOfTheUserWithExactlyThatName()
        Using TheHost As New Host()
            Dim Contacts = HistoryTests.People(TheHost, "Ann Lee", "Bob Ray")
            Dim Type = TheHost.Framework.Activities.GetActivityType("Call")
            ' In this overload the sixth argument names the user whose calendar is used, and the
            ' exact display name succeeds.
            Assert.True(ActivityPrint.ACTCreateActivity(Contacts, Start, Start.AddMinutes(10), Type, "Ring", "Pat Morgan", True, True, 5, "Ask"))
            ' Done starts True, so the False below proves the call itself returned False.
            Dim Done As Boolean = True
            ' The same name in lower case fails in this overload, unlike the overload used by the
            ' first test.
            Dim Texts = Host.Dismissed(Sub() Done = ActivityPrint.ACTCreateActivity(Contacts, Start, Start, Type, "Ring", "pat morgan"))
            Assert.False(Done)
            ' The failure is reported in one message box: the method's name with two spaces, and
            ' the text ends with the failing step.
            Assert.StartsWith("ACTCreateActivity:  ", Assert.Single(Texts))
            Assert.EndsWith("Error occurred while Calling CreateActivity", Texts(0))
            ' Only the first call stored an activity; the failed call wrote nothing.
            Dim Appt = Assert.Single(Saved(TheHost))
            Assert.Equal(TheHost.Framework.Users.GetUser("pat").ID, Appt.ScheduledForID)
            Assert.Equal(Contacts, Appt.ActivityContacts)
            Assert.Equal({"Call", "Ring", "Ask"}, {Appt.Type.Name, Appt.Regarding, Appt.Details})
            Assert.Equal({True, True}, {Appt.IsTimeless, Appt.IsAlarmed})
            Assert.Equal(5, Appt.LeadMinutes)
        End Using
    End Sub

    <Fact>
    Public Sub StandardTypeFormSetsTheCreatorByNameAndFailsForAnUnknownOne()
        Using TheHost As New Host()
            Dim Ann = HistoryTests.People(TheHost, "Ann Lee")(0)
            Assert.True(ActivityPrint.ACTCreateActivity(Ann, Start, Start.AddHours(2), StandardActivityType.ToDo, "Write", True, False, 30, "Report", "pat"))
            ' An unknown record manager makes the call return False and store nothing, so only the
            ' first activity remains.
            Assert.False(ActivityPrint.ACTCreateActivity(Ann, Start, Start, StandardActivityType.Call, "Ring", RecordManager:="nobody"))
            Dim Appt = Assert.Single(Saved(TheHost))
            Assert.Equal({"To-Do", "Write", "Report"}, {Appt.Type.Name, Appt.Regarding, Appt.Details})
            Assert.Equal({Start, Start.AddHours(2)}, {Appt.OccurTime, Appt.OccurEndTime})
            ' Timeless; lead minutes are dropped without an alarm.
            Assert.Equal({True, False}, {Appt.IsTimeless, Appt.IsAlarmed})
            ' Lead minutes of 30 were passed, but with the alarm off 0 is stored.
            Assert.Equal(0, Appt.LeadMinutes)
            Assert.Equal(TheHost.Framework.Users.GetUser("pat").ID, Appt.CreateUserID)
        End Using
    End Sub

    <Fact>
    Public Sub GetNewActivitySavesAndFindsItButTheTemplateStaysUnsaved()
        Using TheHost As New Host()
            Dim Ann = HistoryTests.People(TheHost, "Ann Lee")(0)
            Dim Type = TheHost.Framework.Activities.GetActivityType("Meeting")
            ' ACTGetNewActivity saves the activity and returns the stored record.
            Dim Earlier = ActivityPrint.ACTGetNewActivity(Ann, Start.AddDays(-1), Start.AddDays(-1), Type, "Earlier", False, False, 0, "")
            Dim Found = ActivityPrint.ACTGetNewActivity(Ann, Start, Start.AddHours(1), Type, "Lunch", False, True, 10, "Cafe")
            ' The two returned objects equal the store's contents, in creation order.
            Assert.Equal({Earlier, Found}, Saved(TheHost))
            Assert.Equal({"Lunch", "Cafe"}, {Found.Regarding, Found.Details})
            Assert.Equal(10, Found.LeadMinutes)
            ' A template is built but not saved: the count below stays at 2.
            Dim Template = ActivityPrint.ACTGetNewActivityTemplate(Ann, Start, Start, Type, "Later", True, False, 0, "Maybe")
            Assert.Equal(2, Saved(TheHost).Count)
            Assert.Equal({Ann}, Template.ActivityContacts)
            Assert.Equal({"Later", "Maybe"}, {Template.Regarding, Template.Details})
            Assert.True(Template.IsTimeless)
            ' Update saves the template, which is then appended as the third record.
            Template.Update()
            Assert.Equal(Template.ActivityId, Saved(TheHost)(2).ActivityId)
        End Using
    End Sub

    <Fact>
    Public Sub TheOneContactAndWithUserFormsSaveTheActivity()
        Using TheHost As New Host()
            Dim Contacts = HistoryTests.People(TheHost, "Ann Lee", "Bob Ray")
            Dim Type = TheHost.Framework.Activities.GetActivityType("Call")
            Dim Recur As New ActivityRecurSpec()
            ' This overload returns the new activity's ID rather than a Boolean. Details of only
            ' spaces count as blank.
            Dim ID = ActivityPrint.ACTCreateActivity(Contacts(0), Start, Start, Type, "Id", "Hall", Details:="  ", RecordManager:="Pat Morgan", RecurSpec:=Recur)
            Assert.True(ActivityPrint.ACTCreateActivity(Contacts(1), Start, Start, Type, "One", False, True, 20, "Brief", "Pat Morgan"))
            Assert.True(ActivityPrint.ACTCreateActivityWithUser(Contacts, Start, Start.AddHours(1), Type, "Both", True, False, 0, "All", "Pat Morgan"))
            Dim Acts = Saved(TheHost)
            Assert.Equal({"Id", "One", "Both"}, Acts.Select(Function(a) a.Regarding))
            Assert.Equal(ID, Acts(0).ActivityId)
            ' Blank details are not written.
            Assert.Equal({"Hall", Nothing}, {Acts(0).Location, Acts(0).Details})
            ' The stored activity holds the very same recurrence object that was passed, as
            ' Assert.Same proves.
            Assert.Same(Recur, Acts(0).RecurSpec)
            ' The one-contact overload attaches only the contact it was given.
            Assert.Equal({Contacts(1)}, Acts(1).ActivityContacts)
            Assert.Equal({"Brief", "All"}, {Acts(1).Details, Acts(2).Details})
            Assert.Equal(20, Acts(1).LeadMinutes)
            ' ACTCreateActivityWithUser attaches the whole list.
            Assert.Equal(Contacts, Acts(2).ActivityContacts)
            Assert.Equal({Start.AddHours(1), True}, {Acts(2).OccurEndTime, Acts(2).IsTimeless})
            ' The record manager named organizes each of them.
            Assert.All(Acts, Sub(a) Assert.Equal(TheHost.Framework.Users.GetUser("pat").ID, a.Organizer.Key))
        End Using
    End Sub
End Class
