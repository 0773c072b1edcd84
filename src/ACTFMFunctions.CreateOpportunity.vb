' Builds and saves one opportunity through the Act framework from loosely typed inputs: a process
' and stage name, a status string, dates, a record manager name, eight user fields and parallel
' product arrays. Each input is normalized first, in sequence: stage lookup, status matching, user
' lookup, null strings set to empty, a long name split, and field truncation. Then up to three
' creation calls are tried, each simpler than the one before. After that, products are added if
' none were attached, and details, manager, amount and open date are set again before a final
' Update. Nearly every step swallows its own exceptions, so a failure lowers the result instead of
' raising an error.
Imports System.Data.Odbc
Imports Microsoft.Win32
Imports Act.Framework
Imports Act.Framework.Opportunities
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Users
Imports Act.Framework.Notes
Imports Act.Framework.Features
Imports Act.Framework.Events
Imports Act.Framework.Activities
Imports Act.Framework.Documents
Imports Act.Framework.Markets
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Partial Public Module ACTFMFunctions
#Region "Stage Manager Additions"
    ''' <summary>
    ''' The six product arrays are matched by index, with ProductNames setting the count. Quantity,
    ''' cost, price and discount come in as strings and are converted later. On success the saved
    ''' opportunity is returned. If no creation call succeeds, Nothing is returned.
    ''' </summary>
    Public Function ACTCreateOpportunity(ByVal Contact As Contact, ByVal Groups As GroupList, ByVal Companies As CompanyList, ByVal Name As String, ByVal Probability As Integer, ByVal Status As String, ByVal OpenDate As DateTime, ByVal estCloseDate As DateTime, ByVal MakeItPrivate As Boolean, ByVal Process As String, ByVal Stage As String, _
    ByVal OppTotal As Double, ByVal ProductNames() As String, ByVal ProductIDs() As String, ByVal ProductQuantity() As String, ByVal ProductCost() As String, ByVal ProductPrice() As String, ByVal ProductDiscount() As String, _
    ByVal RecordManager As String, ByVal Details As String, ByVal User1 As String, ByVal User2 As String, ByVal User3 As String, ByVal User4 As String, ByVal User5 As String, ByVal User6 As String, ByVal User7 As String, ByVal User8 As String, ByVal Reason As String, ByVal ReferredBy As String, ByVal Competitor As String) As Opportunity
        Dim CurrentStep As String = ""
        ' An exception that no inner handler catches ends up in the last Catch. The function then
        ' ends without reaching Return and gives Nothing. For example, this happens at the stage
        ' fallback when there are no active processes.
        Try
            'Dimming stuff
            CurrentStep = "Dimming stuff"
            Dim Opp As Opportunity = Nothing
            ' The active processes are read once. They serve both the name lookups below and the
            ' first-stage fallback further down.
            Dim AllProcesses() As Act.Framework.Opportunities.Process = ACTFM.StageManager.ActiveProcesses
            Dim OppStage As Act.Framework.Opportunities.Stage = Nothing
            Dim pi As Integer, si As Integer, ci As Integer
            Dim tempNote As Note

            '---------Determine the Stage---------
            CurrentStep = "Getting the Process and Stage"
            ' Each name match ignores case by comparing upper-cased names. Which branch runs
            ' depends on whether Process and Stage are Nothing or empty. Each branch keeps a
            ' different match when the same stage name appears more than once.
            If Not Process Is Nothing And Not Stage Is Nothing Then
                ' When both names are given, only stages inside the named process are checked.
                ' There is no Exit For, so the last matching stage wins.
                If Process <> "" And Stage <> "" Then
                    For pi = 0 To AllProcesses.Length - 1
                        If AllProcesses(pi).Name.ToUpper = Process.ToUpper Then
                            For si = 0 To AllProcesses(pi).Stages.Length - 1
                                If AllProcesses(pi).Stages(si).Name.ToUpper = Stage.ToUpper Then OppStage = AllProcesses(pi).Stages(si)
                            Next
                        End If
                    Next
                ElseIf Stage <> "" Then
                    ' When Process is empty, every process is searched. The first stage with a
                    ' matching name is taken, and both Exit For statements stop the search there.
                    For pi = 0 To AllProcesses.Length - 1
                        For si = 0 To AllProcesses(pi).Stages.Length - 1
                            If AllProcesses(pi).Stages(si).Name.ToUpper = Stage.ToUpper Then
                                OppStage = AllProcesses(pi).Stages(si)
                                Exit For
                            End If
                        Next
                        If Not OppStage Is Nothing Then
                            Exit For
                        End If
                    Next
                End If
            ElseIf Not Stage Is Nothing Then
                ' When Process is Nothing, every process is searched without stopping, so the last
                ' stage with a matching name across all processes is kept.
                For pi = 0 To AllProcesses.Length - 1
                    For si = 0 To AllProcesses(pi).Stages.Length - 1
                        If AllProcesses(pi).Stages(si).Name.ToUpper = Stage.ToUpper Then OppStage = AllProcesses(pi).Stages(si)
                    Next
                Next
            End If
            '---------Determine the Stage---------

            '---------Determine the close date---------
            CurrentStep = "Estimated Close Date"
            ' If formatting the date throws, the close date is replaced with the current time. The
            ' open date and privacy flag below follow the same pattern.
            Try
                estCloseDate.ToString("yyyy-MM-dd h:mm:ss tt")
            Catch ex As Exception
                estCloseDate = Now()
            End Try
            '---------Determine the close date---------

            '---------Determine the open date---------
            CurrentStep = "Open Date"
            Try
                OpenDate.ToString("yyyy-MM-dd h:mm:ss tt")
            Catch ex As Exception
                OpenDate = Now()
            End Try
            '---------Determine the open date---------

            '---------Determine the privacy---------
            CurrentStep = "MakeItPrivate"
            Try
                MakeItPrivate.ToString()
            Catch ex As Exception
                MakeItPrivate = False
            End Try
            '---------Determine the privacy---------

            '---------Determine the name---------
            CurrentStep = "Name"
            ' Calling ToString on a Name of Nothing throws. The Catch then sets the default name,
            ' so Name is not Nothing from here on.
            Try
                Name.ToString()
            Catch ex As Exception
                Name = "New Opportunity"
            End Try
            '---------Determine the name---------

            '---------Determine the status---------
            CurrentStep = "Getting the Status"
            Dim OppStatus As OpportunityStatus
            ' A Nothing status is treated as "Open". The IsInStr tests run in the order open, won,
            ' lost, activ, and the first that passes sets the status. Text matching none of them,
            ' or an exception, gives Open.
            If Status Is Nothing Then Status = "Open"
            Try
                If IsInStr(Status, "open") Then
                    OppStatus = OpportunityStatus.Open
                ElseIf IsInStr(Status, "won") Then
                    OppStatus = OpportunityStatus.Won
                ElseIf IsInStr(Status, "lost") Then
                    OppStatus = OpportunityStatus.Lost
                ElseIf IsInStr(Status, "activ") Then
                    OppStatus = OpportunityStatus.Active
                Else
                    OppStatus = OpportunityStatus.Open
                End If
            Catch ex As Exception
                OppStatus = OpportunityStatus.Open
            End Try
            '---------Determine the status---------

            '---------Determine the user---------
            CurrentStep = "Getting the User"
            Dim RManager As Act.Framework.Users.User = Nothing
            Try
                ' If no user is found for RecordManager, the current user is used. If the lookup
                ' throws, RManager stays Nothing. That affects the note creation and SetManager
                ' calls later.
                RManager = ACTFM.Users.GetUser(RecordManager)
                If RManager Is Nothing Then RManager = ACTFM.CurrentUser
            Catch ex As Exception
            End Try
            '---------Determine the user---------

            '---------Validate the stage---------
            CurrentStep = "Double-checking stage"
            ' If no stage was matched, the first stage of the first active process is used. With
            ' no active processes this line throws into the last Catch.
            If OppStage Is Nothing Then OppStage = AllProcesses(0).Stages(0)
            '---------Validate the stage---------

            '---------Validate fields---------
            CurrentStep = "Checking the Extra Fields"
            ' These text fields are set to empty so that the Length calls in the truncation steps
            ' and the error message below do not hit Nothing.
            If User1 Is Nothing Then User1 = ""
            If User2 Is Nothing Then User2 = ""
            If User3 Is Nothing Then User3 = ""
            If User4 Is Nothing Then User4 = ""
            If User5 Is Nothing Then User5 = ""
            If User6 Is Nothing Then User6 = ""
            If User7 Is Nothing Then User7 = ""
            If User8 Is Nothing Then User8 = ""
            If Details Is Nothing Then Details = ""
            If Reason Is Nothing Then Reason = ""
            If ReferredBy Is Nothing Then ReferredBy = ""
            If Competitor Is Nothing Then Competitor = ""
            '---------Validate fields---------

            '---------Get the blank OPI---------
            CurrentStep = "BlankOPI"
            Dim blankOPI() As OpportunityProductInfo
            ' ReDim to -1 makes an empty array. The second creation attempt uses it to create the
            ' opportunity with no products.
            ReDim blankOPI(-1)
            '---------Get the blank OPI---------

            '---------Split the name---------
            CurrentStep = "Details"
            Dim NameTail As String = ""
            CurrentStep = "Opp Name Length"
            ' A name over 65 characters is split at its first "-", or at its first ":" if there is
            ' no "-". The text after the separator, plus a CRLF, becomes NameTail, which goes in
            ' front of Details. For example, "Acme - Renewal ..." becomes Name "Acme " and
            ' NameTail " Renewal ...". The part kept as Name is not shortened further.
            If Name.Length > 65 Then
                Dim ReversedName As String
                Try
                    If IsInStr(Name, "-") Then
                        NameTail = Mid(Name, InStr(Name, "-") + 1, Len(Name)) & vbCrLf
                        Name = Mid(Name, 1, InStr(Name, "-") - 1)
                    ElseIf IsInStr(Name, ":") Then
                        NameTail = Mid(Name, InStr(Name, ":") + 1, Len(Name)) & vbCrLf
                        Name = Mid(Name, 1, InStr(Name, ":") - 1)
                    Else
                        ' With no separator, the text past the first 65 characters plus a CRLF
                        ' becomes NameTail.
                        NameTail = Mid(Name, 66) & vbCrLf
                        Name = Mid(Name, 1, 65)
                    End If
                Catch ex As Exception
                    ' If splitting throws, the first 65 characters are passed through strrev. The
                    ' name is then shortened by the position of the first space in that result.
                    ReversedName = strrev(Mid(Name, 1, 65))
                    Name = Mid(Name, 1, 65 - InStr(ReversedName, " "))
                End Try
            End If
            Try
                ' A trailing "-" is removed. If Name is empty, Mid is called with a start of 0 and
                ' throws, which is ignored.
                If Mid(Name, Len(Name), 1) = "-" Then Name = Mid(Name, 1, Len(Name) - 1)
            Catch ex As Exception
            End Try
            '---------Split the name---------

            '---------Make sure the extra fields aren't too long---------
            Dim FieldLength As Integer
            CurrentStep = "Opp Field 1"
            If User1 Is Nothing = False Then
                Try
                    ' A value is cut only if the field length reported for it is positive. For
                    ' example, a 60-character value with a length of 50 keeps its first 50
                    ' characters. If the lookup throws, the value is left as it is. The fields
                    ' below follow the same steps.
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 1", EntityType.Opportunity)
                    If User1.Length > FieldLength And FieldLength > 0 Then User1 = Mid(User1, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Opp Field 2"
            If User2 Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 2", EntityType.Opportunity)
                    If User2.Length > FieldLength And FieldLength > 0 Then User2 = Mid(User2, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Opp Field 3"
            If User3 Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 3", EntityType.Opportunity)
                    If User3.Length > FieldLength And FieldLength > 0 Then User3 = Mid(User3, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Opp Field 4"
            If User4 Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 4", EntityType.Opportunity)
                    If User4.Length > FieldLength And FieldLength > 0 Then User4 = Mid(User4, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Opp Field 5"
            If User5 Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 5", EntityType.Opportunity)
                    If User5.Length > FieldLength And FieldLength > 0 Then User5 = Mid(User5, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Opp Field 6"
            If User6 Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 6", EntityType.Opportunity)
                    If User6.Length > FieldLength And FieldLength > 0 Then User6 = Mid(User6, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Opp Field 7"
            If User7 Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 7", EntityType.Opportunity)
                    If User7.Length > FieldLength And FieldLength > 0 Then User7 = Mid(User7, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Opp Field 8"
            If User8 Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("OPPORTUNITY FIELD 8", EntityType.Opportunity)
                    If User8.Length > FieldLength And FieldLength > 0 Then User8 = Mid(User8, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Referred By"
            If ReferredBy Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("Referred By", EntityType.Opportunity)
                    If ReferredBy.Length > FieldLength And FieldLength > 0 Then ReferredBy = Mid(ReferredBy, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Reason"
            If Reason Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("Reason", EntityType.Opportunity)
                    If Reason.Length > FieldLength And FieldLength > 0 Then Reason = Mid(Reason, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            CurrentStep = "Competitor"
            If Competitor Is Nothing = False Then
                Try
                    FieldLength = ACTGetFieldLength("Competitor", EntityType.Opportunity)
                    If Competitor.Length > FieldLength And FieldLength > 0 Then Competitor = Mid(Competitor, 1, FieldLength)
                Catch ex As Exception
                End Try
            End If
            '---------Make sure the extra fields aren't too long---------

            '---------Attempt to create the opp---------
            Try
                ' The eight field descriptors are read once. GetDataAsTypeForField uses them to
                ' convert each text value to its field's type, in all three creation paths.
                CurrentStep = "Creating the Opp"

                'User fields
                Dim u1 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 1", "Opportunity", False, False)
                Dim u2 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 2", "Opportunity", False, False)
                Dim u3 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 3", "Opportunity", False, False)
                Dim u4 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 4", "Opportunity", False, False)
                Dim u5 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 5", "Opportunity", False, False)
                Dim u6 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 6", "Opportunity", False, False)
                Dim u7 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 7", "Opportunity", False, False)
                Dim u8 As Act.Framework.Opportunities.OpportunityFieldDescriptor = ACTGetDBFieldObject("OPPORTUNITY FIELD 8", "Opportunity", False, False)

                Dim ProductInfos() As OpportunityProductInfo
                Try

                    ' There is one entry per product name, and the other product arrays are read
                    ' by the same index. If ProductNames is Nothing, this throws and ProductInfos stays
                    ' Nothing, which makes the first creation attempt fail. If another array is
                    ' shorter, the inner Catch skips the remaining fields of that product.
                    ReDim ProductInfos(ProductNames.Length - 1)

                    ' Each product's name, item number, cost, price, quantity and discount are
                    ' set, in that order, from the same index of each array. GStr and GVal convert
                    ' the values.
                    For pn As Integer = 0 To ProductInfos.Length - 1
                        Try
                            ProductInfos(pn).Name = GStr(ProductNames(pn))
                            ProductInfos(pn).ItemNumber = GStr(ProductIDs(pn))
                            ProductInfos(pn).Cost = GVal(ProductCost(pn))
                            ProductInfos(pn).Price = GVal(ProductPrice(pn))
                            ProductInfos(pn).Quantity = GVal(ProductQuantity(pn))
                            ProductInfos(pn).Discount = GVal(ProductDiscount(pn))
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                End Try


                Try
                    ' The first attempt sets everything in one call, including products, groups
                    ' and companies. estCloseDate is passed twice and OpenDate is passed twice,
                    ' and the description is NameTail followed by Details.
                    Opp = ACTFM.Opportunities.CreateOpportunity(Name, NameTail & Details, MakeItPrivate, Contact, OppStage, OpenDate, estCloseDate, Probability, estCloseDate, CDec(OppTotal), Reason, OppStatus, RManager, Competitor, ReferredBy, _
                                                     GetDataAsTypeForField(u1, User1), GetDataAsTypeForField(u2, User2), GetDataAsTypeForField(u3, User3), _
                                                     GetDataAsTypeForField(u4, User4), GetDataAsTypeForField(u5, User5), GetDataAsTypeForField(u6, User6), _
                                                     GetDataAsTypeForField(u7, User7), GetDataAsTypeForField(u8, User8), ProductInfos, Groups, Companies, OpenDate)

                Catch ex As Exception
                    Try
                        ' The second attempt repeats the full call with the empty product array.
                        ' Products can then be added one at a time further down.
                        Opp = ACTFM.Opportunities.CreateOpportunity(Name, NameTail & Details, MakeItPrivate, Contact, OppStage, OpenDate, estCloseDate, Probability, estCloseDate, CDec(OppTotal), Reason, OppStatus, RManager, Competitor, ReferredBy, _
                                                         GetDataAsTypeForField(u1, User1), GetDataAsTypeForField(u2, User2), GetDataAsTypeForField(u3, User3), _
                                                         GetDataAsTypeForField(u4, User4), GetDataAsTypeForField(u5, User5), GetDataAsTypeForField(u6, User6), _
                                                         GetDataAsTypeForField(u7, User7), GetDataAsTypeForField(u8, User8), blankOPI, Groups, Companies, OpenDate)
                    Catch ex2 As Exception
                        ' The last attempt creates the opportunity with only name, status, stage,
                        ' close date and privacy. The other values are set on the object
                        ' afterward.
                        Opp = ACTFM.Opportunities.CreateOpportunity(Name, OppStatus, OppStage, estCloseDate, MakeItPrivate)
                        Dim NoteTypes() As Act.Framework.Notes.NoteType = ACTFM.Notes.GetNoteTypes
                        Dim ti As Integer
                        Dim tempNoteType As NoteType
                        ' The loop looks for a note type named exactly "Note". If several match,
                        ' the last one is used. If none matches, tempNoteType stays Nothing.
                        For ti = 0 To NoteTypes.Length - 1
                            If NoteTypes(ti).Name = "Note" Then
                                tempNoteType = NoteTypes(ti)
                            End If
                        Next
                        ' This uses RManager.ID, so if the user lookup threw and RManager is
                        ' Nothing, the note is not made; the fields below are still set and saved.
                        Try
                            ' In this path the description is saved as a note linked to the
                            ' contact, groups, companies and the new opportunity, with RManager as
                            ' its user.
                            tempNote = ACTFM.Notes.CreateNote(tempNoteType, NameTail & Details, Now(), MakeItPrivate, _
                                                              ACTFM.Contacts.GetContactAsContactList(Contact), Groups, Companies, ACTFM.Opportunities.GetOpportunityAsOpportunityList(Opp), Nothing, RManager.ID, RManager.ID)
                        Catch ex4 As Exception
                        End Try

                        ' These values were arguments of the full creation call, so they are set
                        ' here by hand. The Update below saves them.
                        Opp.OpenDate = OpenDate
                        Opp.Probability = Probability


                        Opp.ProductTotal = OppTotal
                        Opp.Reason = Reason


                        Opp.Competitor = Competitor
                        Opp.Source = ReferredBy

                        ' The converted user field values are set the same way as in the full
                        ' call, so the record ends up the same.
                        Opp.User1 = GetDataAsTypeForField(u1, User1)
                        Opp.User2 = GetDataAsTypeForField(u2, User2)
                        Opp.User3 = GetDataAsTypeForField(u3, User3)
                        Opp.User4 = GetDataAsTypeForField(u4, User4)
                        Opp.User5 = GetDataAsTypeForField(u5, User5)
                        Opp.User6 = GetDataAsTypeForField(u6, User6)
                        Opp.User7 = GetDataAsTypeForField(u7, User7)
                        Opp.User8 = GetDataAsTypeForField(u8, User8)


                        Try
                            Opp.Update()
                        Catch ex3 As Exception
                        End Try
                    End Try
                End Try

            Catch ex As Exception
                ' The first message box shows the length of each text value that was passed in.
                ' The second shows the error and stack trace. Execution then continues, but Opp
                ' may be Nothing, and every step after this would then fail quietly.
                MsgBox("Name.Length:  " & Name.Length & vbCrLf & _
                       "User1.Length:  " & User1.Length & vbCrLf & _
                       "User2.Length:  " & User2.Length & vbCrLf & _
                       "User3.Length:  " & User3.Length & vbCrLf & _
                       "User4.Length:  " & User4.Length & vbCrLf & _
                       "User5.Length:  " & User5.Length & vbCrLf & _
                       "User6.Length:  " & User6.Length & vbCrLf & _
                       "User7.Length:  " & User7.Length & vbCrLf & _
                       "User8.Length:  " & User8.Length & vbCrLf & _
                       "Reason.Length:  " & Reason.Length & vbCrLf & _
                       "Competitor.Length:  " & Competitor.Length & vbCrLf & _
                       "ReferredBy.Length:  " & ReferredBy.Length)
                MsgBox("Error creating opportunity:  " & ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            End Try
            '---------Attempt to create the opp---------

            Try
                ' Products are added one at a time only if the opportunity has none yet. That
                ' happens after the second or third creation attempt, or if the product array was
                ' empty. If Opp is Nothing, this line throws and the whole block is skipped.
                If Opp.Products.Length = 0 Then
                    '---------Add the products---------
                    CurrentStep = "Products"
                    ' Unlike the product array built for creation, this loop checks ProductNames
                    ' for Nothing first. Each product's fields have their own fallback.
                    If ProductNames Is Nothing = False Then
                        Dim ProdName As String
                        For ci = 0 To ProductNames.Length - 1
                            Try
                                ' A missing or empty name defaults to "Product " plus the index.
                                ' For example, an empty ProductNames(2) gives "Product 2".
                                ProdName = "Product " & ci
                                Dim ProdID As String = ""
                                Dim ProdCost As Decimal = 0
                                Dim ProdPrice As Decimal = 0
                                Dim ProdQuan As Decimal = 0
                                Dim ProdDisc As Decimal = 0


                                Try
                                    ' If ProductNames(ci) is Nothing, Length throws. The Catch
                                    ' then keeps the default name.
                                    If ProductNames(ci).Length <> 0 Then
                                        ProdName = ProductNames(ci)

                                    End If
                                Catch ex As Exception
                                    ProdName = "Product " & ci
                                End Try
                                Try
                                    ProdID = ProductIDs(ci)
                                Catch ex As Exception
                                    ProdID = ""
                                End Try
                                Try
                                    ' The string is converted to Decimal implicitly. Text that
                                    ' cannot be converted, or an index past the end of a shorter
                                    ' array, gives 0. Price, quantity and discount work the same
                                    ' way.
                                    ProdCost = ProductCost(ci)
                                Catch ex As Exception
                                    ProdCost = 0
                                End Try
                                Try
                                    ProdPrice = ProductPrice(ci)
                                Catch ex As Exception
                                    ProdPrice = 0
                                End Try
                                Try
                                    ProdQuan = ProductQuantity(ci)
                                Catch ex As Exception
                                    ProdQuan = 0
                                End Try
                                Try
                                    ProdDisc = ProductDiscount(ci)
                                Catch ex As Exception
                                    ProdDisc = 0
                                End Try

                                Try
                                    ' Products that fail to add are skipped. The loop continues
                                    ' with the next index.
                                    Opp.AddProduct(ProdName, ProdID, ProdCost, ProdPrice, ProdQuan, ProdDisc)
                                Catch ex As Exception
                                End Try
                            Catch ex As Exception
                            End Try
                        Next

                    End If
                    '---------Add the products---------
                End If
            Catch ex As Exception
            End Try

            '---------Set the remaining fields---------
            CurrentStep = "Details"
            Try
                ' Details is set again because the minimal creation call did not set it, while the
                ' note above holds only a copy of the text.
                Opp.Details = NameTail & Details
            Catch ex As Exception
            End Try
            CurrentStep = "Record Manager"
            Try
                ' The manager is set in every path, including the minimal one, which does not take
                ' a manager. If RManager is Nothing and this throws, the error is ignored.
                Opp.SetManager(RManager, ACTFM.Features)
            Catch ex As Exception
            End Try
            CurrentStep = "Total"
            Try
                ' If formatting the total throws, it becomes 0 before it is written to Amount.
                OppTotal.ToString("#,###")
            Catch ex As Exception
                OppTotal = 0
            End Try
            Try
                Opp.Amount = OppTotal
            Catch ex As Exception
            End Try
            CurrentStep = "OpenDate"
            Try
                OpenDate.ToString("yyyy-MM-dd h:mm:ss tt")
            Catch ex As Exception
                OpenDate = Now()
            End Try
            Try
                ' The open date is set again after the same formatting check, so all three
                ' creation paths end with the same OpenDate.
                Opp.OpenDate = OpenDate
            Catch ex As Exception
            End Try
            Try
                ' Saves the products and the fields set after creation. A failed save is ignored,
                ' and Opp is still returned.
                Opp.Update()
            Catch ex As Exception
            End Try
            '---------Set the remaining fields---------

            Return Opp
        Catch ex As Exception
        End Try
    End Function
#End Region
End Module
