' Builds Act contact and group lookups from parallel criteria arrays, from XML criteria tables, or
' from a list of e-mail addresses. The XML functions read the first table of a DataSet and turn
' each row into one criterion. A row gives the left parentheses in column 0, the field name in 2,
' the operator text in 3, the value in 4, the right parentheses in 5 and the joining word in 6.
' The resulting arrays go to ACTGetContacts or to the array overload of ACTGetGroups, where index
' i of every array describes the same criterion. ACTGetContactsByEmail builds such arrays itself
' as one long Or chain of EqualTo tests.
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.MetaData
Imports Act.Shared.Collections
Imports Act.UI

Partial Public Module ACTFMFunctions

#Region " Misc "
    ''' <summary>
    ''' Converts an XML criteria table into parallel arrays and runs a contact lookup with them. An
    ''' empty table gives zero-length arrays, because Dim x(-1) creates an empty array. A document
    ''' with no table makes Tables(0) throw.
    ''' </summary>
    Public Function ACTGetContactsXML(ByVal TheXML As String) As ContactList
        Dim TheDS As New DataSet
        TheDS.ReadXml(StringToStream(TheXML))
        Dim ThisTable = TheDS.Tables(0)
        Dim iCount = ThisTable.Rows.Count
        Dim sFields(iCount - 1) As String
        Dim oValue(iCount - 1) As Object
        Dim ThisRow As DataRow
        Dim Oper() As LogicalOperator = New LogicalOperator((iCount - 1)) {}
        Dim i As Integer
        Dim LeftParens() As Byte
        Dim RightParens() As Byte
        Dim SearchType() As OperatorEnum = New OperatorEnum((iCount - 1)) {}

        ReDim LeftParens(iCount - 1)
        ReDim RightParens(iCount - 1)
        For i = 0 To (iCount - 1)
            ThisRow = ThisTable.Rows(i)
            sFields(i) = CStr(ThisRow.Item(2))
            oValue(i) = ThisRow.Item(4)
            ' A joining word other than And, Or or End leaves that slot at the enum's default
            ' value.
            Select Case ThisRow.Item(6)
                Case "And"
                    Oper(i) = LogicalOperator.And
                Case "Or"
                    Oper(i) = LogicalOperator.Or
                Case "End"
                    Oper(i) = LogicalOperator.None
            End Select
            ' Both capitalisations of the multi-word operators are accepted, and the "[days]"
            ' labels map to the same operator as their short forms. Unknown text leaves the
            ' array's default value in the slot.
            Select Case ThisRow.Item(3)
                Case "Between" : SearchType(i) = OperatorEnum.[Between]
                Case "Contains" : SearchType(i) = OperatorEnum.Contains
                Case "Contains Data" : SearchType(i) = OperatorEnum.ContainsData
                Case "Does Not Contain Data" : SearchType(i) = OperatorEnum.NotContainsData
                Case "Ends With" : SearchType(i) = OperatorEnum.EndsWith
                Case "Equal To" : SearchType(i) = OperatorEnum.EqualTo
                Case "Greater Than" : SearchType(i) = OperatorEnum.GreaterThan
                Case "Greater Than Or Equal To", "Greater Than or Equal To" : SearchType(i) = OperatorEnum.GreaterThanOrEqualTo
                Case "Less Than" : SearchType(i) = OperatorEnum.LessThan
                Case "Less Than Or Equal To", "Less Than or Equal To" : SearchType(i) = OperatorEnum.LessThanOrEqualTo
                Case "Not Equal To" : SearchType(i) = OperatorEnum.NotEqualTo
                Case "On Or After", "On or After" : SearchType(i) = OperatorEnum.OnOrAfter
                Case "On Or Before", "On or Before" : SearchType(i) = OperatorEnum.OnOrBefore
                Case "Starts With" : SearchType(i) = OperatorEnum.StartsWith
                Case "Within Last", "Within Last [days]" : SearchType(i) = OperatorEnum.WithinLast
                Case "Within Next", "Within Next [days]" : SearchType(i) = OperatorEnum.WithinNext
                Case "Older Than", "Older Than [days]" : SearchType(i) = OperatorEnum.OlderThan
                Case "After Next", "After Next [days]" : SearchType(i) = OperatorEnum.AfterNext
                Case "Month Equals" : SearchType(i) = OperatorEnum.MonthEquals
                Case "Day Equals" : SearchType(i) = OperatorEnum.DayEquals
                Case "Year Equals" : SearchType(i) = OperatorEnum.YearEquals
            End Select
            ' The parenthesis count is the length of the cell's text, so "((" gives 2 and an empty
            ' cell gives 0. A Byte holds at most 255, so longer text cannot be stored here.
            LeftParens(i) = CStr(ThisRow.Item(0)).Length
            RightParens(i) = CStr(ThisRow.Item(5)).Length
        Next
        Return ACTGetContacts(sFields, oValue, Oper, SearchType, LeftParens, RightParens)
    End Function

    ''' <summary>
    ''' Returns the contact-entity lookup columns whose display name contains "Secondary" or "Any",
    ''' as judged by IsInStr. The array is rebuilt on every call.
    ''' </summary>
    Public Function ACTGetSecondaryLookupFields() As CriteriaColumn()
        Dim MyEntity As Entity
        Dim Fields() As CriteriaColumn
        Dim Results() As CriteriaColumn
        Dim i As Integer

        MyEntity = ACTFM.SchemaMetaData.EntityByName.Item("CONTACT")
        Fields = ACTFM.Lookups.GetColumnsByEntity(MyEntity)
        Dim lc As New List(Of CriteriaColumn)
        For i = 0 To (Fields.Length - 1)
            ' The non-short-circuit Or means both tests run for every column.
            If IsInStr(Fields(i).DisplayName, "Secondary") Or IsInStr(Fields(i).DisplayName, "Any") Then
                lc.Add(Fields(i))
            End If
        Next
        Results = lc.ToArray
        Return Results
    End Function
#End Region

    ''' <summary>
    ''' Returns a ContactList as Object: any contact whose e-mail fields equal one of the addresses,
    ''' optionally also matching the "Secondary E-mail" column. A null address list is treated as
    ''' empty.
    ''' </summary>
    Public Function ACTGetContactsByEmail(ByVal EmailAddresses As ArrayList,
                                          ByVal ReturnList As Boolean, ByVal IncludeUsers As Boolean,
                                          ByVal IncludeSecondary As Boolean) As Object
        If EmailAddresses Is Nothing Then
            EmailAddresses = New ArrayList()
        End If
        Try
            Dim MyEmailFields As ArrayList
            MyEmailFields = ACTGetEmailFieldsForEntity(EntityType.Contact)
            ' lCount is the last array index, not a length. With 2 e-mail fields and 3 addresses
            ' it is 2*3-1 = 5, which gives six slots. IncludeSecondary adds one slot per address,
            ' making it 8.
            Dim lCount As Integer = ((MyEmailFields.Count * EmailAddresses.Count) - 1)
            If IncludeSecondary Then
                lCount += EmailAddresses.Count
            End If
            Dim MyFieldNames As New List(Of String)
            Dim MyValue As New List(Of String)
            Dim MyOper() As LogicalOperator = New LogicalOperator(lCount) {}
            Dim i As Integer
            Dim x As Integer
            Dim iCount As Integer
            Dim LeftParens() As Byte
            Dim RightParens() As Byte
            Dim SearchType() As OperatorEnum = New OperatorEnum(lCount) {}
            Dim MyContacts As ContactList
            ReDim LeftParens(lCount)
            ReDim RightParens(lCount)

            ' Slots are filled field by field: field 0 with each address, then field 1 with each
            ' address, and so on. iCount starts at 0 and ends one past the last primary slot.
            For i = 0 To MyEmailFields.Count - 1
                For x = 0 To EmailAddresses.Count - 1
                    MyFieldNames.Add(MyEmailFields(i).DisplayName.ToString())
                    MyValue.Add(CStr(EmailAddresses(x)))
                    MyOper(iCount) = LogicalOperator.Or
                    SearchType(iCount) = OperatorEnum.EqualTo
                    LeftParens(iCount) = CByte(0)
                    RightParens(iCount) = CByte(0)
                    iCount = iCount + 1
                Next
            Next

            ' The loop below reads SecCol.DisplayName, so it needs a column whose display name is
            ' exactly "Secondary E-mail". Without one, SecCol stays Nothing and the exception goes
            ' to the Catch.
            If IncludeSecondary Then
                Dim SecCol As CriteriaColumn = Nothing
                For i = 0 To ACTGetSecondaryLookupFields.Length - 1
                    If ACTGetSecondaryLookupFields(i).DisplayName = "Secondary E-mail" Then
                        SecCol = ACTGetSecondaryLookupFields(i)
                        Exit For
                    End If
                Next
                For i = 0 To EmailAddresses.Count - 1
                    'Add secondary email criteria to MyFieldNames, MyOper, MyValue, and SearchType
                    Dim secCount As Integer = lCount - (EmailAddresses.Count - 1 - i)
                    MyFieldNames.Add(SecCol.DisplayName.ToString())
                    MyValue.Add(CStr(EmailAddresses(i)))
                    MyOper(secCount) = LogicalOperator.Or
                    SearchType(secCount) = OperatorEnum.EqualTo
                    LeftParens(secCount) = CByte(0)
                    RightParens(secCount) = CByte(0)
                Next
            End If

            ' Every earlier criterion is joined with Or, so the last slot gets None to end the
            ' chain. With no addresses there are no slots, and the lookup finds no one.
            If MyOper.Length > 0 Then MyOper(MyOper.Length - 1) = LogicalOperator.None

            ' The field-name and value lists grow in the same order the slots were filled, so
            ' their arrays line up index by index with the operator arrays.
            MyContacts = ACTGetContacts(MyFieldNames.ToArray, MyValue.ToArray(), MyOper, SearchType, LeftParens, RightParens)
            ACTGetContactsByEmail = MyContacts
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Single-criterion group lookup. The display name is resolved to a database field and table,
    ''' and that column is looked up for the given operator and value.
    ''' </summary>
    Public Function ACTGetGroups(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal SearchType As OperatorEnum = OperatorEnum.EqualTo) As GroupList
        '   Description:  Returns a GroupList based on a simple lookup by FieldName and value of FieldValue (Given
        '                 a OperatorEnum specified by SearchType).
        On Error GoTo err_Handler
        Dim SearchField As String = ACTGetDBFieldName(FieldName, "Group", False, False, False)
        Dim SearchTable As String = ACTGetDBTableName(FieldName, "Group", False, False, False)
        Dim SearchValue As Object
        Dim cColumn As CriteriaColumn    'var for criteriaColumn with our passed "Field"
        Dim gList As GroupList 'var for GroupList of results of gLookup
        Dim gLookup As GroupLookup 'var for Lookup we'll use to obtain gList

        ' The two data-presence operators take ValueEnum.ContainsData as their value, so
        ' FieldValue is ignored for them.
        If SearchType = OperatorEnum.ContainsData Or SearchType = OperatorEnum.NotContainsData Then
            SearchValue = ValueEnum.ContainsData
        Else
            SearchValue = FieldValue
        End If
        cColumn = ACTFM.Lookups.GetCriteriaColumn(SearchTable, SearchField, True)
        gLookup = ACTFM.Lookups.LookupGroupsReplace(SearchValue, SearchType, cColumn)  'Create gLookup with passed arguments
        ' Passing Nothing asks GetGroups for an unsorted list.
        gList = gLookup.GetGroups(Nothing) 'Get List of Groups based on Lookup
        ACTGetGroups = gList
        Exit Function
