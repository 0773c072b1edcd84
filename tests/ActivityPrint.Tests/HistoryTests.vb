Imports System.IO
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Xunit

''' <summary>Record a history; attach a file as a history.</summary>
Public Class HistoryTests
    ''' <summary>
    ''' Every history here starts at this fixed time, so saved times compare exactly; ends are built
    ''' from it, e.g. Start.AddHours(1) is 10:30 the same day.
    ''' </summary>
    Private Shared ReadOnly Start As New Date(2024, 3, 4, 9, 30, 0)

    ''' <summary>New saved contacts, each given as "Name" or "Name|E-mail", as a list.</summary>
    Friend Shared Function People(ByVal TheHost As Host, ByVal ParamArray Names() As String) As ContactList
        Return TheHost.Framework.Contacts.GetContactsByID(Nothing, Names.Select(Function(n) ActivityPrint.ACTCreateContact(
            New ActivityPrint.ACTContact() With {.FullName = n.Split("|"c)(0), .Email = n.Split("|"c).Skip(1).FirstOrDefault()}).ID).ToArray())
    End Function

    Private Shared Function Saved(ByVal TheHost As Host) As List(Of History)
        ' The tests read this list by position, so histories must come back in the order they were
        ' saved. A call that fails must leave no record behind for Assert.Single.
        Return TheHost.Framework.Store.RecordsOf("History").Cast(Of History)().ToList()
    End Function

    ''' <summary>A file of this name and text in a test folder under the temp folder.</summary>
    Friend Shared Function TestFile(ByVal Name As String, ByVal Text As String) As String
        ' All test files share one subfolder; a second call with the same name overwrites the
        ' earlier file, and creating a folder that already exists does nothing.
        Dim FilePath = Path.Combine(Path.GetTempPath(), "ActivityPrint.Tests", Name)
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        File.WriteAllText(FilePath, Text)
        Return FilePath
    End Function

    <Fact>
    Public Sub RecordsAHistoryForSeveralContactsWithAShortcutToTheFile()
        Using TheHost As New Host()
            Dim Contacts = People(TheHost, "Ann Lee", "Bob Ray")
            Dim Co = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            Dim Grp = ActivityPrint.ACTCreateGroup(New ActivityPrint.ACTGroup() With {.Name = "Board"})
            Dim Pat = TheHost.Framework.Users.GetUser("pat")
            Dim Target = TestFile("report.txt", "minutes")
            ' The arguments run contacts, type, regarding, start, end, details, manager ID,
            ' private flag, groups, companies, file path and a last flag. Passing False for that
            ' flag attaches a shortcut rather than a copy.
            Assert.True(ActivityPrint.ACTCreateHistory(Contacts, TheHost.Framework.Histories.GetHistoryType("Meeting Held"), "Review", Start, Start.AddHours(1), "Went well",
                                                       Pat.ID, True, New GroupList({Grp}), New CompanyList({Co}), Target, False))
            Dim Hist = Assert.Single(Saved(TheHost))
            Assert.Equal(Contacts, Hist.ContactLinks)
            Assert.Equal("Meeting Held", Hist.HistoryType.Name)
            Assert.Equal({Start, Start.AddHours(1)}, {Hist.StartTime, Hist.EndTime})
            ' The record manager is passed as Pat's ID but stored as the user's display name.
            Assert.Equal({"Review", "Went well", "Pat Morgan"}, {Hist.Values("REGARDING"), Hist.Values("DETAILS"), Hist.Values("RECORDMANAGER")})
            Assert.True(Hist.IsPrivate)
            Assert.Same(Co, Assert.Single(Hist.CompanyList))
            Assert.Same(Grp, Assert.Single(Hist.GroupList))
            ' The history holds a shortcut to the file, not the file; the temporary shortcut is gone.
            Assert.Equal("report.lnk", Hist.Attachment.DisplayName)
            ' The stored attachment is the shortcut itself, whose text names the target path.
            Assert.Contains("TargetPath=" & Target, File.ReadAllText(Hist.Attachment.FilePath))
            Assert.False(File.Exists(Hist.Attachment.SourcePath))
        End Using
    End Sub

    <Fact>
    Public Sub AttachesTheFileItselfWhenItExistsAndNothingForABlankPath()
        Using TheHost As New Host()
            Dim Contacts = People(TheHost, "Ann Lee")
            Dim Type = TheHost.Framework.Histories.GetHistoryType("Call Completed")
            Dim NoGroups As GroupList = Nothing
            Dim Target = TestFile("call.txt", "notes")
            ' With the last flag True the file itself is attached: its name is shown, the source
            ' path is the original and the stored copy holds its text.
            Assert.True(ActivityPrint.ACTCreateHistory(Contacts, Type, "Filed", Start, Start, "", Guid.Empty, False, NoGroups, Nothing, Target, True))
            ' An empty path still saves a history, only without an attachment.
            Assert.True(ActivityPrint.ACTCreateHistory(Contacts, Type, "Bare", Start, Start, "", Guid.Empty, False, NoGroups, Nothing, "", False))
            ' A Nothing path cannot be measured: no history.
            Assert.False(ActivityPrint.ACTCreateHistory(Contacts, Type, "None", Start, Start, "", Guid.Empty, False, NoGroups, Nothing, Nothing, False))
            Dim Hists = Saved(TheHost)
            ' Three calls leave two histories, since the one given Nothing saved none; they come
            ' back in call order.
            Assert.Equal({"Filed", "Bare"}, Hists.Select(Function(h) h.Values("REGARDING")))
            Assert.Equal({"call.txt", Target}, {Hists(0).Attachment.DisplayName, Hists(0).Attachment.SourcePath})
            Assert.Equal("notes", File.ReadAllText(Hists(0).Attachment.FilePath))
            ' Attaching copies rather than moves the file.
            Assert.True(File.Exists(Target))
            Assert.Null(Hists(1).Attachment)
        End Using
    End Sub

    <Fact>
    Public Sub TheOtherFormsSaveTheirHistoryAndReturnItsID()
        Using TheHost As New Host()
            Dim Contacts = People(TheHost, "Ann Lee", "Bob Ray")
            Dim Co = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            Dim Grp = ActivityPrint.ACTCreateGroup(New ActivityPrint.ACTGroup() With {.Name = "Board"})
            Dim Pat = TheHost.Framework.Users.GetUser("pat")
            Dim Type = TheHost.Framework.Histories.GetHistoryType("E-mail Sent")
            ' This form returns the new history's ID, and unlike ACTCreateHistory it takes the
            ' companies before the groups.
            Dim ID = ActivityPrint.ACTCreateHistoryReturnID(Contacts, Type, "Id", Start, Start.AddMinutes(5), "", New CompanyList({Co}), New GroupList({Grp}))
            ' This form takes a single contact, with no manager, privacy flag, groups or
            ' companies.
            Assert.True(ActivityPrint.ACTCreateHistory(Contacts(1), Type, "One", Start, Start, ""))
            Assert.True(ActivityPrint.ACTCreateHistory(Contacts, Type, "Managed", Start, Start, "", Pat.ID, True))
            Assert.True(ActivityPrint.ACTCreateHistory(Contacts, Type, "Grouped", Start, Start, "", Pat.ID, False, New GroupList({Grp})))
            Dim Hists = Saved(TheHost)
            Assert.Equal({"Id", "One", "Managed", "Grouped"}, Hists.Select(Function(h) h.Values("REGARDING")))
            Assert.Equal(ID, Hists(0).ID)
            Assert.Equal({Co}, Hists(0).CompanyList)
            Assert.Equal({Grp}, Hists(0).GroupList)
            Assert.Equal({Contacts(1)}, Hists(1).ContactLinks)
            Assert.Equal({Pat.ID, Pat.ID}, {Hists(2).ManageUserID, Hists(3).ManageUserID})
            ' The private flag comes from each call: True for Managed, False for Grouped.
            Assert.Equal({True, False}, {Hists(2).IsPrivate, Hists(3).IsPrivate})
            Assert.Equal({Grp}, Hists(3).GroupList)
        End Using
    End Sub

    <Fact>
    Public Sub AttachesAFileAsAHistoryOfSeveralContacts()
        Using TheHost As New Host()
            Dim Contacts = People(TheHost, "Ann Lee", "Bob Ray")
            Dim Co = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            Dim Grp = ActivityPrint.ACTCreateGroup(New ActivityPrint.ACTGroup() With {.Name = "Board"})
            Dim Target = TestFile("quote.txt", "price list")
            ' Success comes back as the string "True", and the type is given by name. The final 90
            ' is a duration in seconds, so the end is Start plus 90 seconds, 9:31:30.
            Assert.Equal("True", ActivityPrint.ACTCreateAttachment(Contacts, Target, Start, "Quote", "Sent by post", "Attachment", New CompanyList({Co}), New GroupList({Grp}), 90))
            Dim Hist = Assert.Single(Saved(TheHost))
            Assert.Equal(Contacts, Hist.ContactLinks)
            Assert.Equal("Attachment", Hist.HistoryType.Name)
            Assert.Equal({Start, Start.AddSeconds(90)}, {Hist.StartTime, Hist.EndTime})
            Assert.Equal({"Quote", "Sent by post"}, {Hist.Values("REGARDING"), Hist.Values("DETAILS")})
            Assert.Equal({Co}, Hist.CompanyList)
            Assert.Equal({Grp}, Hist.GroupList)
            ' The attachment is shown under the regarding text, not the file name.
            Assert.Equal("Quote", Hist.Attachment.DisplayName)
            Assert.Equal("price list", File.ReadAllText(Hist.Attachment.FilePath))
        End Using
    End Sub

    <Fact>
    Public Sub AttachesToTheContactWithExactlyThatValueOrSaysNoneHasIt()
        Using TheHost As New Host()
            Dim Contacts = People(TheHost, "Jo Ann|joann@x.com", "Ann Lee|ann@x.com")
            Dim Target = TestFile("letter.txt", "Dear Ann")
            Assert.Equal("True", ActivityPrint.ACTCreateAttachment("E-mail", "ann@x.com", Target, Start, "Letter", "", "Letter Sent"))
            ' When no contact matches, a message naming the value and field comes back and no
            ' history is saved.
            Assert.Equal("Could not find a contact with bo@x.com in the E-mail field.",
                         ActivityPrint.ACTCreateAttachment("E-mail", "bo@x.com", Target, Start, "Letter", "", "Letter Sent"))
            Dim Hist = Assert.Single(Saved(TheHost))
            Assert.Equal({Contacts(1)}, Hist.ContactLinks)
            ' With no duration given, the end equals the start.
            Assert.Equal({Start, Start}, {Hist.StartTime, Hist.EndTime})
            Assert.Equal("Letter Sent", Hist.HistoryType.Name)
        End Using
    End Sub

    <Fact>
    Public Sub AttachesForOneContactOrReportsTheError()
        Using TheHost As New Host()
            Dim Ann = People(TheHost, "Ann Lee")(0)
            Dim Missing = Path.Combine(Path.GetTempPath(), "ActivityPrint.Tests", "missing.txt")
            Assert.Equal("True", ActivityPrint.ACTCreateAttachment(Ann, TestFile("memo.txt", "memo"), Start, "Memo", "", "Attachment"))
            ' Deleting an absent file does not fail, so this makes sure the path is missing even
            ' if an earlier run left it.
            File.Delete(Missing)
            Dim Message = ActivityPrint.ACTCreateAttachment(Ann, Missing, Start, "Memo", "", "Attachment")
            ' A missing file yields a message rather than an exception: fixed text, a new line,
            ' then the error text, which includes the path.
            Assert.StartsWith("Error creating the attachment.  Error was:" & vbNewLine, Message)
            Assert.Contains(Missing, Message)
            ' The failed call saved nothing, so only the memo history remains.
            Dim Hist = Assert.Single(Saved(TheHost))
            Assert.Equal({Ann}, Hist.ContactLinks)
            Assert.Equal("memo", File.ReadAllText(Hist.Attachment.FilePath))
        End Using
    End Sub
End Class
