Imports System.IO
Imports Act.Framework.PickLists
Imports Xunit

''' <summary>A table from a record list, picklist items, user permissions, clean text.</summary>
Public Class LibraryTests
    <Fact>
    Public Sub ACTGetDataTableFromListGivesARowPerRecordAndAColumnPerField()
        Using TheHost As New Host()
            ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Ann Lee", .City = "Boston"})
            ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Bo Day", .City = "Denver"})
            Dim Contacts = TheHost.Framework.Contacts.GetContacts(Nothing)
            ' Each field is looked up by display name in the named table; the resulting columns
            ' carry those names as captions, in the order given.
            Dim Columns = {ActivityPrint.ACTGetDBFieldObject("Contact", "Contact"), ActivityPrint.ACTGetDBFieldObject("City", "Contact")}
            Dim Table = ActivityPrint.ACTGetDataTableFromList(Contacts, Columns)
            Assert.Equal({"Contact", "City"}, Table.Columns.Cast(Of DataColumn).Select(Function(c) c.Caption))
            ' The table has one row per record, in the list's order.
            Assert.Equal(Contacts.Select(Function(c) c.FullName), Table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Contact"))))
            Assert.Equal("Denver", Table.Select("Contact = 'Bo Day'")(0)("City"))
            ' A contact already in the sample database has no city, and its cell holds DBNull
            ' rather than an empty string.
            Assert.Equal(DBNull.Value, Table.Select("Contact = 'Chris Taylor'")(0)("City"))
            ' A Nothing list still yields the columns, just no rows.
            Dim Empty = ActivityPrint.ACTGetDataTableFromList(Nothing, Columns)
            Assert.Equal(2, Empty.Columns.Count)
            Assert.Equal(0, Empty.Rows.Count)
        End Using
    End Sub

    ''' <summary>The encryption helpers, which no public function calls yet: text and files read back what was written.</summary>
    <Fact>
    Public Sub EncryptedTextAndFilesReadBack()
        Dim Plain = "Ann Lee, 555-0101"
        Assert.Equal(Plain, ActivityPrint.Encryption.Decrypt(ActivityPrint.Encryption.Encrypt(Plain)))
        ' The optional flag must be the same on both sides for the text to read back.
        Assert.Equal(Plain, ActivityPrint.Encryption.Decrypt(ActivityPrint.Encryption.Encrypt(Plain, True), True))
        ' GetTempFileName creates an empty file, which the Finally removes whatever the asserts
        ' do.
        Dim FilePath = Path.GetTempFileName()
        Try
            Dim Contents = Text.Encoding.UTF8.GetBytes(Plain)
            Assert.True(ActivityPrint.Encryption.WriteEncryptedFile(FilePath, Contents, True))
            Assert.Equal(Contents, ActivityPrint.Encryption.ReadEncryptedFile(FilePath))
        Finally
            File.Delete(FilePath)
        End Try
    End Sub

    <Fact>
    Public Sub GetPicklistItemsGivesTheListsItemsOrNone()
        Using TheHost As New Host()
            Dim Items = ActivityPrint.GetPicklistItems("id/status")
            ' The name is matched without regard to case, and the items are the framework
            ' picklist's own, in its order.
            Assert.Equal(TheHost.Framework.PickLists.GetPickList("ID/Status").Items, Items.Cast(Of PickListItem))
            Assert.Equal({"Customer", "Prospect", "Vendor", "Former Customer"}, Items.Cast(Of Object).Select(Function(i) i.ToString()))
            ' An unknown picklist gives an empty collection rather than Nothing or an error.
            Assert.Empty(ActivityPrint.GetPicklistItems("Shoe Sizes"))
        End Using
    End Sub

    ''' <summary>The action as either enum (the root one and the module's) gives the user's permission for it.</summary>
    <Theory>
    <InlineData("chris", ActivityPrint.UserAction.DeleteRecords, True)>
    <InlineData("pat", ActivityPrint.UserAction.DeleteRecords, False)>
    <InlineData("chris", ActivityPrint.UserAction.ExportToExcel, True)>
    <InlineData("pat", ActivityPrint.UserAction.ExportToExcel, True)>
    <InlineData("chris", ActivityPrint.UserAction.HandheldSync, True)>
    <InlineData("pat", ActivityPrint.UserAction.HandheldSync, False)>
    <InlineData("chris", ActivityPrint.UserAction.AccountingLink, True)>
    <InlineData("pat", ActivityPrint.UserAction.AccountingLink, False)>
    <InlineData("chris", ActivityPrint.UserAction.RemoteAdmin, False)>
    <InlineData("pat", ActivityPrint.UserAction.RemoteAdmin, False)>
    Public Sub CanUserDoThisAnswersForTheActionNamed(ByVal LogOn As String, ByVal Action As ActivityPrint.UserAction, ByVal Expected As Boolean)
        Using TheHost As New Host()
            Dim User = TheHost.Framework.Users.Users.Single(Function(u) u.UserLogOn = LogOn)
            ' The module's enum value is found by the root member's name, so every member used
            ' here must exist under the same name in both enums.
            Dim Named = CType([Enum].Parse(GetType(ActivityPrint.ACTFMFunctions.UserAction), Action.ToString()), ActivityPrint.ACTFMFunctions.UserAction)
            Assert.Equal(Expected, ActivityPrint.CanUserDoThis(User, Action))
            Assert.Equal(Expected, ActivityPrint.CanUserDoThis(User, Named))
        End Using
    End Sub

    <Fact>
    Public Sub JustTextKeepsLettersDigitsAndCarets()
        ' Only A–Z, a–z, 0–9 and ^ survive; hyphens, slashes, spaces, punctuation and accented
        ' letters go. So "Émile Zola!" becomes "mileZola", and Nothing gives an empty string.
        Assert.Equal({"ab^c1", "Email", "IDStatus", "mileZola", ""}, {"a-b^c 1", "E-mail", "ID/Status", "Émile Zola!", Nothing}.Select(Function(s) ActivityPrint.JustText(s)))
    End Sub
End Class
