' Finds Act! contacts by field criteria. Each function resolves field names to lookup criteria
' columns, converts values (booleans to ValueEnum True/False, blanks to null, empty-string or
' has-data tests), wraps them in Criteria objects and runs LookupContactsReplace. It then reads
' the matching contacts back from the lookup. The single-contact overloads return the first match
' or Nothing, and the list overloads return the whole ContactList, sorted when sort criteria are
' given. Names containing "Secondary" are matched against ACTGetSecondaryLookupFields by display
' name instead of being resolved through field descriptors. Errors either return Nothing silently
' or show a MsgBox naming the step that failed.
Imports System.Web

Partial Public Module ACTFMFunctions

#Region "Contacts..."
    ''' <summary>
    ''' Looks up contacts by one field and returns the first contact in the list, or Nothing when
    ''' the lookup yields no list or an empty one. SearchType defaults to Contains, so a partial
    ''' value can match.
    ''' </summary>
    Public Function ACTGetContact(ByVal FieldName As String, ByVal FieldValue As Object, Optional ByVal SearchType As Act.Framework.Lookups.OperatorEnum = Act.Framework.Lookups.OperatorEnum.Contains) As Act.Framework.Contacts.Contact
        On Error GoTo Error_Handler

        Dim cFD As Act.Framework.Contacts.ContactFieldDescriptor
        Dim cCol As Act.Framework.Lookups.CriteriaColumn
        Dim cList As Act.Framework.Contacts.ContactList
        Dim cLook As Act.Framework.Lookups.ContactLookup
        Dim lCriteria() As Act.Framework.Lookups.Criteria

        ' The descriptor is only used here to detect Boolean fields. Their value is replaced by
        ' ValueEnum.True or ValueEnum.False, so a passed True becomes ValueEnum.True before the
        ' criterion is built.
        cFD = ACTGetDBFieldObject(FieldName, "Contact", False, False)
        If cFD.ACTFieldType = Act.Framework.Database.FieldDataType.Boolean Then
            If GBool(FieldValue) Then
                FieldValue = Act.Framework.Lookups.ValueEnum.True
            Else
                FieldValue = Act.Framework.Lookups.ValueEnum.False
            End If
        End If

        ' The descriptor is fetched a second time to build the criteria column, with the same
        ' arguments as above.
        cCol = ACTFM.Lookups.GetCriteriaColumn(ACTGetDBFieldObject(FieldName, "Contact", False, False))

        ' A single criterion is built with the joining operator and parentheses left at their
        ' defaults, since nothing follows it.
        lCriteria = {New Act.Framework.Lookups.Criteria(, , , cCol, SearchType, FieldValue)}
        cLook = ACTFM.Lookups.LookupContactsReplace(lCriteria, True, True)
        cList = cLook.GetContacts()
        If cList Is Nothing = False AndAlso cList.Count > 0 Then
            Return cList.Item(0)
        Else
            Return Nothing
        End If

' Any runtime error jumps here, and the function ends without a message and returns Nothing.
Error_Handler:
    End Function

    ''' <summary>
    ''' Matches several fields at once, joined by JoiningOperator, and returns the first matching
    ''' contact. FieldValue must have at least as many elements as FieldName, because both are
    ''' indexed by the same i.
    ''' </summary>
    Public Function ACTGetContact(ByVal FieldName() As String, ByVal FieldValue() As Object, Optional ByVal JoiningOperator As Act.Framework.Lookups.LogicalOperator = Act.Framework.Lookups.LogicalOperator.And, Optional ByVal SearchType As Act.Framework.Lookups.OperatorEnum = Act.Framework.Lookups.OperatorEnum.Contains) As Act.Framework.Contacts.Contact
        On Error GoTo Error_Handler

        Dim cFD As Act.Framework.Contacts.ContactFieldDescriptor
        Dim cCol As Act.Framework.Lookups.CriteriaColumn
        Dim cList As Act.Framework.Contacts.ContactList
        Dim cCon As Act.Framework.Contacts.Contact
        Dim myMessage As String = "Dimming Everything"
        Dim myDBFieldName As String, myDBTableName As String
        Dim i As Integer
        Dim cLook As Act.Framework.Lookups.ContactLookup
        ' One criterion slot per field name, so the criteria line up with the input arrays by
        ' index.
        Dim lCriteria(FieldName.Length - 1) As Act.Framework.Lookups.Criteria

        ' myMessage records the current step so the error handler can report where a failure
        ' happened.
        myMessage = "For i = 0 to FieldName.Length - 1 (" & FieldName.Length - 1 & ")"
        For i = 0 To FieldName.Length - 1
            cCol = Nothing
            ' Fields without "Secondary" in their name are resolved by database table and field
            ' name. If that yields no column, they fall back to the column built from the field
            ' descriptor.
            If IsInStr(FieldName(i), "Secondary") = False Then
                myDBFieldName = ACTGetDBFieldName(FieldName(i), "Contact", False, False, False)
                myDBTableName = ACTGetDBTableName(FieldName(i), "Contact", False, False, False)
                myMessage = "Getting cColumn for " & myDBTableName & "." & myDBFieldName
                cCol = ACTFM.Lookups.GetCriteriaColumn(myDBTableName, myDBFieldName, True)
                If cCol Is Nothing Then
                    cCol = ACTFM.Lookups.GetCriteriaColumn(ACTGetDBFieldObject(FieldName(i), "Contact", False, True))
                End If
            Else
                ' For secondary fields the column is chosen by comparing display names without
                ' regard to case. If none matches, cCol stays Nothing for this criterion.
                Dim cLookupFields() As Act.Framework.Lookups.CriteriaColumn = ACTGetSecondaryLookupFields()
                For ii = 0 To cLookupFields.Length - 1
                    If cLookupFields(ii).DisplayName.ToString.ToUpper = FieldName(i).ToUpper Then
                        cCol = cLookupFields(ii)
                        Exit For
                    End If
                Next
            End If

            ' Only the last criterion gets LogicalOperator.None. With three fields and And,
            ' criteria 0 and 1 carry And and criterion 2 carries None. Because the parameter
            ' itself is overwritten, this must stay the last use of JoiningOperator in the loop.
            If i = FieldName.Length - 1 Then JoiningOperator = Act.Framework.Lookups.LogicalOperator.None

            ' The Boolean conversion writes back into FieldValue(i). The caller's array shares its
            ' elements, so the caller sees ValueEnum values afterwards.
            cFD = ACTGetDBFieldObject(FieldName(i), "Contact", False, False)
            If cFD.ACTFieldType = Act.Framework.Database.FieldDataType.Boolean Then
                If GBool(FieldValue(i)) Then
                    FieldValue(i) = Act.Framework.Lookups.ValueEnum.True
                Else
                    FieldValue(i) = Act.Framework.Lookups.ValueEnum.False
                End If
            End If

            ' A Nothing or empty string value becomes a null test, an empty-string test when
            ' the caller asked for IsEmptyString, or a has-data test for NotEqual. SearchType is
            ' not otherwise used for these values.
            If FieldValue(i) Is Nothing OrElse (TypeOf FieldValue(i) Is String AndAlso CStr(FieldValue(i)) = "") Then
                If SearchType = Act.Framework.Lookups.OperatorEnum.NotEqual Then
                    lCriteria(i) = New Act.Framework.Lookups.Criteria(JoiningOperator, , , cCol, Act.Framework.Lookups.OperatorEnum.ContainsData, Act.Framework.Lookups.ValueEnum.ContainsData)
                ElseIf SearchType <> Act.Framework.Lookups.OperatorEnum.IsEmptyString Then
                    lCriteria(i) = New Act.Framework.Lookups.Criteria(JoiningOperator, , , cCol, Act.Framework.Lookups.OperatorEnum.IsNull, Act.Framework.Lookups.ValueEnum.IsEmptyString)
                Else
                    lCriteria(i) = New Act.Framework.Lookups.Criteria(JoiningOperator, , , cCol, Act.Framework.Lookups.OperatorEnum.IsEmptyString, Act.Framework.Lookups.ValueEnum.IsEmptyString)
                End If
            Else
                ' Non-blank values use the caller's SearchType and value unchanged.
                lCriteria(i) = New Act.Framework.Lookups.Criteria(JoiningOperator, , , cCol, SearchType, FieldValue(i))
            End If
        Next

        myMessage = "Populating cLookup"
        ' All criteria go to the lookup in one call. The resulting lookup then supplies the
        ' contact list.
        cLook = ACTFM.Lookups.LookupContactsReplace(lCriteria, True, True)

        myMessage = "Populating cList"
        cList = cLook.GetContacts

        myMessage = "Making sure that cList isn't nothing, and is longer than 0 elements"
        If cList Is Nothing = False AndAlso cList.Count > 0 Then
            cCon = cList.Item(0)

            ' The locals are cleared before returning. The found contact was already copied to
            ' cCon, so it is unaffected.
            myMessage = Nothing
            cList = Nothing
            cLook = Nothing
            lCriteria = Nothing

            myDBFieldName = Nothing
            myDBTableName = Nothing
            i = Nothing

            Return cCon
        Else
            myMessage = Nothing
            cList = Nothing
            cLook = Nothing
            lCriteria = Nothing

            myDBFieldName = Nothing
            myDBTableName = Nothing
            cCon = Nothing

            ' A garbage collection is forced only on the no-match path.
            GC.Collect()

            Return Nothing
        End If

