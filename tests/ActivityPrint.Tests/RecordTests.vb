Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.MutableEntities
Imports Xunit

''' <summary>Create a contact, a company and a group, link a contact to a company, merge incoming data.</summary>
Public Class RecordTests
    ''' <summary>
    ''' Fixed last-edit date that Existing stamps on saved records. Incoming EditDate values are
    ''' judged against it: 2020-03-01 is newer, 2020-02-01 is the same date, and 2020-01-01 is
    ''' older.
    ''' </summary>
    Private Shared ReadOnly Edited As Date = #2/1/2020#

    ''' <summary>The stored value of a column of a record (Nothing when never set).</summary>
    Private Shared Function Stored(ByVal Record As MutableEntity, ByVal Column As String) As Object
        ' Value starts as Nothing, so a column that Values does not hold comes back as Nothing
        ' instead of throwing.
        Dim Value As Object = Nothing
        Record.Values.TryGetValue(Column, Value)
        Return Value
    End Function

    ''' <summary>The stored values of these columns of a record, as text.</summary>
    Private Shared Function Texts(ByVal Record As MutableEntity, ParamArray Columns As String()) As String()
        ' CStr of Nothing stays Nothing, so an unset column compares as Nothing in the expected
        ' arrays rather than as text.
        Return Columns.Select(Function(c) CStr(Stored(Record, c))).ToArray()
    End Function

    ''' <summary>A saved record with these column values, last edited on 2/1/2020.</summary>
    Private Shared Function Existing(Of T As MutableEntity)(ByVal Record As T, ParamArray ColumnsAndValues As String()) As T
        ' Arguments alternate column name and value, so the count must be even. For example,
        ' "CITY", "Boston" sets CITY to Boston.
        For i = 0 To ColumnsAndValues.Length - 1 Step 2
            Record.Values(ColumnsAndValues(i)) = ColumnsAndValues(i + 1)
        Next
        Record.Update()
        ' EDITDATE is written after Update, so the record's values carry 2/1/2020 as the date that
        ' incoming data is compared with.
        Record.Values("EDITDATE") = Edited
        Return Record
    End Function

    <Fact>
    Public Sub CreateContactSavesNameStandardAndCustomFields()
        Using TheHost As New Host()
            Dim Data As New ActivityPrint.ACTContact() With {.FirstName = "Ann", .LastName = "Lee", .Company = "Acme", .Address1 = "1 Main St", .City = "Boston",
                .Zip = "02110", .IDStatus = "Customer", .Phone = "555-0100", .Mobile = "555-0101", .Email = "ann@acme.test"}
            ' Fields and Values are parallel lists paired by index, so "Title" gets "CEO" and
            ' "Referred By" gets "Bob".
            Data.Fields.AddRange({"Title", "Referred By"})
            Data.Values.AddRange({"CEO", "Bob"})
            Dim Created As Contact = Nothing
            ' Created is assigned inside the action given to Dismissed, which hands back the
            ' messages shown while the action ran.
            Dim Shown = Host.Dismissed(Sub() Created = ActivityPrint.ACTCreateContact(Data))
            ' No dialog stops an unattended import.
            Assert.Empty(Shown)
            Assert.Contains(Created, TheHost.Framework.Store.RecordsOf("Contact"))
            Assert.Equal({"Ann Lee", "Ann", "Lee"}, {Created.FullName, Created.FirstName, Created.LastName})
            Dim Fields = TheHost.Framework.Contacts
            ' Standard and custom fields are read back through the same display-name descriptors.
            ' This proves both kinds landed on the saved contact.
            Assert.Equal({"Acme", "1 Main St", "Boston", "02110", "Customer", "555-0100", "555-0101", "ann@acme.test", "CEO", "Bob"},
                         From f In {"Company", "Address 1", "City", "Zip Code", "ID/Status", "Phone", "Mobile Phone", "E-mail", "Title", "Referred By"}
                         Select CStr(Fields.GetContactFieldDescriptor(f).GetValue(Created)))
        End Using
    End Sub

    ''' <summary>FullName wins over First/Last; custom "Contact"/"FullName" (any case) set the name; a field that fails is skipped.</summary>
    <Fact>
    Public Sub CreateContactNameRulesAndFailingField()
        Using TheHost As New Host()
            ' Whole has FullName plus different First/Last names, and FullName wins. FirstOnly has
            ' no FullName, so its first name alone becomes the full name.
            Dim Whole As New ActivityPrint.ACTContact() With {.FullName = "Dr. Ann Lee", .FirstName = "Bo", .LastName = "Chen"}
            Dim FirstOnly As New ActivityPrint.ACTContact() With {.FirstName = "Ann"}
            Dim Custom As New ActivityPrint.ACTContact() With {.FirstName = "Ann", .LastName = "Lee"}
            ' "fullName" differs in case from the column yet still sets the name to "Bo Chen".
            ' "Nickname" fails, yet "City" after it is still applied.
            Custom.Fields.AddRange({"Title", "fullName", "Nickname", "City"})
            Custom.Values.AddRange({"CTO", "Bo Chen", "Bobo", "Denver"})
            Dim Other As New ActivityPrint.ACTContact() With {.FullName = "Ann Lee"}
            ' A custom "CONTACT" value overrides the FullName property, giving "Cy Dunn" instead
            ' of "Ann Lee".
            Other.Fields.Add("CONTACT")
            Other.Values.Add("Cy Dunn")
            Dim Made As New List(Of Contact)
            Dim Shown = Host.Dismissed(Sub() Made.AddRange(From d In {Whole, FirstOnly, Custom, Other} Select ActivityPrint.ACTCreateContact(d)))
            Assert.Empty(Shown)
            Assert.Equal({"Dr. Ann Lee", "Ann", "Bo Chen", "Cy Dunn"}, Made.Select(Function(c) c.FullName))
            ' Setting the name through the custom field also splits it into first and last names.
            Assert.Equal({"Bo", "Chen"}, {Made(2).FirstName, Made(2).LastName})
            ' Texts uses raw column keys, which are upper case and have no spaces, unlike the
            ' display names given in Fields.
            Assert.Equal({"CTO", "Denver"}, Texts(Made(2), "TITLE", "CITY"))
            Assert.True(Made.All(Function(c) TheHost.Framework.Store.RecordsOf("Contact").Contains(c)))
        End Using
    End Sub

    <Fact>
    Public Sub CreateCompanyAndGroupSaveTheirFields()
        Using TheHost As New Host()
            Dim Data As New ActivityPrint.ACTCompany() With {.Name = "Acme", .Address1 = "1 Main St", .City = "Boston", .State = "MA", .Zip = "02110",
                .Country = "USA", .Phone = "555-0100", .Fax = "555-0199", .Website = "acme.test"}
            ' "City" appears as both a standard property and a custom field. The custom value is
            ' applied later, so "Cambridge" replaces "Boston".
            Data.Fields.AddRange({"Description", "City"})
            Data.Values.AddRange({"Makes things", "Cambridge"})
            Dim GroupData As New ActivityPrint.ACTGroup() With {.Name = "Key Accounts"}
            GroupData.Fields.Add("Description")
            GroupData.Values.Add("Top ten")
            Dim Company = ActivityPrint.ACTCreateCompany(Data)
            Dim Group = ActivityPrint.ACTCreateGroup(GroupData)
            Assert.Contains(Company, TheHost.Framework.Store.RecordsOf("Company"))
            Assert.Contains(Group, TheHost.Framework.Store.RecordsOf("Group"))
            ' The custom "City" comes after the standard one and wins.
            Assert.Equal({"Acme", "1 Main St", "Cambridge", "MA", "02110", "USA", "555-0100", "555-0199", "acme.test", "Makes things"},
                         Texts(Company, "NAME", "ADDRESS1", "CITY", "STATE", "ZIP", "COUNTRY", "PHONE", "FAX_PHONE", "WEBSITE", "DESCRIPTION"))
            Assert.Equal({"Key Accounts", "Top ten"}, Texts(Group, "NAME", "DESCRIPTION"))
        End Using
    End Sub

    ''' <summary>A custom field that the record kind does not have is skipped; the record is saved with the rest.</summary>
    <Fact>
    Public Sub CreateCompanyAndGroupSkipAnUnknownField()
        Using TheHost As New Host()
            Dim Data As New ActivityPrint.ACTCompany() With {.Name = "Acme"}
            Data.Fields.Add("Nickname")
            Data.Values.Add("Ac")
            Dim GroupData As New ActivityPrint.ACTGroup() With {.Name = "Key Accounts"}
            GroupData.Fields.Add("Nickname")
            GroupData.Values.Add("Key")
            Assert.Empty(Host.Dismissed(Sub()
                                            Assert.Equal("Acme", ActivityPrint.ACTCreateCompany(Data).Name)
                                            Assert.Equal("Key Accounts", ActivityPrint.ACTCreateGroup(GroupData).Name)
                                        End Sub))
            ' Exactly one record of each kind exists, so skipping the unknown field neither drops
            ' the save nor saves twice.
            Assert.Single(TheHost.Framework.Store.RecordsOf("Company"))
            Assert.Single(TheHost.Framework.Store.RecordsOf("Group"))
        End Using
    End Sub

    <Fact>
    Public Sub LinkCompanySavesBothAndAddsTheContacts()
        Using TheHost As New Host()
            ' Both records are only created here, not saved. The asserts below show that linking
            ' saves them.
            Dim Company = TheHost.Framework.Companies.CreateCompany()
            Company.Name = "Acme"
            Dim Ann = TheHost.Framework.Contacts.CreateContact()
            Dim Bo = TheHost.Framework.Contacts.CreateContact()
            ActivityPrint.ACTLinkCompany(Ann, Company)
            ActivityPrint.ACTLinkCompany(Bo, Company)
            Assert.Contains(Company, TheHost.Framework.Store.RecordsOf("Company"))
            Assert.True({Ann, Bo}.All(Function(c) TheHost.Framework.Store.RecordsOf("Contact").Contains(c) AndAlso c.CompanyLink Is Company AndAlso c.Company = "Acme"))
            ' Company.StaticContacts holds the contacts in link order, and each contact's Company
            ' text is copied from the company's name.
            Assert.Equal({Ann, Bo}, Company.StaticContacts)
        End Using
    End Sub

    ''' <summary>Newer incoming data overwrites filled fields and fills blank ones, but blank values never clear; for a contact and a company.</summary>
    <Fact>
    Public Sub UpdateContactAndCompanyMergeNewerData()
        Using TheHost As New Host()
            ' The existing contact carries FULLNAME, CITY, PHONE and REFERREDBY, with EDITDATE
            ' fixed at 2/1/2020.
            Dim Ann = Existing(TheHost.Framework.Contacts.CreateContact(), "FULLNAME", "Ann Lee", "CITY", "Boston", "PHONE", "555-0100", "REFERREDBY", "Al")
            ' 2020-03-01 is newer than the stored date. City is overwritten to Denver and State,
            ' which was blank, is filled. The empty Phone leaves 555-0100 in place.
            Dim Data As New ActivityPrint.ACTContact() With {.City = "Denver", .State = "CO", .Phone = "", .EditDate = "2020-03-01"}
            Data.Fields.AddRange({"Referred By", "Title"})
            Data.Values.AddRange({"Bob", "CEO"})
            Assert.Same(Ann, ActivityPrint.ACTUpdateContact(Ann, Data))
            ' FULLNAME stays "Ann Lee" because the data has no name. REFERREDBY is overwritten
            ' from "Al" to "Bob" through the custom "Referred By" field, and TITLE is filled.
            Assert.Equal({"Ann Lee", "Denver", "CO", "555-0100", "Bob", "CEO"}, Texts(Ann, "FULLNAME", "CITY", "STATE", "PHONE", "REFERREDBY", "TITLE"))
            ' The merge changes EDITDATE away from the fixed date, so it no longer equals Edited.
            Assert.NotEqual(Of Object)(Edited, Stored(Ann, "EDITDATE"))

            Dim Acme = Existing(TheHost.Framework.Companies.CreateCompany(), "NAME", "Acme", "CITY", "Boston", "PHONE", "555-0100", "DESCRIPTION", "Old")
            ' A Phone of a single space counts as blank too, so 555-0100 survives. The name is
            ' replaced by "Acme Inc".
            Dim CompanyData As New ActivityPrint.ACTCompany() With {.Name = "Acme Inc", .City = "Denver", .State = "CO", .Phone = " ", .EditDate = "2020-03-01"}
            CompanyData.Fields.Add("Description")
            CompanyData.Values.Add("New")
            Assert.Same(Acme, ActivityPrint.ACTUpdateCompany(Acme, CompanyData))
            Assert.Equal({"Acme Inc", "Denver", "CO", "555-0100", "New"}, Texts(Acme, "NAME", "CITY", "STATE", "PHONE", "DESCRIPTION"))
            Assert.NotEqual(Of Object)(Edited, Stored(Acme, "EDITDATE"))
        End Using
    End Sub

    ''' <summary>Data of the same date, older or undated only fills blank fields.</summary>
    <Theory>
    <InlineData("2020-02-01")>
    <InlineData("2020-01-01")>
    <InlineData("")>
    Public Sub UpdateWithOlderDataOnlyFillsBlanks(ByVal EditDate As String)
        Using TheHost As New Host()
            Dim Ann = Existing(TheHost.Framework.Contacts.CreateContact(), "FULLNAME", "Ann Lee", "CITY", "Boston", "REFERREDBY", "Al")
            Dim Data As New ActivityPrint.ACTContact() With {.City = "Denver", .State = "CO", .EditDate = EditDate}
            Data.Fields.AddRange({"Referred By", "Title"})
            Data.Values.AddRange({"Bob", "CEO"})
            ActivityPrint.ACTUpdateContact(Ann, Data)
            ' Filled fields (CITY "Boston", REFERREDBY "Al") are kept. Blank ones (STATE, TITLE)
            ' are filled from the data.
            Assert.Equal({"Boston", "CO", "Al", "CEO"}, Texts(Ann, "CITY", "STATE", "REFERREDBY", "TITLE"))

            Dim Acme = Existing(TheHost.Framework.Companies.CreateCompany(), "NAME", "Acme", "CITY", "Boston", "DESCRIPTION", "Old")
            Dim CompanyData As New ActivityPrint.ACTCompany() With {.Name = "Acme Inc", .City = "Denver", .State = "CO", .EditDate = EditDate}
            ' "Country" is blank on the existing company, so "USA" fills it, while the filled
            ' DESCRIPTION keeps "Old".
            CompanyData.Fields.AddRange({"Description", "Country"})
            CompanyData.Values.AddRange({"New", "USA"})
            ActivityPrint.ACTUpdateCompany(Acme, CompanyData)
            ' The name has no date check.
            Assert.Equal({"Acme Inc", "Boston", "CO", "Old", "USA"}, Texts(Acme, "NAME", "CITY", "STATE", "DESCRIPTION", "COUNTRY"))
        End Using
    End Sub

    ''' <summary>ACTUpdateContact: the name from First/Last, the link to a known company, and a bad date shown and answered with Nothing.</summary>
    <Fact>
    Public Sub UpdateContactNameCompanyLinkAndBadDate()
        Using TheHost As New Host()
            ' Acme is saved through ACTCreateCompany, so the name "Acme" in the contact data below
            ' can be matched to this record.
            Dim Acme = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            Dim Ann = Existing(TheHost.Framework.Contacts.CreateContact(), "FULLNAME", "Ann Lee", "CITY", "Boston")
            ' Newer data still overwrites although linking the company saves the contact.
            ActivityPrint.ACTUpdateContact(Ann, New ActivityPrint.ACTContact() With {.FirstName = "Ann", .LastName = "Smith", .Company = "Acme", .City = "Denver", .EditDate = "3/1/2020"})
            Assert.Equal({"Ann Smith", "Smith", "Acme", "Denver"}, {Ann.FullName, Ann.LastName, Ann.Company, CStr(Stored(Ann, "CITY"))})
            Assert.Same(Acme, Ann.CompanyLink)
            Assert.Equal({Ann}, Acme.StaticContacts)

            ' Result starts as Ann, so Assert.Null proves the call returned Nothing rather than
            ' leaving Result untouched.
            Dim Result As Contact = Ann
            ' "someday" is not a date. Exactly one message is shown, and it begins with the method
            ' name and two spaces.
            Dim Shown = Host.Dismissed(Sub() Result = ActivityPrint.ACTUpdateContact(Ann, New ActivityPrint.ACTContact() With {.City = "Austin", .EditDate = "someday"}))
            Assert.Null(Result)
            Assert.StartsWith("ACTUpdateContact:  ", Assert.Single(Shown))
            Assert.EndsWith("Error occurred while Address 1, 2, and 3", Shown(0))
            ' CITY is still Denver, so nothing from the failed update was written.
            Assert.Equal("Denver", Stored(Ann, "CITY"))
        End Using
    End Sub
End Class
