' Writes one value into a named field of an Act.Framework object that is passed in late-bound,
' choosing the write path from the object's runtime class name. A field descriptor is looked up
' first through ACTGetDBFieldObject, with "Zip" and "Zip Code" tried as alternates for each other.
' Several field names are handled directly: record manager goes to SetRecordManager, create date
' is written with a SQL UPDATE, and the name fields rebuild FullName and then call SetNameParts.
' Every other field casts the descriptor to the type's own descriptor class and hands it to
' SetDataWithField. Each stage first sets ErrorLocation, so a failure is rethrown with the name of
' that stage.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports C1.Win.C1FlexGrid
Imports System.Data.SqlClient

Partial Public Module ACTFMFunctions

#Region "ACT! FM Helper Functions"

    ''' <summary>
    ''' Data may be DBNull; only the generic path below turns it into an empty string, while the
    ''' special branches convert their value through GStr or GDate.
    ''' </summary>
    Public Sub SetData(ByVal ACTObject As Object, ByVal FieldName As String, ByVal Data As Object, Optional ByVal ExpandedSearch As Boolean = False)
        ' Updated before each stage so the message thrown by the Catch block names the step that
        ' failed.
        Dim ErrorLocation As String = ""
        Try
            ErrorLocation = "Getting the Object Type"
            Dim CurrentFieldName As String = FieldName
            ' The runtime class name in upper case, e.g. "CONTACT" for a Contact object; it drives
            ' both the descriptor lookup and the Select Case at the end, where a name matching no
            ' Case writes nothing.
            Dim ObjectType As String = UCase(ACTObject.GetType().Name)
            ' The lookup runs before any special-name check, but its result is used only on the
            ' generic path further down.
            Dim f = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, False)

            ' A miss on "Zip" retries as "Zip Code" and the reverse, in any letter case.
            ' CurrentFieldName keeps the alternate for the messages and retry lookups below, while
            ' FieldName keeps the caller's name for the special-name checks.
            If f Is Nothing Then
                If CurrentFieldName.ToUpper = "ZIP" Then
                    CurrentFieldName = "Zip Code"
                    f = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, False)
                ElseIf CurrentFieldName.ToUpper = "ZIP CODE" Then
                    CurrentFieldName = "Zip"
                    f = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, False)
                End If
            End If

            ' A blank field name returns without writing anything, even though the lookup above
            ' has already run.
            If FieldName.Trim = "" Then
                Exit Sub
            End If

            ErrorLocation = "Checking for special fields - fieldname: " & FieldName

            ' Every special-name test compares UCase(FieldName), so matching ignores letter case.
            If UCase(FieldName) = "RECORD MANAGER" Then
                SetRecordManager(ACTObject, Data)
                Exit Sub
            End If

            If UCase(FieldName) = "CREATE DATE" Then
                ' The create date goes straight to the database rather than through the framework:
                ' the connection is switched to ACTFM.CurrentDatabase and the row in TBL_CONTACT
                ' is keyed by the object's ID.
                Using objConn As New SqlClient.SqlConnection(GetConnectionString())
                objConn.Open()
                objConn.ChangeDatabase(ACTFM.CurrentDatabase)

                Dim objCmd As New SqlClient.SqlCommand("UPDATE TBL_CONTACT SET CREATEDATE = @CreateDate WHERE CONTACTID = @ContactID", objConn)
                ' The value is sent as text made of the short date and short time forms of
                ' GDate(Data). Seconds are dropped, and the format follows the current culture
                ' settings.
                objCmd.Parameters.AddWithValue("@CreateDate", GDate(Data).ToShortDateString & " " & GDate(Data).ToShortTimeString)
                objCmd.Parameters.AddWithValue("@ContactID", ACTObject.ID.ToString)
                objCmd.ExecuteNonQuery()
                objCmd.Dispose()
                objConn.Close()
                End Using

                Exit Sub
            End If

            ' The current FullName is split into a title before the first name (Title), a middle
            ' part, and a suffix after the last name (Suffix). It is then rebuilt with the new
            ' first name. With "Dr. John Q Smith Jr", FN "John" and LN "Smith": Title = "Dr.", MN =
            ' "Q", Suffix = "Jr", and the new first name "Jack" gives "Dr. Jack Q Smith Jr".
            If UCase(FieldName) = "FIRST NAME" Then
                ' The cast requires a Contact; any other object throws here and is reported
                ' through the outer Catch.
                Dim curContact As Act.Framework.Contacts.Contact = ACTObject

                Dim FN As String = GStr(ACTObject.FirstName)
                Dim LN As String = GStr(ACTObject.LastName)
                Dim MN As String = ""
                Dim FullName As String = GStr(ACTObject.FullName)
                Dim Title As String = ""
                Dim Suffix As String = ""

                Dim FirstNameEnd As Integer

                If FN.Length > 0 Then
                    Try
                        ' Gives the 1-based position just past the first name, found without
                        ' regard to case: in "Dr. John Q Smith Jr" with FN "John", InStr gives 5,
                        ' so FirstNameEnd is 9.
                        FirstNameEnd = InStr(FullName, FN, CompareMethod.Text) + Len(FN)
                        Try
                            ' With the example, Mid(FullName, 1, 9) is "Dr. John "; removing
                            ' "John" and trimming leaves the title "Dr.".
                            Title = Mid(FullName, 1, FirstNameEnd).Trim.Replace(FN, "").Trim
                        Catch ex As Exception
                        End Try

                        ' Keeps the text after the first name, "Q Smith Jr" in the example.
                        FullName = Mid(FullName, FirstNameEnd + 1, Len(FullName))
                    Catch ex As Exception
                    End Try
                    ' Only when the split above failed (FirstNameEnd is still 0), so a first name
                    ' that also occurs inside the last or middle name is left there.
                    If FirstNameEnd = 0 Then FullName = FullName.Replace(FN, "")
                End If

                If LN.Length > 0 Then
                    Try
                        ' The suffix is the rest of the name from one character past the last name.
                        Suffix = Mid(FullName, InStr(FullName, LN, CompareMethod.Text) + Len(LN) + 1).Trim
                        ' With "Q Smith Jr", InStr finds "Smith" at 3, so Suffix starts at 3 + 5 +
                        ' 1 = 9 ("Jr") and FullName becomes Mid(FullName, 1, 2) = "Q ". When the
                        ' last name is absent, the length of -1 makes Mid throw, and the Catch
                        ' leaves FullName unchanged.
                        FullName = Mid(FullName, 1, InStr(FullName, LN, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    ' Removes any copy of the last name still in the remaining text, which covers
                    ' the case where the cut above threw.
                    FullName = FullName.Replace(LN, "")
                End If


                MN = FullName.Trim

                Try
                    ' Drops a leading copy of the first name from the middle part, comparing
                    ' without regard to case.
                    If Mid(MN, 1, Len(FN)).ToUpper = FN.ToUpper Then
                        MN = Mid(MN, Len(FN) + 1, Len(MN))
                    End If
                Catch ex As Exception
                End Try

                MN = MN.Trim


                Try
                    ' If Mid receives a start position below 1, as when MN is shorter than LN, it
                    ' throws, and the Catch leaves MN as it is.
                    If Mid(MN.Trim, Len(MN.Trim) - Len(LN.Trim) + 1 - 1, Len(LN.Trim)).ToUpper = LN.Trim.ToUpper Then
                        MN = Mid(MN.Trim, 1, Len(MN.Trim) - Len(LN.Trim))
                    End If
                Catch ex As Exception
                End Try

                MN = MN.Trim


                Try
                    ' Missing parts leave doubled spaces here. For example, with no title, middle
                    ' name or suffix, the string is " Jack  Smith ".
                    Dim CombinedData As String = Title.Trim & " " & GStr(Data).Trim & " " & MN.Trim & " " & LN.Trim & " " & Suffix.Trim
                    ' Each pass turns pairs of spaces into one, so the four passes reduce any run
                    ' of up to 16 spaces to a single space; the example becomes "Jack Smith".
                    CombinedData = CombinedData.Trim.Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ")

                    ' FullName is set before SetNameParts passes the parts explicitly. Any
                    ' exception in either call is swallowed, so the method returns normally even
                    ' when nothing was written.
                    curContact.FullName = CombinedData

                    curContact.ContactFields.SetNameParts(CombinedData, GStr(Data).Trim, MN.Trim, LN.Trim)
                Catch ex As Exception
                End Try


                Exit Sub
            End If

            ' Parses the name the same way as the first-name branch, except that all inputs are
            ' trimmed first. The new value then takes the last name's place in the rebuilt name.
            If UCase(FieldName) = "LAST NAME" Then
                Dim curContact As Act.Framework.Contacts.Contact = ACTObject

                Dim FN As String = GStr(ACTObject.FirstName).Trim
                Dim LN As String = GStr(ACTObject.LastName).Trim
                Dim MN As String = ""
                Dim FullName As String = GStr(ACTObject.FullName).Trim
                Dim Title As String = ""
                Dim Suffix As String = ""

                Dim FirstNameEnd As Integer

                If FN.Length > 0 Then
                    Try
                        FirstNameEnd = InStr(FullName, FN, CompareMethod.Text) + Len(FN)
                        Try
                            Title = Mid(FullName, 1, FirstNameEnd).Trim.Replace(FN, "").Trim
                        Catch ex As Exception
                        End Try

                        FullName = Mid(FullName, FirstNameEnd + 1, Len(FullName))
                    Catch ex As Exception
                    End Try
                    ' Only when the split above failed (FirstNameEnd is still 0), so a first name
                    ' that also occurs inside the last or middle name is left there.
                    If FirstNameEnd = 0 Then FullName = FullName.Replace(FN, "")
                End If

                If LN.Length > 0 Then
                    Try
                        Suffix = Mid(FullName, InStr(FullName, LN, CompareMethod.Text) + Len(LN) + 1).Trim
                        FullName = Mid(FullName, 1, InStr(FullName, LN, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    FullName = FullName.Replace(LN, "")
                End If


                MN = FullName.Trim

                Try
                    If Mid(MN, 1, Len(FN)).ToUpper = FN.ToUpper Then
                        MN = Mid(MN, Len(FN) + 1, Len(MN))
                    End If
                Catch ex As Exception
                End Try

                MN = MN.Trim


                Try
                    If Mid(MN.Trim, Len(MN.Trim) - Len(LN.Trim) + 1 - 1, Len(LN.Trim)).ToUpper = LN.Trim.ToUpper Then
                        MN = Mid(MN.Trim, 1, Len(MN.Trim) - Len(LN.Trim))
                    End If
                Catch ex As Exception
                End Try

                MN = MN.Trim

                Try
                    ' Title, unchanged first name, middle part, new last name and suffix, in that
                    ' order.
                    Dim CombinedData As String = Title.Trim & " " & FN.Trim & " " & MN.Trim & " " & GStr(Data).Trim & " " & Suffix.Trim
                    CombinedData = CombinedData.Trim.Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ")

                    curContact.FullName = CombinedData

                    ' The new last name is passed to SetNameParts as well, so the stored parts
                    ' agree with the rebuilt FullName.
                    curContact.ContactFields.SetNameParts(CombinedData, FN.Trim, MN.Trim, GStr(Data).Trim)
                Catch ex As Exception
                End Try

                Exit Sub
            End If

            ' The title and suffix are split off as in the other name branches. The middle name is
            ' then replaced outright by the new value, so the leftover middle text in FullName is
            ' not used.
            If UCase(FieldName) = "MIDDLE NAME" Then
                Dim curContact As Act.Framework.Contacts.Contact = ACTObject

                Dim FN As String = GStr(ACTObject.FirstName).Trim
                Dim LN As String = GStr(ACTObject.LastName).Trim
                Dim MN As String = ""
                Dim FullName As String = GStr(ACTObject.FullName).Trim
                Dim Title As String = ""
                Dim Suffix As String = ""

                Dim FirstNameEnd As Integer

                If FN.Length > 0 Then
                    Try
                        FirstNameEnd = InStr(FullName, FN, CompareMethod.Text) + Len(FN)
                        Try
                            Title = Mid(FullName, 1, FirstNameEnd).Trim.Replace(FN, "").Trim
                        Catch ex As Exception
                        End Try

                        FullName = Mid(FullName, FirstNameEnd + 1, Len(FullName))
                    Catch ex As Exception
                    End Try
                    ' Only when the split above failed (FirstNameEnd is still 0), so a first name
                    ' that also occurs inside the last or middle name is left there.
                    If FirstNameEnd = 0 Then FullName = FullName.Replace(FN, "")
                End If

                If LN.Length > 0 Then
                    Try
                        Suffix = Mid(FullName, InStr(FullName, LN, CompareMethod.Text) + Len(LN) + 1).Trim
                        FullName = Mid(FullName, 1, InStr(FullName, LN, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    FullName = FullName.Replace(LN, "")
                End If


                ' An empty Data clears the middle name from the rebuilt name.
                MN = GStr(Data).Trim

                Try
                    Dim CombinedData As String = Title.Trim & " " & FN.Trim & " " & MN.Trim & " " & LN.Trim & " " & Suffix.Trim
                    CombinedData = CombinedData.Trim.Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ")

                    curContact.FullName = CombinedData

                    curContact.ContactFields.SetNameParts(CombinedData, FN.Trim, MN.Trim, LN.Trim)
                Catch ex As Exception
                End Try

                Exit Sub
            End If

            ' Replaces the whole full name as given, without splitting it into parts.
            If UCase(FieldName) = "CONTACT" Then
                ACTObject.FullName = GStr(Data)
                Exit Sub
            End If

            If UCase(FieldName) = "NAME SUFFIX" Then
                ' Appends to the current full name with a space even when Data is empty, so each
                ' call adds another suffix.
                ACTObject.FullName = GStr(ACTObject.FullName) & " " & GStr(Data)
                Exit Sub
            End If

            If UCase(FieldName) = "NAME PREFIX" Then
                ' Prepends in the same way, so each call adds another prefix.
                ACTObject.FullName = GStr(Data) & " " & GStr(ACTObject.FullName)
                Exit Sub
            End If

            ErrorLocation = "Checking for null data"
            If TypeOf Data Is System.DBNull Then
                Data = ""
            End If


            ErrorLocation = "Getting the field object for field """ & CurrentFieldName & """."

            ' A lookup that resolved to the "Record Creator" descriptor for some other name asks
            ' the user whether to continue. Answering Yes writes the value through that
            ' descriptor.
            If f IsNot Nothing AndAlso f.DisplayName.ToString = "Record Creator" And UCase(CurrentFieldName) <> "RECORD CREATOR" Then
                Dim Answer As Integer = MsgBox(CurrentFieldName & " appears to be an invalid field name.  Do you want to continue?", MsgBoxStyle.YesNo)
                If Answer = vbNo Then
                    Exit Sub
                End If
            End If


            ErrorLocation = "Getting the field reference and calling SetDataWithField"
            ' Each Case casts f to the descriptor class for its object type. If the first lookup
            ' returned Nothing, it retries with True as the fourth argument before calling
            ' SetDataWithField.
            Select Case ObjectType
                Case "CONTACT"
                    Dim cf As Act.Framework.Contacts.ContactFieldDescriptor = f
                    If cf Is Nothing Then
                        cf = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If

                    SetDataWithField(ACTObject, cf, Data)
                Case "COMPANY"
                    Dim cf As Act.Framework.Companies.CompanyFieldDescriptor = f
                    If cf Is Nothing Then
                        cf = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If

                    SetDataWithField(ACTObject, cf, Data)
                Case "GROUP"
                    Dim cf As Act.Framework.Groups.GroupFieldDescriptor = f
                    If cf Is Nothing Then
                        cf = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If

                    SetDataWithField(ACTObject, cf, Data)
                Case "NOTE"
                    Dim cf As Act.Framework.Notes.NoteFieldDescriptor = f
                    If cf Is Nothing Then
                        cf = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If

                    SetDataWithField(ACTObject, cf, Data)
                Case "HISTORY"
                    Dim cf As Act.Framework.Histories.HistoryFieldDescriptor = f
                    If cf Is Nothing Then
                        cf = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If

                    SetDataWithField(ACTObject, cf, Data)
                Case "OPPORTUNITY"
                    Dim cf As Act.Framework.Opportunities.OpportunityFieldDescriptor = f
                    If cf Is Nothing Then
                        cf = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If

                    SetDataWithField(ACTObject, cf, Data)
                Case "PRODUCT"
                    ' Product fields use a descriptor class from the Opportunities namespace.
                    Dim po As Act.Framework.Opportunities.ProductFieldDescriptor = f
                    If po Is Nothing Then
                        po = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If

                    SetDataWithField(ACTObject, po, Data)
                ' Secondary contacts share the contact descriptor class.
                Case "SECONDARYCONTACT"
                    Dim cf As Act.Framework.Contacts.ContactFieldDescriptor = f
                    If cf Is Nothing Then
                        cf = ACTGetDBFieldObject(CurrentFieldName, ObjectType, True, True)
                    End If
                    SetDataWithField(ACTObject, cf, Data)
            End Select
            Exit Sub
        Catch ex As Exception
#If CONFIG = "Debug" Then
            ' Debug builds show the stage and message in a box before rethrowing.
            MsgBox("Location: " & ErrorLocation & vbNewLine & vbNewLine & ex.Message)
#End If
            ' The new exception carries the stage, the message and the stack trace as text only;
            ' the original exception is not attached as its inner exception.
            Throw New Exception("Error running SetData.  Error occurred while " & ErrorLocation & vbNewLine & ex.Message & vbNewLine & vbNewLine & ex.StackTrace)
        End Try
    End Sub

#End Region

End Module