Error_Handler:
        ' After showing the message, the function returns Nothing, because no return value has
        ' been set on this path.
        MsgBox("ACTGetContact:  " & Err.Description & vbCrLf & _
               "Error occurred while " & myMessage)
    End Function

    ''' <summary>
    ''' Returns every contact matching one field, or Nothing if any exception is raised, since the
    ''' Catch block is empty.
    ''' </summary>
    Public Function ACTGetContacts(ByVal FieldName As String, ByVal FieldValue As Object, Optional ByVal SearchType As Act.Framework.Lookups.OperatorEnum = Act.Framework.Lookups.OperatorEnum.Contains) As Act.Framework.Contacts.ContactList
        Try
            Dim cCol As Act.Framework.Lookups.CriteriaColumn
            Dim cList As Act.Framework.Contacts.ContactList
            Dim cLook As Act.Framework.Lookups.ContactLookup
            Dim lCriteria() As Act.Framework.Lookups.Criteria

            ' The column is first looked up on the "Contacts" table by the name as passed. Only
            ' when that fails is it built from the field descriptor.
            cCol = ACTFM.Lookups.GetCriteriaColumn("Contacts", FieldName, False)
            If cCol Is Nothing Then
                cCol = ACTFM.Lookups.GetCriteriaColumn(ACTGetDBFieldObject(FieldName, "Contact", False, False))
            End If

            Dim myFieldValue As Object
            ' For IsEmptyString and IsNull searches the passed value is ignored and
            ' ValueEnum.IsEmptyString is sent instead.
            If SearchType = Act.Framework.Lookups.OperatorEnum.IsEmptyString Or SearchType = Act.Framework.Lookups.OperatorEnum.IsNull Then
                myFieldValue = Act.Framework.Lookups.ValueEnum.IsEmptyString
            Else
                Dim cFD As Act.Framework.Contacts.ContactFieldDescriptor = ACTGetDBFieldObject(FieldName, "Contact", False, False)
                If cFD.ACTFieldType = Act.Framework.Database.FieldDataType.Boolean Then
                    If GBool(FieldValue) Then
                        myFieldValue = Act.Framework.Lookups.ValueEnum.True
                    Else
                        myFieldValue = Act.Framework.Lookups.ValueEnum.False
                    End If
                    ' Reassigning FieldValue only changes the local copy, because the parameter is
                    ' a ByVal Object.
                    FieldValue = myFieldValue
                ElseIf TypeOf FieldValue Is Date Then
                    ' Dates become year-month-day text without leading zeros, so month three is
                    ' written as 3 rather than 03.
                    myFieldValue = CDate(FieldValue).ToString("yyyy-M-d")
                ElseIf TypeOf FieldValue Is Date Then
                    myFieldValue = CDate(FieldValue).ToString("yyyy-M-d h:mm:ss")
                ElseIf TypeOf FieldValue Is String Then
                    myFieldValue = FieldValue
                Else
                    ' Any other type is converted to text with CStr before it is put into the
                    ' criterion.
                    myFieldValue = CStr(FieldValue)
                End If
            End If

            lCriteria = {New Act.Framework.Lookups.Criteria(, , , cCol, SearchType, myFieldValue)}
            cLook = ACTFM.Lookups.LookupContactsReplace(lCriteria, True, True)
            cList = cLook.GetContacts()

            Return cList
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Same single-field lookup but sorted by SortCriteria. The search type is fixed to Contains
    ''' here.
    ''' </summary>
    Public Function ACTGetContacts(ByVal FieldName As String, ByVal FieldValue As Object, ByVal SortCriteria As Act.Shared.Collections.SortCriteria()) As Act.Framework.Contacts.ContactList
        On Error GoTo Error_Handler

        Dim cCol As Act.Framework.Lookups.CriteriaColumn
        Dim cList As Act.Framework.Contacts.ContactList
        Dim cLook As Act.Framework.Lookups.ContactLookup
        Dim lCriteria() As Act.Framework.Lookups.Criteria
        Dim mySearchType As Act.Framework.Lookups.OperatorEnum = Act.Framework.Lookups.OperatorEnum.Contains
        Dim myDBFieldName As String, myDBTableName As String

        myDBFieldName = ACTGetDBFieldName(FieldName, "Contact", False, False, False)
        myDBTableName = ACTGetDBTableName(FieldName, "Contact", False, False, False)
        ' Unlike the other overload, there is no fallback to the field descriptor. If this lookup
        ' finds no column, the criterion is built with Nothing.
        cCol = ACTFM.Lookups.GetCriteriaColumn(myDBTableName, myDBFieldName, True)

        Dim myFieldValue As Object
        If mySearchType = Act.Framework.Lookups.OperatorEnum.IsEmptyString Or mySearchType = Act.Framework.Lookups.OperatorEnum.IsNull Then
            myFieldValue = Act.Framework.Lookups.ValueEnum.IsEmptyString
        Else
            Dim cFD As Act.Framework.Contacts.ContactFieldDescriptor = ACTGetDBFieldObject(FieldName, "Contact", False, False)
            If cFD.ACTFieldType = Act.Framework.Database.FieldDataType.Boolean Then
                If GBool(FieldValue) Then
                    myFieldValue = Act.Framework.Lookups.ValueEnum.True
                Else
                    myFieldValue = Act.Framework.Lookups.ValueEnum.False
                End If
                FieldValue = myFieldValue
            ElseIf TypeOf FieldValue Is Date Then
                myFieldValue = CDate(FieldValue).ToString("yyyy-M-d")
            ElseIf TypeOf FieldValue Is Date Then
                myFieldValue = CDate(FieldValue).ToString("yyyy-M-d h:mm:ss")
            ElseIf TypeOf FieldValue Is String Then
                myFieldValue = FieldValue
            Else
                myFieldValue = CStr(FieldValue)
            End If
        End If

        lCriteria = {New Act.Framework.Lookups.Criteria(, , , cCol, mySearchType, myFieldValue)}
        cLook = ACTFM.Lookups.LookupContactsReplace(lCriteria, True, True)
        ' Sorting is applied when the contacts are read from the lookup, not when the criteria are
        ' built.
        cList = cLook.GetContacts(SortCriteria)

        Return cList

