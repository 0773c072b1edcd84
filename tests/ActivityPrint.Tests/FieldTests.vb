Imports Act.Framework.Database
Imports Act.Framework.MutableEntities
Imports Xunit

''' <summary>Read and write a field of a record, straight from the database, field metadata, add a phone field.</summary>
Public Class FieldTests
    ''' <summary>The stored value of a record's field, read through the framework's own descriptor.</summary>
    Private Shared Function Stored(ByVal Record As MutableEntity, ByVal Field As String) As Object
        ' Reads through the store's own field descriptor rather than GetData, so assertions check
        ' what was actually written to the record.
        Return Record.Store.FindField(Record.Kind, Field).GetValue(Record)
    End Function

    Private Shared Function NewContact(ByVal FullName As String, Optional ByVal City As String = "") As Act.Framework.Contacts.Contact
        ' Creates a contact through the code under test, with City empty unless given.
        Return ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = FullName, .City = City})
    End Function

    <Fact>
    Public Sub GetDataReadsStoredValuesTheRecordsIDAndNothingForAnUnknownField()
        Using TheHost As New Host()
            Dim Ann = ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Ann Lee", .City = "Boston", .Phone = "555-0100"})
            Dim Acme = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme", .City = "Denver"})
            ' GetData finds fields by display name in any case, such as "PHONE".
            Assert.Equal("Boston", ActivityPrint.GetData(Ann, "City"))
            Assert.Equal("555-0100", ActivityPrint.GetData(Ann, "PHONE"))
            Assert.Equal("Denver", ActivityPrint.GetData(Acme, "City"))
            ' A known field that was never set reads as empty text.
            Assert.Equal("", ActivityPrint.GetData(Ann, "Referred By"))
            ' "ID", in any case, gives the record's ID as text, for contacts, companies and
            ' activities alike.
            Assert.Equal(Ann.ID.ToString(), ActivityPrint.GetData(Ann, "ID"))
            Assert.Equal(Acme.ID.ToString(), ActivityPrint.GetData(Acme, "id"))
            Dim CallAnn = ActivityPrint.ACTGetNewActivity(Ann, #5/6/2020 9:00:00 AM#, #5/6/2020 9:30:00 AM#, TheHost.Framework.Activities.GetActivityType("Call"), "Call Ann", False, False, 0, "")
            Assert.Equal(CallAnn.ActivityId.ToString(), ActivityPrint.GetData(CallAnn, "ID"))
            Assert.Equal("Call Ann", ActivityPrint.GetData(CallAnn, "Regarding"))
            ' With ReturnString False the stored value comes back typed: a Date equal to the
            ' stored one.
            Dim Edited = ActivityPrint.GetData(Ann, "Edit Date", ReturnString:=False)
            Assert.IsType(Of Date)(Edited)
            Assert.Equal(Stored(Ann, "Edit Date"), Edited)
            ' An unknown field gives Nothing, not empty text.
            Assert.Null(ActivityPrint.GetData(Ann, "Shoe Size"))
        End Using
    End Sub

    <Fact>
    Public Sub SetDataSetDataWithFieldAndSetRecordManagerStoreTheValues()
        Using TheHost As New Host()
            Dim Ann = NewContact("Ann Lee", "Boston")
            Dim Acme = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            ActivityPrint.SetData(Ann, "City", "Denver")
            ' Field names with a slash work like any other display name.
            ActivityPrint.SetData(Ann, "ID/Status", "Customer")
            ' Setting the record manager by logon stores the user's display name, as the first
            ' expected value of this kind shows.
            ActivityPrint.SetData(Ann, "Record Manager", "pat")
            ' SetDataWithField takes a descriptor looked up by display name and kind.
            ActivityPrint.SetDataWithField(Acme, ActivityPrint.ACTGetDBFieldObject("Web Site", "Company"), "acme.example")
            ActivityPrint.SetRecordManager(Acme, "Pat Morgan")
            Assert.Equal(New Object() {"Denver", "Customer", "Pat Morgan", "acme.example", "Pat Morgan"},
                         {Stored(Ann, "City"), Stored(Ann, "ID/Status"), Stored(Ann, "Record Manager"), Stored(Acme, "Web Site"), Stored(Acme, "Record Manager")})
        End Using
    End Sub

    <Theory>
    <InlineData("Dr. John Q Smith Jr", "First Name", "Jack", "Dr. Jack Q Smith Jr", "Jack", "Q", "Smith")>
    <InlineData("Dr. John Q Smith Jr", "Middle Name", "R", "Dr. John R Smith Jr", "John", "R", "Smith")>
    <InlineData("Dr. John Q Smith Jr", "Last Name", "Brown", "Dr. John Q Brown Jr", "John", "Q", "Brown")>
    <InlineData("Ann Lee", "Middle Name", "B", "Ann B Lee", "Ann", "B", "Lee")>
    <InlineData("Ann Marie Lee", "last name", "Ray", "Ann Marie Ray", "Ann", "Marie", "Ray")>
    <InlineData("Cher", "Last Name", "Smith", "Cher Smith", "Cher", "", "Smith")>
    <InlineData("Ann Lee", "Contact", "Bo Day", "Bo Day", "Bo", "", "Day")>
    <InlineData("Ann Lee", "Name Prefix", "Ms.", "Ms. Ann Lee", "Ann", "", "Lee")>
    <InlineData("Ann Lee", "Name Suffix", "Jr", "Ann Lee Jr", "Ann", "", "Lee")>
    <InlineData("Al Alvarez", "First Name", "Bo", "Bo Alvarez", "Bo", "", "Alvarez")>
    <InlineData("Jo Li PhD", "Middle Name", "B", "Jo B Li PhD", "Jo", "B", "Li")>
    <InlineData("Ann Marie Lee", "Middle Name", Nothing, "Ann Lee", "Ann", "", "Lee")>
    Public Sub SetDataRebuildsTheFullNameFromItsParts(ByVal FullName As String, ByVal Field As String, ByVal Data As String, ByVal NewFullName As String, ByVal First As String, ByVal Middle As String, ByVal Last As String)
        ' Each case starts from a fresh contact with the given full name, then changes one name
        ' part.
        Using TheHost As New Host()
            Dim Contact = NewContact(FullName)
            ' No message box may appear while the full name is rebuilt.
            Assert.Empty(Host.Dismissed(Sub() ActivityPrint.SetData(Contact, Field, Data)))
            ' The full name is rebuilt from prefix, first, middle, last and suffix. A Nothing
            ' middle name removes it ("Ann Marie Lee" becomes "Ann Lee"). A one-word name is the
            ' first name, so setting a last name appends it. A known suffix such as "PhD" stays at
            ' the end with the middle name inserted before the last name. Only whole words are
            ' replaced, so a first name that also starts the last name leaves the last name
            ' intact.
            Assert.Equal(New Object() {NewFullName, First, Middle, Last}, {Stored(Contact, "Contact"), Stored(Contact, "First Name"), Stored(Contact, "Middle Name"), Stored(Contact, "Last Name")})
        End Using
    End Sub

    <Fact>
    Public Sub SetDataWithFieldClearsBlanksCutsTooLongValuesAndUnlocksReadOnlyFields()
        Using TheHost As New Host()
            Dim Ann = NewContact("Ann Lee", "Boston")
            ' A private note supplies a Yes/No field to test clearing on.
            ActivityPrint.ACTCreateNote(Ann, #5/6/2020#, "Met", PrivateNote:=True)
            ' The note is read from the store, where it is the only note.
            Dim Note As MutableEntity = TheHost.Framework.Store.RecordsOf("Note")(0)
            ' Date and title are set first, so the clears below have values to remove.
            ActivityPrint.SetData(Ann, "Birth Date", #7/8/1980#)
            ActivityPrint.SetData(Ann, "Title", "Chief")
            ' A blank (one space or empty) clears by the field's type; other whitespace is a value.
            ActivityPrint.SetData(Ann, "City", "")
            ActivityPrint.SetData(Ann, "Birth Date", " ")
            ActivityPrint.SetData(Note, "Private", "")
            ActivityPrint.SetData(Ann, "Title", "  ")
            ' An empty Character field stays "", and a blank Date becomes Nothing.
            Assert.Equal("", Stored(Ann, "City"))
            Assert.Null(Stored(Ann, "Birth Date"))
            ' A blank Yes/No field becomes False.
            Assert.Equal(False, Stored(Note, "Private"))
            Assert.Equal("  ", Stored(Ann, "Title"))
            ' Too long: cut to the field's length (Zip Code holds 16, State 32).
            Dim Zip As Object = "0123456789ABCDEFGHIJ"
            ActivityPrint.SetDataWithField(Ann, ActivityPrint.ACTGetDBFieldObject("Zip Code", "Contact"), Zip)
            ActivityPrint.SetData(Ann, "State", New String("s"c, 40))
            ' Twenty characters are cut to the first 16.
            Assert.Equal("0123456789ABCDEF", Stored(Ann, "Zip Code"))
            ' The caller's variable keeps all 20 characters; only the stored value is cut.
            Assert.Equal("0123456789ABCDEFGHIJ", Zip)
            Assert.Equal(New String("s"c, 32), Stored(Ann, "State"))
            ' Read-only: the field is made writable and the value written.
            Dim EditDate = ActivityPrint.ACTGetDBFieldObject("Edit Date", "Contact")
            ' Text is converted into the Date the field holds.
            ActivityPrint.SetDataWithField(Ann, EditDate, "2020-05-06 10:15")
            Assert.Equal(#5/6/2020 10:15:00 AM#, Stored(Ann, "Edit Date"))
            ' The descriptor is left writable after the write.
            Assert.False(EditDate.IsReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub SetRecordManagerMatchesTheUsersNameOrLogonOnEachRecordKind()
        Using TheHost As New Host()
            Dim Pat = TheHost.Framework.Users.GetUser("pat")
            Dim Ann = NewContact("Ann Lee")
            Dim Bo = NewContact("Bo Day")
            Dim Acme = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            ActivityPrint.ACTCreateNote(Ann, #5/6/2020#, "Met")
            Dim Note As Object = TheHost.Framework.Store.RecordsOf("Note")(0)
            ' A logon in capitals matches the user.
            ActivityPrint.SetRecordManager(Ann, "PAT")
            ' A display name in lower case matches the same user.
            ActivityPrint.SetRecordManager(Acme, "pat morgan")
            ActivityPrint.SetRecordManager(Note, "Pat Morgan")
            ' Another user's logon works the same way.
            ActivityPrint.SetRecordManager(Bo, "chris")
            ' An unknown name leaves the record manager unchanged, so the second user's display
            ' name remains.
            ActivityPrint.SetRecordManager(Bo, "Nobody")
            Assert.Equal(New Object() {"Pat Morgan", "Pat Morgan", "Pat Morgan", "Chris Taylor"}, {Stored(Ann, "Record Manager"), Stored(Acme, "Record Manager"), Stored(Note, "Record Manager"), Stored(Bo, "Record Manager")})
            ' On a note the user's ID is also stored as ManageUserID.
            Assert.Equal(Pat.ID, Note.ManageUserID)
        End Using
    End Sub

    <Fact>
    Public Sub ABlankOrUnknownFieldNameChangesNothingAndANearOneIsFoundAgain()
        Using TheHost As New Host()
            Dim Ann = NewContact("Ann Lee", "Boston")
            ' A snapshot of every field value, compared after each call that must change nothing.
            Dim Before = Ann.Values.ToList()
            ActivityPrint.SetData(Ann, "", "x")
            ActivityPrint.SetData(Ann, "   ", "x")
            Assert.Equal(Before, Ann.Values.ToList())
            ' An empty field name reads as Nothing.
            Assert.Null(ActivityPrint.GetData(Ann, ""))
            ' An unknown field name shows no error box and writes nothing.
            Assert.Empty(Host.Dismissed(Sub() ActivityPrint.SetData(Ann, "Shoe Size", "9")))
            Assert.Equal(Before, Ann.Values.ToList())
            ' A name found only by the wider search ("Fax" for "Fax Phone") is written there, on a
            ' secondary contact too.
            ActivityPrint.SetData(Ann, "Fax", "555-0199")
            Assert.Equal("555-0199", Stored(Ann, "Fax Phone"))
            ' A "Mobile Phone" descriptor is added to the secondary contact's fields, so "Mobile"
            ' has a near match to find.
            TheHost.Framework.Store.FieldsOf("SecondaryContact").Add(New Act.Framework.Contacts.ContactFieldDescriptor() With {.DisplayName = "Mobile Phone", .ColumnName = "CELL", .TableName = "TBL_SECONDARYCONTACT", .ACTFieldType = FieldDataType.Phone, .Length = 32, .Kind = "SecondaryContact"})
            ' The secondary contact is built on the test store and tied to the first contact.
            Dim Secondary As New Act.Framework.Contacts.SecondaryContact(TheHost.Framework.Store, Ann)
            ActivityPrint.SetData(Secondary, "Mobile", "555-0198")
            Assert.Equal("555-0198", Stored(Secondary, "Mobile Phone"))
        End Using
    End Sub

    <Fact>
    Public Sub GetDataNowAndSetDataCreateDateFailWithoutACTsSqlServer()
        ' The current setting is saved so Finally can restore it for later tests.
        Dim Setting = Environment.GetEnvironmentVariable("ACT_SQL_CONNECTION")
        ' Points the SQL connection at loopback port 1 with a one-second timeout, so each call
        ' that needs the server fails quickly.
        Environment.SetEnvironmentVariable("ACT_SQL_CONNECTION", "Data Source=127.0.0.1,1;Connect Timeout=1")
        Try
            Using TheHost As New Host()
                Dim Ann = NewContact("Ann Lee", "Boston")
                ' The create date before the failed write, compared at the end.
                Dim Created = Stored(Ann, "Create Date")
                ' The ID needs no server; a field read fails: Nothing, with the error shown unless Silent.
                Assert.Equal(Ann.ID.ToString(), ActivityPrint.GetDataNow(Ann, "ID"))
                Dim Read As Object = ""
                ' The failure shows one box starting with "GetData:" and two spaces, and the call
                ' returns Nothing.
                Assert.StartsWith("GetData:  ", Assert.Single(Host.Dismissed(Sub() Read = ActivityPrint.GetDataNow(Ann, "City"))))
                Assert.Null(Read)
                ' Silent suppresses the box, so nothing is dismissed and Nothing still comes back.
                Assert.Null(ActivityPrint.GetDataNow(Ann, "City", Silent:=True))
                Dim Thrown As Exception = Nothing
                ' The failure is thrown to the caller after one error box, with a message naming
                ' the step and the field.
                Dim Boxes = Host.Dismissed(Sub() Thrown = Record.Exception(Sub() ActivityPrint.SetData(Ann, "Create Date", #5/6/2020#)))
                Assert.StartsWith("Error running SetData.  Error occurred while Checking for special fields - fieldname: Create Date", Thrown.Message)
                Assert.Single(Boxes)
                ' The failed write leaves the stored create date as it was.
                Assert.Equal(Created, Stored(Ann, "Create Date"))
            End Using
        Finally
            Environment.SetEnvironmentVariable("ACT_SQL_CONNECTION", Setting)
        End Try
    End Sub

    <Fact>
    Public Sub FieldMetadataIsFoundByDisplayOrColumnName()
        Using TheHost As New Host()
            ' Display names give column names per kind, such as "Zip Code" giving "ZIP".
            Assert.Equal({"ZIP", "ADDRESS1", "FAX_PHONE"}, {ActivityPrint.ACTGetDBFieldName("Zip Code", "Contact"), ActivityPrint.ACTGetDBFieldName("Address1", "Contact"), ActivityPrint.ACTGetDBFieldName("Fax Phone", "Company")})
            ' "EMAIL" is a column name and still resolves. A secondary contact's field is in its
            ' own table.
            Assert.Equal({"TBL_CONTACT", "TBL_SECONDARYCONTACT", "TBL_OPPORTUNITY"}, {ActivityPrint.ACTGetDBTableName("E-mail", "Contact"), ActivityPrint.ACTGetDBTableName("EMAIL", "SecondaryContact"), ActivityPrint.ACTGetDBTableName("Opportunity Field 3", "Opportunity")})
            ' An unknown field gives Nothing for its column and 0 for its length.
            Assert.Null(ActivityPrint.ACTGetDBFieldName("Shoe Size", "Contact"))
            Assert.Equal(0, ActivityPrint.ACTGetFieldLength("Shoe Size", ActivityPrint.EntityType.Contact))
            Dim City = ActivityPrint.ACTGetDBFieldObject("CITY", "Company")
            ' The lookup returns the framework's own descriptor object, not a copy; "CITY" in
            ' capitals matches "City".
            Assert.Same(TheHost.Framework.Companies.GetCompanyFieldDescriptors().Single(Function(f) f.DisplayName = "City"), City)
            ' "Opportunity Field 3" is matched to the descriptor whose column is USER3.
            Assert.Same(TheHost.Framework.Opportunities.GetFieldDescriptors().Single(Function(f) f.ColumnName = "USER3"), ActivityPrint.ACTGetDBFieldObject("Opportunity Field 3", "Opportunity"))
            ' Lengths are looked up by display name in any case: State 32, Zip Code 16, Group 128.
            Assert.Equal({32, 16, 128}, {ActivityPrint.ACTGetFieldLength("State", ActivityPrint.EntityType.Contact), ActivityPrint.ACTGetFieldLength("zip code", ActivityPrint.EntityType.Company), ActivityPrint.ACTGetFieldLength("Group", ActivityPrint.EntityType.Group)})
            ' Ends with an underscore because TypeOf is a keyword. It maps a field's descriptor to
            ' the .NET type of its values.
            Dim TypeOf_ = Function(Name As String, Kind As String) ActivityPrint.GetTypeForField(ActivityPrint.ACTGetDBFieldObject(Name, Kind))
            ' "EDITDATE" is a column name yet gives Date like "Birth Date". Duration is Integer,
            ' Total is Decimal, and Private is Boolean.
            Assert.Equal({GetType(String), GetType(Date), GetType(Date), GetType(Integer), GetType(Decimal), GetType(Boolean), GetType(String)},
                         {TypeOf_("City", "Contact"), TypeOf_("Birth Date", "Contact"), TypeOf_("EDITDATE", "Contact"), TypeOf_("Duration", "History"), TypeOf_("Total", "Opportunity"), TypeOf_("Private", "Note"), TypeOf_("Address 1", "Company")})
            ' From a type: Double and Decimal both give Decimal, and Date gives DateTime.
            Assert.Equal(New ActivityPrint.FieldType() {ActivityPrint.FieldType.Character, ActivityPrint.FieldType.Number, ActivityPrint.FieldType.Decimal, ActivityPrint.FieldType.Decimal, ActivityPrint.FieldType.DateTime, ActivityPrint.FieldType.YesNo},
                         {GetType(String), GetType(Integer), GetType(Double), GetType(Decimal), GetType(Date), GetType(Boolean)}.Select(Function(t) ActivityPrint.GetFieldTypeForType(t)).ToArray())
            ' From a value: a Date value gives Date, not DateTime, and a Long gives Character,
            ' while an Integer gives Number.
            Assert.Equal(New ActivityPrint.FieldType() {ActivityPrint.FieldType.Character, ActivityPrint.FieldType.Number, ActivityPrint.FieldType.Decimal, ActivityPrint.FieldType.Date, ActivityPrint.FieldType.YesNo, ActivityPrint.FieldType.Character},
                         New Object() {"a", 1, 2.5, #5/6/2020#, True, 3L}.Select(Function(d) ActivityPrint.GetFieldTypeForData(d)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GetDataAsTypeForFieldConvertsByTheFieldsType()
        Using TheHost As New Host()
            ' Converts a value to the type of the named field's descriptor.
            Dim AsType = Function(Name As String, Kind As String, Data As Object) ActivityPrint.GetDataAsTypeForField(ActivityPrint.ACTGetDBFieldObject(Name, Kind), Data)
            ' Text types give text; empty input gives Nothing.
            Assert.Equal(New Object() {"42", "x@y.z", "1 Main St"}, {AsType("City", "Contact", 42), AsType("E-mail", "Contact", "x@y.z"), AsType("Address 1", "Contact", "1 Main St")})
            Assert.Equal(New Object() {Nothing, Nothing, Nothing}, {AsType("City", "Contact", ""), AsType("City", "Contact", DBNull.Value), AsType("Phone", "Contact", Nothing)})
            ' Numbers: CInt rounds halves to even; text that is no number gives Nothing.
            Assert.Equal(New Object() {2, 4, 12.5D, Nothing, Nothing}, {AsType("Duration", "History", "2.5"), AsType("Duration", "History", "3.5"), AsType("Total", "Opportunity", "12.50"), AsType("Duration", "History", "abc"), AsType("Total", "Opportunity", "")})
            ' Yes/no: the listed words, any case; other text is True, empty is False.
            Assert.Equal(New Object() {True, True, True, False, False, False, False}, {AsType("Private", "Note", "yes"), AsType("Private", "Note", "Checked"), AsType("Private", "Note", "Y"), AsType("Private", "Note", "0"), AsType("Private", "Note", "unchecked"), AsType("Private", "Note", ""), AsType("Private", "Note", Nothing)})
            ' Dates: 1 Jan 1900 (any time) and years after 2200 are no date, nor is text that is none.
            Assert.Equal(New Object() {#7/8/1980#, #5/6/2020 10:15:00 AM#, Nothing, Nothing, Nothing, Nothing},
                         {AsType("Birth Date", "Contact", #7/8/1980#), AsType("Edit Date", "Contact", #5/6/2020 10:15:00 AM#), AsType("Birth Date", "Contact", #1/1/1900 3:30:00 PM#), AsType("Edit Date", "Contact", #1/1/2300#), AsType("Birth Date", "Contact", "soon"), AsType("Edit Date", "Contact", "")})
        End Using
    End Sub

    ''' <summary>GDate's only public path, SetData "Create Date", needs the SQL connection first, so GDate is called itself,
    ''' on a machine west of UTC: a calendar date stays that day; Unix seconds and milliseconds and the ISO "Z" form are UTC.</summary>
    <Fact>
    Public Sub GDateReadsItsDateFormats()
        ' Saves TZ so Finally can restore it.
        Dim Zone = Environment.GetEnvironmentVariable("TZ")
        ' Sets a zone west of UTC so a UTC time and its local time differ and a wrong conversion
        ' would show.
        Environment.SetEnvironmentVariable("TZ", "America/New_York")
        ' Clears the cached local zone so the new TZ takes effect.
        TimeZoneInfo.ClearCachedData()
        Try
            ' Turns a UTC expected value into local time, because the Unix and "Z" forms are
            ' asserted as local.
            Dim Local = Function(D As Date) D.ToLocalTime()
            ' "05062020" is read month first, and "31122020" day first, since 31 is no month. Ten
            ' digits are Unix seconds and thirteen are milliseconds. Twelve digits are year,
            ' month, day, hour and minute. Empty, DBNull and text that is no date give the default
            ' Date.
            Dim Cases As New Dictionary(Of Object, Date) From {
                {"20200506", #5/6/2020#}, {"05062020", #5/6/2020#}, {"31122020", #12/31/2020#},
                {"1000000000", Local(#9/9/2001 1:46:40 AM#)}, {"1588779045000", Local(#5/6/2020 3:30:45 PM#)}, {"202005061530", #5/6/2020 3:30:00 PM#},
                {"2020-05-06 15:30", #5/6/2020 3:30:00 PM#}, {"2020-05-06 15:30:45", #5/6/2020 3:30:45 PM#}, {"2020/05/06 03:30 PM", #5/6/2020 3:30:00 PM#},
                {"2020-05-06T15:30:45Z", Local(#5/6/2020 3:30:45 PM#)}, {"2020-05-06T15:30:45.123Z", Local(#5/6/2020 3:30:45 PM#.AddMilliseconds(123))},
                {#5/6/2020#, #5/6/2020#}, {"", Nothing}, {DBNull.Value, Nothing}, {"no date", Nothing}}
            For Each Item In Cases
                Assert.Equal(Item.Value, ActivityPrint.General.GDate(Item.Key))
            Next
            ' Nothing also gives the default Date.
            Assert.Equal(Nothing, ActivityPrint.General.GDate(Nothing))
        Finally
            ' Restores TZ and clears the cache again, so later tests see the machine's own zone.
            Environment.SetEnvironmentVariable("TZ", Zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub GTypeKeepsAnInt64BeyondTheIntegerRange()
        ' 3,000,000,000 is above Integer's maximum of 2,147,483,647, so it must come back as a
        ' Long without overflow.
        Assert.Equal(3000000000L, ActivityPrint.General.GType("3000000000", GetType(Long)))
    End Sub

    <Fact>
    Public Sub ACTCreatePhoneFieldAddsAPhoneFieldThatTakesValues()
        Using TheHost As New Host()
            ' The call returns the name without " Phone" and adds both "Home Phone" and "Home
            ' Extension" to contacts.
            Assert.Equal("Home", ActivityPrint.ACTCreatePhoneField("Home Phone", ActivityPrint.EntityType.Contact))
            Dim Fields = TheHost.Framework.Contacts.GetContactFieldDescriptors()
            Dim HomePhone = Fields.Single(Function(f) f.DisplayName = "Home Phone")
            Assert.Equal(FieldDataType.Phone, HomePhone.ACTFieldType)
            Assert.Contains(Fields, Function(f) f.DisplayName = "Home Extension")
            ' The database is unlocked again after the fields are added.
            Assert.False(TheHost.Framework.Database.IsLocked)
            Dim Ann = NewContact("Ann Lee")
            ActivityPrint.SetData(Ann, "Home Phone", "555-0101")
            ' The new field takes a value through SetData, read back with its own descriptor.
            Assert.Equal("555-0101", HomePhone.GetValue(Ann))
        End Using
    End Sub

    <Fact>
    Public Sub ACTCreatePhoneFieldNameRules()
        Using TheHost As New Host()
            Dim Names = Function() TheHost.Framework.Companies.GetCompanyFieldDescriptors().Select(Function(f) f.DisplayName).ToList()
            ' The company field names before any change, compared below.
            Dim Before = Names()
            ' " Extension" makes no field; a name without " Phone" is kept; an existing field is left alone.
            Assert.Equal("", ActivityPrint.ACTCreatePhoneField("Pager Extension", ActivityPrint.EntityType.Company))
            Assert.Equal(Before, Names())
            ' "Car" has no " Phone", so it is kept as the base name, and "Car Phone" and "Car
            ' Extension" are added.
            Assert.Equal("Car", ActivityPrint.ACTCreatePhoneField("Car", ActivityPrint.EntityType.Company))
            ' "Fax Phone" already exists, so "Fax" is returned and nothing is added.
            Assert.Equal("Fax", ActivityPrint.ACTCreatePhoneField("Fax", ActivityPrint.EntityType.Company))
            ' Only the two Car fields were appended, in this order, after the existing fields.
            Assert.Equal(Before.Concat({"Car Phone", "Car Extension"}), Names())
            ' Fields added for the Company kind do not appear among contact fields.
            Assert.DoesNotContain(TheHost.Framework.Contacts.GetContactFieldDescriptors(), Function(f) f.DisplayName = "Car Phone")
            Assert.False(TheHost.Framework.Database.IsLocked)
        End Using
    End Sub
End Class
