Imports System.IO
Imports Act.Framework.Contacts
Imports Act.Framework.Notes
Imports Xunit

''' <summary>Create a note.</summary>
Public Class NoteTests
    Private Shared ReadOnly NoteDate As Date = #3/1/2020 10:30:00 AM#

    ''' <summary>The saved notes, oldest first.</summary>
    Private Shared Function Notes(ByVal TheHost As Host) As List(Of Note)
        ' The notes are read back from the store in saved order, and the assertions index into
        ' that order.
        Return TheHost.Framework.Store.RecordsOf("Note").Cast(Of Note)().ToList()
    End Function

    Private Shared Function NewContact(ByVal TheHost As Host, ByVal Name As String) As Contact
        ' The function name serves as the local result variable. The contact is created through
        ' the framework, not through ActivityPrint.
        NewContact = TheHost.Framework.Contacts.CreateContact()
        NewContact.FullName = Name
        ' Update saves the contact so that it has an ID and can be linked to notes.
        NewContact.Update()
    End Function

    <Fact>
    Public Sub CreateNoteOnContactsGroupsAndCompanies()
        Using TheHost As New Host()
            Dim Ann = NewContact(TheHost, "Ann Lee")
            Dim Bo = NewContact(TheHost, "Bo Chen")
            Dim Group = ActivityPrint.ACTCreateGroup(New ActivityPrint.ACTGroup() With {.Name = "Key Accounts"})
            Dim Company = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            ' The user is looked up by login name. Its ID becomes both creator and manager of each
            ' note.
            Dim Pat = TheHost.Framework.Users.GetUser("pat")
            ' Both contacts are fetched by ID into one list, so each note is linked to both.
            Dim Both = TheHost.Framework.Contacts.GetContactsByID(Nothing, {Ann.ID, Bo.ID})
            ' Passing Nothing to GetGroups and GetCompanies lists every group and company, which
            ' here are just the two created above.
            Assert.True(ActivityPrint.ACTCreateNote(Both, TheHost.Framework.Groups.GetGroups(Nothing), TheHost.Framework.Companies.GetCompanies(Nothing), NoteDate, "Met both", Pat.ID))
            ' This overload takes no groups or companies, so only the first note carries those
            ' links.
            Assert.True(ActivityPrint.ACTCreateNote(Both, NoteDate.AddDays(1), "Called both", Pat.ID))
            Dim Saved = Notes(TheHost)
            Assert.Equal({"Met both", "Called both"}, Saved.Select(Function(n) CStr(n.Values("NOTETEXT"))))
            Assert.Equal({NoteDate, NoteDate.AddDays(1)}, Saved.Select(Function(n) CDate(n.Values("NOTEDATE"))))
            Assert.All(Saved, Sub(n)
                                  Assert.Equal({Ann, Bo}, n.ContactList)
                                  ' The single user ID passed in sets both the creating and the
                                  ' managing user.
                                  Assert.Equal({Pat.ID, Pat.ID}, {n.CreateUserID, n.ManageUserID})
                                  ' The record manager holds the user's display name, not the
                                  ' login name passed to GetUser.
                                  Assert.Equal("Pat Morgan", n.Values("RECORDMANAGER"))
                                  Assert.Equal("Note", n.Values("NOTETYPE"))
                              End Sub)
            Assert.Equal({Group}, Saved(0).GroupList)
            Assert.Equal({Company}, Saved(0).CompanyList)
        End Using
    End Sub

    ''' <summary>The file is attached (copied) only when both its path and its name are given, on a contact's and an opportunity's note.</summary>
    <Fact>
    Public Sub AttachmentOnlyWhenPathAndNameAreGiven()
        ' A GUID in the name keeps concurrent runs from sharing the temp file.
        Dim Source = Path.Combine(Path.GetTempPath(), "NoteTests " & Guid.NewGuid().ToString() & ".txt")
        File.WriteAllText(Source, "agenda")
        Try
            Using TheHost As New Host()
                Dim Ann = NewContact(TheHost, "Ann Lee")
                ' An opportunity needs a stage, so the first stage of the first active process is
                ' used.
                Dim Stage = TheHost.Framework.StageManager.ActiveProcesses(0).Stages(0)
                Dim Deal = TheHost.Framework.Opportunities.CreateOpportunity("Deal", Ann, Act.Framework.Opportunities.OpportunityStatus.Open, Stage, 50, NoteDate, False)
                Assert.True(ActivityPrint.ACTCreateNote(Ann, NoteDate, "With file", Source, "Agenda", True))
                ' A path with an empty name attaches nothing.
                Assert.True(ActivityPrint.ACTCreateNote(Ann, NoteDate, "Path only", Source, ""))
                ' A name with an empty path attaches nothing either.
                Assert.True(ActivityPrint.ACTCreateNote(Ann, NoteDate, "Name only", "", "Agenda"))
                Assert.True(ActivityPrint.ACTCreateNote(Deal, NoteDate, "Deal file", Source, "Quote"))
                Assert.True(ActivityPrint.ACTCreateNote(Deal, NoteDate, "Deal plain", Source, ""))
                Dim Saved = Notes(TheHost)
                ' The ?. yields Nothing for notes without an attachment.
                Assert.Equal({"Agenda", Nothing, Nothing, "Quote", Nothing}, Saved.Select(Function(n) n.Attachment?.DisplayName))
                Assert.All({Saved(0), Saved(3)}, Sub(n)
                                                     ' The attachment points to a copy of the file, not
                                                     ' to the source path.
                                                     Assert.NotEqual(Source, n.Attachment.FilePath)
                                                     Assert.Equal("agenda", File.ReadAllText(n.Attachment.FilePath))
                                                 End Sub)
                Assert.Equal({True, False, False, False, False}, Saved.Select(Function(n) CBool(n.Values("ISPRIVATE"))))
                Assert.Equal({Ann}, Saved(0).ContactList)
                Assert.All(Saved.Skip(3), Sub(n)
                                              Assert.Null(n.ContactList)
                                              Assert.Equal({Deal}, n.OpportunityList)
                                          End Sub)
                ' The copy is removed before the host is disposed; the Finally block removes only
                ' the source.
                File.Delete(Saved(0).Attachment.FilePath)
            End Using
        Finally
            ' Runs even when an assertion fails, so the temp file never stays behind.
            File.Delete(Source)
        End Try
    End Sub

    ''' <summary>An error (a missing file to attach, no opportunity) makes ACTCreateNote return False and save no note.</summary>
    <Fact>
    Public Sub CreateNoteReturnsFalseOnError()
        Using TheHost As New Host()
            Dim Ann = NewContact(TheHost, "Ann Lee")
            Dim Missing = Path.Combine(Path.GetTempPath(), "NoteTests missing " & Guid.NewGuid().ToString() & ".txt")
            ' A missing file makes the call return False instead of throwing.
            Assert.False(ActivityPrint.ACTCreateNote(Ann, NoteDate, "Lost file", Missing, "Agenda"))
            ' The CType selects the opportunity overload. A Nothing opportunity makes the call
            ' return False.
            Assert.False(ActivityPrint.ACTCreateNote(CType(Nothing, Act.Framework.Opportunities.Opportunity), NoteDate, "No deal"))
            ' Neither failed call left a saved note.
            Assert.Empty(Notes(TheHost))
        End Using
    End Sub
End Class