Error_Handler:
        ' After the message the function exits and returns Nothing.
        MsgBox("ACTGetContacts:  " & Err.Description)
        Exit Function
    End Function

    ''' <summary>
    ''' The most general lookup. FieldName, FieldValue, JoiningOperator, SearchType, LeftParens and
    ''' RightParens are parallel arrays indexed by i. Each must have at least as many elements as
    ''' FieldName, and the parentheses counts let callers group criteria.
    ''' </summary>
    Public Function ACTGetContacts(ByVal FieldName() As String, ByVal FieldValue() As Object, _
        ByVal JoiningOperator() As Act.Framework.Lookups.LogicalOperator, _
        ByVal SearchType() As Act.Framework.Lookups.OperatorEnum, _
        ByVal LeftParens() As Byte, ByVal RightParens() As Byte, _
        Optional ByVal SortCriteria() As Act.Shared.Collections.SortCriteria = Nothing) As Act.Framework.Contacts.ContactList

        Dim myMessage As String = "Dimming Everything"
        Dim myDBFieldName As String, myDBTableName As String
        Dim i As Integer
        Dim cList As Act.Framework.Contacts.ContactList
        Dim cFD As Act.Framework.Contacts.ContactFieldDescriptor
        Dim cCol As Act.Framework.Lookups.CriteriaColumn
        Dim cLook As Act.Framework.Lookups.ContactLookup
        Dim lCriteria(FieldName.Length - 1) As Act.Framework.Lookups.Criteria
        Dim myCriteriaText As String

        Try
            myMessage = "Doing the for i = 0 stuff"
            For i = 0 To FieldName.Length - 1
                Dim myFieldValue As Object
                cCol = Nothing
                myMessage = "Getting MyFieldName and MyTableName for passed value:  " & General.GStr(FieldName(i))
                ' A single blank field name makes the whole lookup return Nothing, before any
                ' search runs.
                If Trim(General.GStr(FieldName(i))) = "" Then
                    Return Nothing
                End If
                ' Names containing "Secondary " or "Any " (with the trailing space) go to the
                ' secondary-field branch. All other names are resolved through the field
                ' descriptor.
                If IsInStr(General.GStr(FieldName(i)), "Secondary ") = False And _
                        IsInStr(General.GStr(FieldName(i)), "Any ") = False Then
                    ' We know the item is not a secondary field, so we need to find
                    ' The appropriate Field, table, and understand what type of data
                    ' Object it should be.
                    cFD = ACTGetDBFieldObject(General.GStr(FieldName(i)), "Contact", False, True)
                    ' The descriptor is requested with its fourth argument True, and the column is
                    ' built from it. Table and field names are only tried when that gives no
                    ' column.
                    If cFD Is Nothing = False Then cCol = ACTFM.Lookups.GetCriteriaColumn(cFD)
                    If cCol Is Nothing Then
                        myDBFieldName = General.GStr(ACTGetDBFieldName(FieldName(i), "Contact", False, False, False))
                        myDBTableName = General.GStr(ACTGetDBTableName(FieldName(i), "Contact", False, False, False))
                        myMessage = "Getting cColumn for " & myDBTableName & "." & myDBFieldName
                        cCol = ACTFM.Lookups.GetCriteriaColumn(myDBTableName, myDBFieldName, True)
                    End If
                    myMessage = "Setting lCriteria(" & i & ")"
                    If SearchType(i) = Act.Framework.Lookups.OperatorEnum.IsEmptyString Or SearchType(i) = Act.Framework.Lookups.OperatorEnum.IsNull Then
                        myFieldValue = Act.Framework.Lookups.ValueEnum.IsEmptyString
                    ElseIf General.GStr(FieldValue(i)).Trim.Length = 0 Then
                        myFieldValue = Act.Framework.Lookups.ValueEnum.IsEmptyString
                        ' Blank values become an IsNull test unless IsEmptyString was asked for, or a
                        ' ContainsData test for NotEqual. The change is written into the caller's
                        ' SearchType array, because an array passed ByVal still shares its elements.
                        If SearchType(i) <> Act.Framework.Lookups.OperatorEnum.IsEmptyString Then SearchType(i) = If(SearchType(i) = Act.Framework.Lookups.OperatorEnum.NotEqual, Act.Framework.Lookups.OperatorEnum.ContainsData, Act.Framework.Lookups.OperatorEnum.IsNull)
                    Else
                        ' When no descriptor was found, the value is marked with the "[SKIPME]"
                        ' text, and no criterion is created for this index.
                        If cFD Is Nothing = False Then
                            If cFD.ACTFieldType = Act.Framework.Database.FieldDataType.Boolean Then
                                If GBool(FieldValue(i)) Then
                                    myFieldValue = Act.Framework.Lookups.ValueEnum.True
                                Else
                                    myFieldValue = Act.Framework.Lookups.ValueEnum.False
                                End If
                                FieldValue(i) = myFieldValue
                            ElseIf TypeOf FieldValue(i) Is Date Or TypeOf FieldValue(i) Is DateTime Then
                                ' Dates are turned into text with the default ToString, unlike the
                                ' fixed formats in the single-field overloads.
                                myFieldValue = CDate(FieldValue(i)).ToString()
                            ElseIf TypeOf FieldValue(i) Is String Then
                                myFieldValue = FieldValue(i)
                            Else
                                myFieldValue = CStr(FieldValue(i))
                            End If
                        Else
                            myFieldValue = "[SKIPME]"
                        End If
                    End If
                Else
                    Dim cLookupFields() As Act.Framework.Lookups.CriteriaColumn = ACTGetSecondaryLookupFields()
                    For ii = 0 To cLookupFields.Length - 1
                        ' A secondary column matches on either its display name or its underlying
                        ' column name, without regard to case.
                        If cLookupFields(ii).DisplayName.ToString.ToUpper = FieldName(i).ToUpper Or _
                            cLookupFields(ii).Column.Name.ToUpper = FieldName(i).ToUpper Then
                            cCol = cLookupFields(ii)
                            Exit For
                        End If
                    Next
                    ' Secondary field values are passed through as given, without Boolean or blank
                    ' handling.
                    myFieldValue = FieldValue(i)
                End If

                ' Skipped indexes leave lCriteria(i) as Nothing, so the array can hold gaps.
                If General.GStr(myFieldValue) <> "[SKIPME]" Then
                    lCriteria(i) = New Act.Framework.Lookups.Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cCol, SearchType(i), myFieldValue)
                End If
            Next
            Try
                ' The last slot always has its operator forced to None. If that slot was skipped
                ' and is Nothing, the resulting exception is swallowed by this inner Try.
                lCriteria(lCriteria.Length - 1).LogicalOperator = Act.Framework.Lookups.LogicalOperator.None
            Catch ex As Exception
            End Try
            myMessage = "Creating cLookup"
            cLook = ACTFM.Lookups.LookupContactsReplace(lCriteria, True, True)

            myMessage = "Getting cList"
            ' SortCriteria is optional, so the unsorted GetContacts is used when none was passed.
            If SortCriteria Is Nothing = False Then
                cList = cLook.GetContacts(SortCriteria)
            Else
                cList = cLook.GetContacts()
            End If

            For i = 0 To lCriteria.Length - 1
                myCriteriaText &= "Criteria(" & i & ") = New Criteria(" & JoiningOperator(i).ToString() & ", (" & LeftParens(i) & "), (" & _
                            RightParens(i) & "), " & FieldName(i) & ", " & _
                            SearchType(i).ToString() & ", " & FieldValue(i) & ")" & vbNewLine
            Next

            Return cList
        Catch ex As Exception
            ' Builds one line of text per criterion from the caller's arrays for the error
            ' message. By this point those arrays may already hold converted Boolean values and
            ' rewritten blank-value search types.
            For i = 0 To lCriteria.Length - 1
                myCriteriaText &= "Criteria(" & i & ") = New Criteria(" & JoiningOperator(i).ToString() & ", (" & LeftParens(i) & "), (" & _
                            RightParens(i) & "), " & FieldName(i) & ", " & _
                            SearchType(i).ToString() & ", " & FieldValue(i) & ")" & vbNewLine
            Next
            ' The message includes the failing step, every criterion and the stack trace. The
            ' function then returns Nothing.
            MsgBox("ACTGetContacts:  " & ex.Message & vbCrLf & "Error occurred while " & myMessage & vbCrLf & myCriteriaText & vbCrLf & "There are " & lCriteria.Length & " criteria total." & vbCrLf & ex.StackTrace)
        End Try
    End Function
#End Region

End Module