' Any failure shows a message box and falls through to the end, so the caller gets Nothing instead
' of an exception.
err_Handler:
        MsgBox("ACTGetGroups:  " & Err.Description)
    End Function

    ''' <summary>
    ''' Builds one Criteria per index and runs one group lookup over them all. Every array is
    ''' indexed by FieldName's length, so a shorter array raises an error here. MyProc records the
    ''' current step so the error message can name it.
    ''' </summary>
    Public Function ACTGetGroups(ByVal FieldName() As String, ByVal FieldValue() As String, ByVal JoiningOperator() As LogicalOperator, ByVal SearchType() As OperatorEnum, ByVal LeftParens() As Byte, ByVal RightParens() As Byte, Optional ByVal SortCriteria() As SortCriteria = Nothing) As GroupList
        Dim MyProc As String
        On Error GoTo err_Handler
        MyProc = "Dimming Everythin"
        Dim lCriteria(FieldName.Length - 1) As Criteria
        Dim i As Integer
        Dim MyFieldName As String
        Dim MyFieldTable As String
        Dim cColumn As CriteriaColumn 'var for criteriaColumn with our passed "Field"
        Dim gList As GroupList 'var for GroupList of results of gLookup
        Dim gLookup As GroupLookup 'var for Lookup we'll use to obtain gList
        MyProc = "Doing the for i = 0 stuff"
        For i = 0 To FieldName.Length - 1
            MyProc = "Getting MyFieldName and MyTableName for passed value:  " & FieldName(i)
            MyFieldName = ACTGetDBFieldName(FieldName(i), "Group", False, False, False)
            MyFieldTable = ACTGetDBTableName(FieldName(i), "Group", False, False, False)
            MyProc = "Getting cColumn for " & MyFieldTable & "." & MyFieldName
            cColumn = ACTFM.Lookups.GetCriteriaColumn(MyFieldTable, MyFieldName, True)   'Get CriteriaColumn from our field
            MyProc = "Setting lCriteria(" & i & ")"
            ' An empty value becomes a data-presence test. With ContainsData it stays
            ' ContainsData. With any other operator, for example EqualTo and "", it becomes
            ' NotContainsData and finds groups whose field is empty.
            If FieldValue(i) = "" Then
                If SearchType(i) <> OperatorEnum.ContainsData Then
                    lCriteria(i) = New Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, OperatorEnum.NotContainsData, ValueEnum.ContainsData)
                Else
                    lCriteria(i) = New Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, OperatorEnum.ContainsData, ValueEnum.ContainsData)
                End If
            Else
                lCriteria(i) = New Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, SearchType(i), FieldValue(i))
            End If
        Next
        MyProc = "Creating gLookup"
        gLookup = ACTFM.Lookups.LookupGroupsReplace(lCriteria)    'Create gLookup with passed arguments
        MyProc = "Getting gList"
        ' SortCriteria is optional; when it is absent, Nothing is passed and the list is unsorted.
        If Not SortCriteria Is Nothing Then
            MyProc = "Getting gList with SortCriteria"
            gList = gLookup.GetGroups(SortCriteria)           'Use Passed SortCriteria
        Else
            MyProc = "Gettnig gList without SortCriteria"
            gList = gLookup.GetGroups(Nothing)    'Get List of Groups based on Lookup
        End If
        ACTGetGroups = gList
        Exit Function
' On error the message includes the step held in MyProc, and the function returns Nothing.
err_Handler:
        MsgBox("ACTGetGroups:  " & Err.Description & vbCrLf & "Error occurred while " & MyProc)
    End Function

    ''' <summary>
    ''' Group version of ACTGetContactsXML, with the same column layout. Here the operator and
    ''' joining cells are run through GStr before they are matched.
    ''' </summary>
    Public Function ACTGetGroupsXML(ByVal TheXML As String) As GroupList
        Dim TheDS As New DataSet
        TheDS.ReadXml(StringToStream(TheXML)) 'TheXML is XML string and StringToStream a function that stringToStream
        Dim ThisTable = TheDS.Tables(0)
        Dim iCount = ThisTable.Rows.Count
        Dim sFields(iCount - 1) As String
        Dim oValue(iCount - 1) As Object
        Dim ThisRow As DataRow
        Dim Oper() As LogicalOperator = New LogicalOperator((iCount - 1)) {}
        Dim i As Integer
        Dim LeftParens() As Byte
        Dim RightParens() As Byte
        Dim SearchType() As OperatorEnum = New OperatorEnum((iCount - 1)) {}

        ReDim LeftParens(iCount - 1)
        ReDim RightParens(iCount - 1)

        For i = 0 To (iCount - 1)
            ThisRow = ThisTable.Rows(i)
            sFields(i) = CStr(ThisRow.Item(2))
            oValue(i) = ThisRow.Item(4)

            Select Case GStr(ThisRow.Item(6))
                Case "And"
                    Oper(i) = LogicalOperator.And
                Case "Or"
                    Oper(i) = LogicalOperator.Or
                Case "End"
                    Oper(i) = LogicalOperator.None
            End Select

            Select Case GStr(ThisRow.Item(3))
                Case "Between" : SearchType(i) = OperatorEnum.[Between]
                Case "Contains" : SearchType(i) = OperatorEnum.Contains
                Case "Contains Data" : SearchType(i) = OperatorEnum.ContainsData
                Case "Does Not Contain Data" : SearchType(i) = OperatorEnum.NotContainsData
                Case "Ends With" : SearchType(i) = OperatorEnum.EndsWith
                Case "Equal To" : SearchType(i) = OperatorEnum.EqualTo
                Case "Greater Than" : SearchType(i) = OperatorEnum.GreaterThan
                Case "Greater Than Or Equal To", "Greater Than or Equal To" : SearchType(i) = OperatorEnum.GreaterThanOrEqualTo
                Case "Less Than" : SearchType(i) = OperatorEnum.LessThan
                Case "Less Than Or Equal To", "Less Than or Equal To" : SearchType(i) = OperatorEnum.LessThanOrEqualTo
                Case "Not Equal To" : SearchType(i) = OperatorEnum.NotEqualTo
                Case "On Or After", "On or After" : SearchType(i) = OperatorEnum.OnOrAfter
                Case "On Or Before", "On or Before" : SearchType(i) = OperatorEnum.OnOrBefore
                Case "Starts With" : SearchType(i) = OperatorEnum.StartsWith
                Case "Within Last", "Within Last [days]" : SearchType(i) = OperatorEnum.WithinLast
                Case "Within Next", "Within Next [days]" : SearchType(i) = OperatorEnum.WithinNext
                Case "Older Than", "Older Than [days]" : SearchType(i) = OperatorEnum.OlderThan
                Case "After Next", "After Next [days]" : SearchType(i) = OperatorEnum.AfterNext
                Case "Month Equals" : SearchType(i) = OperatorEnum.MonthEquals
                Case "Day Equals" : SearchType(i) = OperatorEnum.DayEquals
                Case "Year Equals" : SearchType(i) = OperatorEnum.YearEquals
            End Select
            LeftParens(i) = CStr(ThisRow.Item(0)).Length
            RightParens(i) = CStr(ThisRow.Item(5)).Length
        Next

        ' The array overload takes String values, so each cell is converted with Convert.ToString.
        ' DBNull or Nothing becomes "", which that overload turns into a data-presence test.
        Return ACTGetGroups(sFields, Array.ConvertAll(Of Object, String)(oValue, Function(v) Convert.ToString(v)), Oper, SearchType, LeftParens, RightParens)
    End Function
End Module
