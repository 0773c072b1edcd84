Imports Act.Framework.Lookups
Imports Xunit

''' <summary>Find contacts, companies and groups.</summary>
Public Class LookupTests
    ''' <summary>
    ''' Shorthands for the join operators. In every grouped call the arrays run in parallel: fields,
    ''' values, joins, operators, left parens and right parens. The join at index i links criterion
    ''' i to criterion i+1, so the last one is EndOp.
    ''' </summary>
    Private Const AndOp = LogicalOperator.And, OrOp = LogicalOperator.Or, EndOp = LogicalOperator.None

    ''' <summary>Ann (Boston, Customer), Bob (Denver, Prospect), Carl (Boston, Vendor, no e-mail), Dana (Austin, Customer).</summary>
    Private Shared Sub SeedContacts()
        ' The seed order matters because the results are compared as ordered name lists. Carl has
        ' an empty E-mail and an empty Mobile, and only Ann and Dana are Customers. The zip codes
        ' are strings, and two of them start with 0.
        For Each c In {({"Ann Lee", "Boston", "MA", "Customer", "ann@x.com", "02110", "555-0101"}),
                       ({"Bob Stone", "Denver", "CO", "Prospect", "bob@x.com", "80202", "555-0102"}),
                       ({"Carl Lee", "Boston", "MA", "Vendor", "", "02115", ""}),
                       ({"Dana Cole", "Austin", "TX", "Customer", "dana@y.org", "73301", ""})}
            ' Each tuple is read by position into the properties of ACTContact, so the columns
            ' must keep this order.
            ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = c(0), .City = c(1), .State = c(2), .IDStatus = c(3), .Email = c(4), .Zip = c(5), .Mobile = c(6)})
        Next
    End Sub

    ''' <summary>The names of the records, in the order given; "" for Nothing.</summary>
    Private Shared Function Names(ByVal Records As IEnumerable) As String
        ' Returning "" rather than throwing lets a caller compare a missing list as an empty name
        ' string.
        If Records Is Nothing Then Return ""
        ' Contacts expose FullName and the other record types expose Name. Because r is typed
        ' Object, the property is bound late, at run time.
        Return String.Join(",", Records.Cast(Of Object).Select(Function(r) CStr(If(TypeOf r Is Act.Framework.Contacts.Contact, r.FullName, r.Name))))
    End Function

    ''' <summary>A field of a stored record, read through its descriptor.</summary>
    Private Shared Function Value(ByVal TheHost As Host, ByVal Kind As String, ByVal Record As Object, ByVal Field As String) As Object
        ' The value is read through the store's descriptor for the display name, not through a
        ' property of the returned object. This checks what was actually stored.
        Return TheHost.Framework.Store.FindField(Kind, Field).GetValue(Record)
    End Function

    ''' <summary>Criteria rows in the XML the XML forms read: left parens, id, field, operator, value, right parens, join word.</summary>
    Private Shared Function Xml(ByVal ParamArray Rows As String()()) As String
        ' Builds one Row per criterion. Id is the row's zero-based index from the indexed Select,
        ' and r supplies left parens, field, operator, value, right parens and join, in that
        ' order. For example, {"((", "ID/Status", "Starts With", "Ven", "", "Or"} as the second
        ' row gives <L>((</L><Id>1</Id>…<Join>Or</Join>.
        Return "<Lookup>" & String.Concat(Rows.Select(Function(r, i) "<Row><L>" & r(0) & "</L><Id>" & i & "</Id><Field>" & r(1) & "</Field><Op>" & r(2) & "</Op><Value>" & r(3) & "</Value><R>" & r(4) & "</R><Join>" & r(5) & "</Join></Row>")) & "</Lookup>"
    End Function

    <Fact>
    Public Sub FindContactsByGroupedCriteria()
        Using TheHost As New Host()
            ' The seed runs inside the Using block so that the records go into this host's store.
            SeedContacts()
            ' (City = Boston And ID/Status = Customer) Or State = CO
            Dim Found = ActivityPrint.ACTGetContacts({"City", "ID/Status", "State"}, {"Boston", "Customer", "CO"}, {AndOp, OrOp, EndOp},
                                                     {OperatorEnum.EqualTo, OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {1, 0, 0}, {0, 1, 0})
            ' The parens arrays open one group before City and close it after ID/Status, giving
            ' (Boston And Customer) Or CO. Ann matches the group and Bob matches CO. Carl is a
            ' Vendor and Dana is in Austin, so both fail.
            Assert.Equal("Ann Lee,Bob Stone", Names(Found))
            ' Each returned contact is one of the store's Contact records, not a separate object
            ' built for the result.
            Assert.All(Found, Sub(c) Assert.Contains(c, TheHost.Framework.Store.RecordsOf("Contact")))
            ' The cities come back in seed order, which shows this form does not re-sort contacts.
            Assert.Equal({"Boston", "Denver"}, Found.Select(Function(c) Value(TheHost, "Contact", c, "City")))
            ' With no join or operator given, both criteria must hold: Ann is also in Boston but
            ' is not a Vendor.
            Assert.Equal("Carl Lee", ActivityPrint.ACTGetContact({"City", "ID/Status"}, {"Boston", "Vendor"}).FullName)
        End Using
    End Sub

    <Fact>
    Public Sub FindCompaniesSortedByName()
        Using TheHost As New Host()
            ' The companies are created out of alphabetical order, so the expectation below can
            ' only pass if the result is sorted by name.
            For Each c In {({"Zeta Corp", "Boston"}), ({"Acme", "Denver"}), ({"Midway", "Boston"})}
                ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = c(0), .City = c(1)})
            Next
            ' Companies take OperatorEnum.Equal. City = Boston Or City = Denver matches all three
            ' companies.
            Dim Found = ActivityPrint.ACTGetCompanies({"City", "City"}, {"Boston", "Denver"}, {OrOp, EndOp}, {OperatorEnum.Equal, OperatorEnum.Equal}, {0, 0}, {0, 0})
            ' The names come back sorted (Acme, Midway, Zeta Corp) even though no sort criteria
            ' were passed.
            Assert.Equal("Acme,Midway,Zeta Corp", Names(Found))
            ' The cities follow that sorted order, not the creation order.
            Assert.Equal({"Denver", "Boston", "Boston"}, Found.Select(Function(c) Value(TheHost, "Company", c, "City")))
            ' Found(1) is Midway. Assert.Same checks that the single-company lookup returns that
            ' very object.
            Assert.Same(Found(1), ActivityPrint.ACTGetCompany("Name", "Midway"))
        End Using
    End Sub

    <Fact>
    Public Sub FindGroupsByNameAndDescription()
        Using TheHost As New Host()
            SeedGroups()
            ' Sales West's description has no "east" in it. Sales East matches only because
            ' Contains ignores case: "east" finds "Eastern".
            Dim Found = ActivityPrint.ACTGetGroups({"Group", "Description"}, {"Sales", "east"}, {AndOp, EndOp}, {OperatorEnum.StartsWith, OperatorEnum.Contains}, {0, 0}, {0, 0})
            Assert.Equal("Sales East", Names(Found))
            Assert.Equal("Eastern sales team", Value(TheHost, "Group", Found(0), "Description"))
            ' The three-argument form takes field, value and operator. Support fails StartsWith
            ' "Sales".
            Assert.Equal("Sales East,Sales West", Names(ActivityPrint.ACTGetGroups("Group", "Sales", OperatorEnum.StartsWith)))
        End Using
    End Sub

    ''' <summary>Sales East, Sales West, Support (no description).</summary>
    Private Shared Sub SeedGroups()
        ' Support is seeded with an empty description so that the empty-field tests have a group
        ' with no data.
        For Each g In {({"Sales East", "Eastern sales team"}), ({"Sales West", "Western sales team"}), ({"Support", ""})}
            Dim Data As New ActivityPrint.ACTGroup() With {.Name = g(0)}
            ' In a single-line If, both colon-separated statements belong to the Then. The Fields
            ' and Values lists therefore stay parallel, and Support never gets a Description
            ' entry.
            If g(1) <> "" Then Data.Fields.Add("Description") : Data.Values.Add(g(1))
            ActivityPrint.ACTCreateGroup(Data)
        Next
    End Sub

    <Fact>
    Public Sub ContactOperators()
        Using TheHost As New Host()
            SeedContacts()
            ' No operator is given, and lowercase "lee" still finds both Lee surnames, so the
            ' default match ignores case.
            Assert.Equal("Ann Lee,Carl Lee", Names(ActivityPrint.ACTGetContacts("Contact", "lee")))
            Assert.Equal("Bob Stone", Names(ActivityPrint.ACTGetContacts("Contact", "bob", OperatorEnum.StartsWith)))
            Assert.Equal("Dana Cole", Names(ActivityPrint.ACTGetContacts("E-mail", ".org", OperatorEnum.EndsWith)))
            ' Both Boston contacts are dropped, case-insensitively. The two contacts the host
            ' already holds are kept and come before the seeded ones.
            Assert.Equal("Chris Taylor,Pat Morgan,Bob Stone,Dana Cole", Names(ActivityPrint.ACTGetContacts("City", "boston", OperatorEnum.NotEqualTo)))
            ' 80202 and 73301 exceed 70000, while 02110 and 02115 do not. Comparing as text or as
            ' numbers gives the same answer for these four zips.
            Assert.Equal("Bob Stone,Dana Cole", Names(ActivityPrint.ACTGetContacts("Zip Code", "70000", OperatorEnum.GreaterThan)))
            ' IsNull ignores the value. Carl's e-mail is stored as "" and still counts as null,
            ' alongside the host's two preexisting contacts.
            Assert.Equal("Chris Taylor,Pat Morgan,Carl Lee", Names(ActivityPrint.ACTGetContacts("E-mail", "ignored", OperatorEnum.IsNull)))
            ' Dates are sent without their time of day.
            Dim Bob = ActivityPrint.ACTGetContact("Contact", "Bob")
            ' The birth date is written straight through the descriptor, with no time of day.
            TheHost.Framework.Store.FindField("Contact", "Birth Date").SetValue(Bob, #3/5/1980#)
            ' The query date carries 10:30 AM and still matches the stored midnight value, because
            ' the time is stripped before sending.
            Assert.Equal("Bob Stone", Names(ActivityPrint.ACTGetContacts("Birth Date", #3/5/1980 10:30:00 AM#, OperatorEnum.EqualTo)))
            ' When nothing matches, the single-contact form returns Nothing rather than throwing.
            Assert.Null(ActivityPrint.ACTGetContact("Contact", "Nobody"))
            ' The sorted form always uses Contains.
            Assert.Equal("Dana Cole,Ann Lee,Carl Lee,Bob Stone", Names(ActivityPrint.ACTGetContacts("ID/Status", "o", ActivityPrint.ACTGetSortCriteria("City", "Contact"))))
        End Using
    End Sub

    ''' <summary>Acme (Denver, with phone), Midway (Boston), Zeta Corp (Boston).</summary>
    Private Shared Sub SeedCompanies()
        ' Only Acme has a phone. The other two store "" there, which the empty-value tests rely
        ' on.
        For Each c In {({"Zeta Corp", "Boston", ""}), ({"Acme", "Denver", "555-0200"}), ({"Midway", "Boston", ""})}
            ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = c(0), .City = c(1), .Phone = c(2)})
        Next
    End Sub

    <Fact>
    Public Sub AndOrWithParentheses()
        Using TheHost As New Host()
            SeedContacts()
            ' Values is typed Object() because the grouped forms take object values. With the
            ' parens on rows 2 and 3, only Carl is in Boston and also a Vendor or in TX.
            Dim Fields = {"City", "ID/Status", "State"}, Values As Object() = {"Boston", "Vendor", "TX"}, Ops = {OperatorEnum.EqualTo, OperatorEnum.EqualTo, OperatorEnum.EqualTo}
            ' City = Boston And (ID/Status = Vendor Or State = TX); without the parentheses And binds first.
            Assert.Equal("Carl Lee", Names(ActivityPrint.ACTGetContacts(Fields, Values, {AndOp, OrOp, EndOp}, Ops, {0, 1, 0}, {0, 0, 1})))
            ' With no parens, And binds first, giving (Boston And Vendor) Or TX. That adds Dana
            ' through TX.
            Assert.Equal("Carl Lee,Dana Cole", Names(ActivityPrint.ACTGetContacts(Fields, Values, {AndOp, OrOp, EndOp}, Ops, {0, 0, 0}, {0, 0, 0})))
            ' The single-contact form joins every criterion with the one operator given.
            Assert.Equal("Bob Stone", ActivityPrint.ACTGetContact({"City", "City"}, {"Austin", "Denver"}, OrOp, OperatorEnum.EqualTo).FullName)
            ' No contact is in both Austin and Denver, so the And form returns Nothing.
            Assert.Null(ActivityPrint.ACTGetContact({"City", "City"}, {"Austin", "Denver"}, AndOp, OperatorEnum.EqualTo))
            ' A blank field name gives no list at all; a name that is no field drops its criterion.
            Assert.Null(ActivityPrint.ACTGetContacts({"City", " "}, {"Boston", "x"}, {AndOp, EndOp}, {Ops(0), Ops(0)}, {0, 0}, {0, 0}))
            ' The unknown field's criterion drops out, leaving only City = Boston.
            Assert.Equal("Ann Lee,Carl Lee", Names(ActivityPrint.ACTGetContacts({"City", "No Such Field"}, {"Boston", "x"}, {AndOp, EndOp}, {Ops(0), Ops(0)}, {0, 0}, {0, 0})))
            ' Companies are seeded part-way through the test; the contact lookups above are
            ' unaffected.
            SeedCompanies()
            ' An empty field name makes the company form return Nothing, just as a blank name does
            ' for contacts.
            Assert.Null(ActivityPrint.ACTGetCompanies({"City", ""}, {"Boston", "x"}, {AndOp, EndOp}, {OperatorEnum.Equal, OperatorEnum.Equal}, {0, 0}, {0, 0}))
            ' Company = Acme Or (City = Boston And Company starts with Z), sorted by the given field.
            Dim ByCity = ActivityPrint.ACTGetSortCriteria("City", "Company")
            ' Acme Or (Boston And starts with Z) gives Acme and Zeta Corp. Midway fails the Z
            ' test. Sorting by City puts Zeta Corp (Boston) before Acme (Denver), overriding the
            ' name order.
            Assert.Equal("Zeta Corp,Acme", Names(ActivityPrint.ACTGetCompanies({"Company", "City", "Company"}, {"Acme", "Boston", "Z"}, {OrOp, AndOp, EndOp},
                {OperatorEnum.Equal, OperatorEnum.Equal, OperatorEnum.StartsWith}, {0, 1, 0}, {0, 0, 1}, ByCity)))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyValuesTestForEmptyFields()
        Using TheHost As New Host()
            SeedContacts()
            SeedCompanies()
            SeedGroups()
            ' Contacts: a blank value is a test for an empty field, whatever the operator but NotEqual, which tests for data.
            Dim Ops = {OperatorEnum.Contains, OperatorEnum.EqualTo}
            ' NotEqual with a blank value means "has data", so only Carl, with his empty e-mail,
            ' is dropped.
            Assert.Equal("Ann Lee,Bob Stone,Dana Cole", Names(ActivityPrint.ACTGetContacts({"E-mail"}, {""}, {EndOp}, {OperatorEnum.NotEqual}, {0}, {0})))
            ' Both criteria use NotEqual and are joined by And: the e-mail has data and the city
            ' is not Boston. Bob and Dana qualify, and the single form returns the first of them,
            ' Bob.
            Assert.Equal("Bob Stone", ActivityPrint.ACTGetContact({"E-mail", "City"}, {"", "Boston"}, AndOp, OperatorEnum.NotEqual).FullName)
            ' A blank value for a name that is no field is an error, not a test of the field before it.
            Dim Unknown As Object = "unset"
            ' Exactly one message text is collected while the call runs. It begins with the method
            ' name followed by two spaces.
            Assert.StartsWith("ACTGetContacts:  ", Assert.Single(Host.Dismissed(Sub() Unknown = ActivityPrint.ACTGetContacts({"City", "Shoe Size"}, {"Boston", ""}, {AndOp, EndOp}, {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {0, 0}, {0, 0}))))
            Assert.Null(Unknown)
            ' The blank value with Contains tests for an empty e-mail, and City = Boston narrows
            ' the result to Carl.
            Assert.Equal("Carl Lee", Names(ActivityPrint.ACTGetContacts({"E-mail", "City"}, {"", "Boston"}, {AndOp, EndOp}, Ops, {0, 0}, {0, 0})))
            ' A Nothing value with IsEmptyString behaves the same as "".
            Assert.Equal("Carl Lee", Names(ActivityPrint.ACTGetContacts({"E-mail", "City"}, {Nothing, "Boston"}, {AndOp, EndOp}, {OperatorEnum.IsEmptyString, OperatorEnum.EqualTo}, {0, 0}, {0, 0})))
            ' The two-array single form with a blank value also tests for an empty field.
            Assert.Equal("Carl Lee", ActivityPrint.ACTGetContact({"E-mail", "City"}, {"", "Boston"}).FullName)
            Assert.Equal("Chris Taylor,Pat Morgan,Carl Lee", Names(ActivityPrint.ACTGetContacts("E-mail", "", OperatorEnum.IsEmptyString)))
            ' Companies: a blank value means the field has no data; the data tests ignore the value.
            Assert.Equal("Midway,Zeta Corp", Names(ActivityPrint.ACTGetCompanies({"Phone", "City"}, {"", "Boston"}, {AndOp, EndOp}, {OperatorEnum.Equal, OperatorEnum.Equal}, {0, 0}, {0, 0})))
            ' ContainsData ignores the "x" and keeps the only company with a phone.
            Assert.Equal("Acme", Names(ActivityPrint.ACTGetCompanies({"Phone"}, {"x"}, {EndOp}, {OperatorEnum.ContainsData}, {0}, {0})))
            ' NotEqual with a blank value is read as "contains data".
            Assert.Equal("Acme", Names(ActivityPrint.ACTGetCompanies({"Phone"}, {""}, {EndOp}, {OperatorEnum.NotEqual}, {0}, {0})))
            Assert.Equal("Acme", Names(ActivityPrint.ACTGetCompanies("Phone", "x", OperatorEnum.ContainsData)))
            ' The value is ignored. The single-criterion company form returns Zeta Corp before
            ' Midway, which is creation order, not name order.
            Assert.Equal("Zeta Corp,Midway", Names(ActivityPrint.ACTGetCompanies("Phone", "555-0200", OperatorEnum.DoesNotContainData)))
            ' Groups: a blank value tests for no data, unless Contains Data was asked for.
            Assert.Equal("Support", Names(ActivityPrint.ACTGetGroups({"Description"}, {""}, {EndOp}, {OperatorEnum.EqualTo}, {0}, {0})))
            ' ContainsData overrides the blank-value rule and returns the two groups that have
            ' descriptions.
            Assert.Equal("Sales East,Sales West", Names(ActivityPrint.ACTGetGroups({"Description"}, {""}, {EndOp}, {OperatorEnum.ContainsData}, {0}, {0})))
            ' NotContainsData ignores "team".
            Assert.Equal("Support", Names(ActivityPrint.ACTGetGroups("Description", "team", OperatorEnum.NotContainsData)))
            ' With the default operator, lowercase "support" finds Support, so the match ignores
            ' case.
            Assert.Equal("Support", Names(ActivityPrint.ACTGetGroups("Group", "support")))
        End Using
    End Sub

    <Fact>
    Public Sub XmlForms()
        Using TheHost As New Host()
            SeedContacts()
            SeedCompanies()
            SeedGroups()
            ' City = Boston And ((ID/Status starts with Ven Or State = TX))
            Assert.Equal("Carl Lee", Names(ActivityPrint.ACTGetContactsXML(Xml({"", "City", "Equal To", "Boston", "", "And"}, {"((", "ID/Status", "Starts With", "Ven", "", "Or"}, {"", "State", "Equal To", "TX", "))", "End"}))))
            ' Zip >= "02112" keeps 02115, 73301 and 80202. E-mail Equal To "" then keeps only
            ' Carl.
            Assert.Equal("Carl Lee", Names(ActivityPrint.ACTGetContactsXML(Xml({"", "Zip Code", "Greater Than or Equal To", "02112", "", "And"}, {"", "E-mail", "Equal To", "", "", "End"}))))
            ' Both "Or Equal To" and "or Equal To" are accepted. The query is (zip >= 73301 Or no
            ' e-mail) And name ends with "E". Bob and Dana pass on zip, Carl passes on the empty
            ' e-mail, and Ann fails both. The uppercase "E" matches the lowercase e in each name.
            Assert.Equal("Bob Stone,Carl Lee,Dana Cole", Names(ActivityPrint.ACTGetContactsXML(Xml({"(", "Zip Code", "Greater Than Or Equal To", "73301", "", "Or"}, {"", "E-mail", "Does Not Contain Data", "", ")", "And"}, {"", "Contact", "Ends With", "E", "", "End"}))))
            ' City = Boston Or name starts with A covers all three companies, which come back
            ' sorted by name.
            Assert.Equal("Acme,Midway,Zeta Corp", Names(ActivityPrint.ACTGetCompaniesXML(Xml({"", "City", "Equal To", "Boston", "", "Or"}, {"", "Company", "Starts With", "A", "", "End"}))))
            ' Zeta Corp and Midway have no phone. Of these, only Midway sorts below "N", and it is
            ' not in Denver.
            Assert.Equal("Midway", Names(ActivityPrint.ACTGetCompaniesXML(Xml({"", "Phone", "Equal To", "", "", "And"}, {"(", "Company", "Less Than", "N", "", "And"}, {"", "City", "Not Equal To", "Denver", ")", "End"}))))
            ' (name contains Sales And description contains West) Or no description gives Sales
            ' West and Support.
            Assert.Equal("Sales West,Support", Names(ActivityPrint.ACTGetGroupsXML(Xml({"(", "Group", "Contains", "Sales", "", "And"}, {"", "Description", "Contains", "West", ")", "Or"}, {"", "Description", "Equal To", "", "", "End"}))))
        End Using
    End Sub

    ''' <summary>A saved secondary contact of Contact with this e-mail address.</summary>
    Private Shared Sub AddSecondary(ByVal TheHost As Host, ByVal Contact As Act.Framework.Contacts.Contact, ByVal Email As String)
        ' The new secondary contact is created in the same store and tied to the given contact.
        Dim Secondary As New Act.Framework.Contacts.SecondaryContact(TheHost.Framework.Store, Contact)
        ' The address is written through the descriptor of the SecondaryContact record kind.
        TheHost.Framework.Store.FindField("SecondaryContact", "E-mail").SetValue(Secondary, Email)
        ' Update saves the secondary contact, so the lookups below can find it.
        Secondary.Update()
    End Sub

    <Fact>
    Public Sub EmailAndSecondaryLookups()
        Using TheHost As New Host()
            SeedContacts()
            AddSecondary(TheHost, ActivityPrint.ACTGetContact("Contact", "Carl"), "carl.pa@x.com")
            AddSecondary(TheHost, ActivityPrint.ACTGetContact("Contact", "Dana"), "xbob@x.com")
            ' Only the display names are kept, for the membership checks that follow.
            Dim Columns = ActivityPrint.ACTGetSecondaryLookupFields().Select(Function(c) c.DisplayName).ToList()
            Assert.Contains("Secondary E-mail", Columns)
            Assert.Contains("Any Phone", Columns)
            ' The plain E-mail column is not among the secondary lookup fields.
            Assert.DoesNotContain("E-mail", Columns)
            ' Each address is looked for in every e-mail field, and with IncludeSecondary in the secondary contacts' too.
            Dim Addresses As New ArrayList({"carl.pa@x.com", "bob@x.com"})
            Assert.Equal("Bob Stone", Names(ActivityPrint.ACTGetContactsByEmail(Addresses, True, False, False)))
            Assert.Equal("Bob Stone,Carl Lee", Names(ActivityPrint.ACTGetContactsByEmail(Addresses, True, False, True)))
            ' One address is matched as a primary e-mail and the other through a secondary
            ' contact; the results come back in seed order.
            Assert.Equal("Ann Lee,Carl Lee", Names(ActivityPrint.ACTGetContactsByEmail(New ArrayList({"ann@x.com", "carl.pa@x.com"}), True, False, True)))
            ' No address finds no one.
            Assert.Empty(ActivityPrint.ACTGetContactsByEmail(Nothing, True, False, False))
            ' "Secondary ..." and "Any ..." columns in the grouped form.
            Assert.Equal("Dana Cole", Names(ActivityPrint.ACTGetContacts({"Secondary E-mail", "City"}, {"bob", "Austin"}, {AndOp, EndOp}, {OperatorEnum.Contains, OperatorEnum.EqualTo}, {0, 0}, {0, 0})))
            ' The "Any Phone" column finds Bob through his mobile number.
            Assert.Equal("Bob Stone", Names(ActivityPrint.ACTGetContacts({"Any Phone"}, {"555-0102"}, {EndOp}, {OperatorEnum.EqualTo}, {0}, {0})))
            ' The join argument is left out, and ?. avoids a NullReferenceException if no contact
            ' is found.
            Dim Texts = Host.Dismissed(Sub() Assert.Equal("Carl Lee", ActivityPrint.ACTGetContact({"Secondary E-mail"}, {"carl.pa@x.com"}, , OperatorEnum.EqualTo)?.FullName))
            ' The single-contact form accepts the Secondary column without producing any message.
            Assert.Empty(Texts)
        End Using
    End Sub
End Class
