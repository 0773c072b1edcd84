' Updates Act! contacts from an ACTContact record and searches for companies by field criteria.
' ACTUpdateContact copies each incoming value onto the contact when the stored field is blank or
' the record is newer, links the company that ACTGetCompany finds by name, and then saves. The
' company searches each turn a field name into a criteria column, build Criteria objects, and run
' them through ACTFM.Lookups.LookupCompaniesReplace. ACTGetCompaniesXML reads rows of search terms
' from XML into parallel arrays and hands them to the array form of ACTGetCompanies.
Imports System.Reflection
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Lookups
Imports Act.Framework.MutableEntities

Imports Act.Shared.Collections

Imports Act.UI
Imports Act.UI.Core

Partial Public Module ACTFMFunctions

  ''' <summary>
  ''' Merges ACTContact into Contact and saves it. An incoming value is written only if it is
  ''' non-empty and either the stored field is blank or ACTContact.EditDate is later than the
  ''' contact's stored EDITDATE. On any error it shows a message naming the step in WhatInfo and
  ''' returns Nothing.
  ''' </summary>
  Public Function ACTUpdateContact(ByVal Contact As Contact, ByVal ACTContact As ACTContact) As Contact
    On Error GoTo eh
    Dim WhatInfo As String = "Dimming Stuff"
    Dim i As Integer

    Dim Company As Company = Nothing

    WhatInfo = "Tryin to see if the company exists"
    ' The company is looked up early, before any field is written, but it is linked only at the
    ' end. A blank company name leaves Company as Nothing, so no link is made.
    If ACTContact.Company <> "" Then Company = ACTGetCompany("Name", ACTContact.Company)

    WhatInfo = "checking whether to use FullName or FirstName/LastName"
    ' FullName wins over the name parts. If FirstName is set and LastName is blank, Trim removes
    ' the trailing space. If both FullName and FirstName are blank, the existing name is kept.
    If ACTContact.FullName <> "" Then
      Contact.FullName = ACTContact.FullName
    ElseIf ACTContact.FirstName <> "" Then
      Contact.FullName = Trim(ACTContact.FirstName & " " & ACTContact.LastName)
    End If

    ' A blank EditDate becomes the earliest date, so CDate below does not fail on an empty string.
    ' That date is never later than a stored EDITDATE, so such a record only fills blank fields
    ' and never overwrites existing data.
    If ACTContact.EditDate = "" Then ACTContact.EditDate = "1/1/0001"

    WhatInfo = "Address 1, 2, and 3"
    ' And does not short-circuit, so both GetData calls and CDate run even when the incoming value
    ' is empty. Example: a stored Address1 that is non-empty and an EditDate older than the stored
    ' EDITDATE leave Address1 unchanged.
    If (Len(ACTContact.Address1) > 0 And (GetData(Contact, "Address1", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "Address1", ACTContact.Address1, False)
    End If
    If (Len(ACTContact.Address2) > 0 And (GetData(Contact, "Address2", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "Address2", ACTContact.Address2, False)
    End If
    If (Len(ACTContact.Address3) > 0 And (GetData(Contact, "Address3", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "Address3", ACTContact.Address3, False)
    End If

    WhatInfo = "City, State, Zip"
    If (Len(ACTContact.City) > 0 And (GetData(Contact, "City", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "City", ACTContact.City, False)
    End If
    If (Len(ACTContact.State) > 0 And (GetData(Contact, "State", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "State", ACTContact.State, False)
    End If
    If (Len(ACTContact.Zip) > 0 And (GetData(Contact, "Zip", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "Zip", ACTContact.Zip, False)
    End If

    WhatInfo = "ID/Status"
    If (Len(ACTContact.IDStatus) > 0 And (GetData(Contact, "ID/Status", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "ID/Status", ACTContact.IDStatus, False)
    End If

    WhatInfo = "Company"
    ' This writes the company name as text on the contact, separate from the company record that
    ' ACTLinkCompany links below.
    If (Len(ACTContact.Company) > 0 And (GetData(Contact, "Company", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "Company", ACTContact.Company, False)
    End If

    WhatInfo = "Phone"
    If (Len(ACTContact.Phone) > 0 And (GetData(Contact, "Phone", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "Phone", ACTContact.Phone, False)
    End If

    WhatInfo = "Mobile"
    If (Len(ACTContact.Mobile) > 0 And (GetData(Contact, "Mobile", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "Mobile", ACTContact.Mobile, False)
    End If

    WhatInfo = "Email"
    ' The Act! field is named "E-mail", not "Email", for both the read and the write.
    If (Len(ACTContact.Email) > 0 And (GetData(Contact, "E-mail", False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True))) Then
      SetData(Contact, "E-mail", ACTContact.Email, False)
    End If

    ' Fields and Values are parallel, read by the same index up to FieldCount - 1, and each name
    ' is passed to GetData and SetData unchanged. WhatInfo holds the current field name, so an
    ' error message shows which custom field failed.
    If Not ACTContact.Fields Is Nothing Then
      For i = 0 To ACTContact.FieldCount - 1
        WhatInfo = ACTContact.Fields(i)
        If ACTContact.EditDate <> "" Then
          If ACTContact.Values(i) <> "" And (GetData(Contact, ACTContact.Fields(i), False, False, True) = "" Or CDate(ACTContact.EditDate) > GetData(Contact, "EDITDATE", False, False, True)) Then
            SetData(Contact, ACTContact.Fields(i), ACTContact.Values(i), False)
          End If
        ElseIf ACTContact.Values(i) <> "" And GetData(Contact, ACTContact.Fields(i), False, False, True) = "" Then
          SetData(Contact, ACTContact.Fields(i), ACTContact.Values(i), False)
        End If
      Next
    End If

    WhatInfo = "Checking if we actually found the company"
    If Not Company Is Nothing Then
      ' Linking saves the contact and so sets its EDITDATE to now; it comes after the field writes
      ' so that their date checks still see the stored EDITDATE.
      ACTLinkCompany(Contact, Company)
    End If

    ' Update runs whether or not a company was linked, so the field writes are always saved.
    Contact.Update()

    Return Contact
eh:
    MsgBox("ACTUpdateContact:  " & Err.Description & vbCrLf & "Error occurred while " & WhatInfo)
  End Function

  ''' <summary>
  ''' Returns the first company whose field FieldName equals FieldValue, or Nothing when none match.
  ''' No sort is given, so with duplicates the first row of the lookup's order wins. There is no
  ''' error handler here, so failures pass to the caller; in ACTUpdateContact they show up under the
  ''' company-lookup step.
  ''' </summary>
  Public Function ACTGetCompany(ByVal FieldName As String, ByVal FieldValue As String) As Company

    Dim cField As CompanyFieldDescriptor = DirectCast(ACTGetDBFieldObject(FieldName, "Company", False, False), CompanyFieldDescriptor)
    ' find the linked field
    If cField Is Nothing Then
      ' A second attempt with the last flag set to True, used only when the first descriptor
      ' lookup returns Nothing.
      cField = DirectCast(ACTGetDBFieldObject(FieldName, "Company", False, True), CompanyFieldDescriptor)
    End If

    Dim cColumn As CriteriaColumn = ACTFM.Lookups.GetCriteriaColumn(cField)

    Dim cCriteria(0) As Criteria
    ' A single criterion: there is no joining operator, the parenthesis counts are zero, and the
    ' test is equality on the column.
    cCriteria(0) = New Criteria(LogicalOperator.Nothing, 0, 0, cColumn, OperatorEnum.Equal, FieldValue)
    Dim cLookup As CompanyLookup = ACTFM.Lookups.LookupCompaniesReplace(cCriteria)
    Dim cList As CompanyList = cLookup.GetCompanies(Nothing)

    If Not cList Is Nothing AndAlso cList.Count > 0 Then
      ACTGetCompany = cList(0)
    Else
      ACTGetCompany = Nothing
    End If

  End Function

  ''' <summary>
  ''' Single-criterion search returning all matches, or Nothing after an error message. WhatInfo
  ''' holds numbered steps from "2" to "8", so the message shows how far the search got.
  ''' </summary>
  Public Function ACTGetCompanies(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal SearchType As OperatorEnum = OperatorEnum.Equal) As CompanyList
    On Error GoTo eh

    Dim cColumn As CriteriaColumn
    Dim cField As CompanyFieldDescriptor
    Dim cList As CompanyList
    Dim cLookup As CompanyLookup

    Dim FIELD_MSG As String
    Dim COLUMN_MSG As String
    Dim MyFieldName As String
    Dim MyTableName As String

    Dim WhatInfo As String = "1"

    WhatInfo = "2"

    cField = DirectCast(ACTGetDBFieldObject(FieldName, "Company", False, False), CompanyFieldDescriptor)
    ' The column comes from the field descriptor when one resolves. Otherwise it is built from the
    ' table and column names that the name helpers return for FieldName.
    If Not cField Is Nothing Then
      WhatInfo = "3"
      MyFieldName = cField.ColumnName
      MyTableName = cField.TableName

      cColumn = ACTFM.Lookups.GetCriteriaColumn(cField)
    Else
      WhatInfo = "4"
      MyFieldName = ACTGetDBFieldName(FieldName, "Company", False, False, False)
      MyTableName = ACTGetDBTableName(FieldName, "Company", False, False, False)

      cColumn = ACTFM.Lookups.GetCriteriaColumn(MyTableName, MyFieldName, True)
    End If

    Dim nFieldValue As Object
    WhatInfo = "5"
    ' The two data-presence operators test only whether the field has a value, so
    ' ValueEnum.Nothing is passed in place of FieldValue.
    If SearchType = OperatorEnum.ContainsData Or SearchType = OperatorEnum.DoesNotContainData Then
      nFieldValue = ValueEnum.Nothing
    Else
      nFieldValue = FieldValue
    End If
    WhatInfo = "6"
    Dim cCriteria(0) As Criteria
    cCriteria(0) = New Criteria(LogicalOperator.Nothing, 0, 0, cColumn, SearchType, nFieldValue)

    WhatInfo = "7"
    cLookup = ACTFM.Lookups.LookupCompaniesReplace(cCriteria)
    WhatInfo = "8"
    cList = cLookup.GetCompanies(Nothing)

    ACTGetCompanies = cList
    Exit Function
eh:
    ' cField and cColumn may still be Nothing at this point, depending on the step that failed.
    ' They are checked before their display names are added to the message.
    If Not cField Is Nothing Then
      FIELD_MSG = vbCrLf & "cField.DisplayName:  " & cField.DisplayName
    End If
    If Not cColumn Is Nothing Then
      COLUMN_MSG = vbCrLf & "cColumn.DisplayName:  " & cColumn.DisplayName
    End If
    MsgBox("ACTGetCompanies:  " & Err.Description & vbCrLf & vbCrLf & "FieldName:  " & FieldName & vbCrLf & "FieldValue:  " & FieldValue & vbCrLf & "cField Is Nothing:  " & (cField Is Nothing) & FIELD_MSG & vbCrLf & "cColumn Is Nothing:  " & (cColumn Is Nothing) & COLUMN_MSG & vbCrLf & _
    "Error at " & WhatInfo)
  End Function

    ''' <summary>
    ''' Multi-criterion search. Entry i of FieldName, FieldValue, JoiningOperator, SearchType,
    ''' LeftParens and RightParens together form criterion i, so every array must be at least as
    ''' long as FieldName. Results are sorted by SortCriteria, or by company name ascending by
    ''' default. Errors show a message and return Nothing.
    ''' </summary>
    Public Function ACTGetCompanies(ByVal FieldName() As String, ByVal FieldValue() As String, ByVal JoiningOperator() As LogicalOperator, ByVal SearchType() As OperatorEnum, ByVal LeftParens() As Byte, ByVal RightParens() As Byte, Optional ByVal SortCriteria() As SortCriteria = Nothing) As CompanyList
        Dim i As Integer
        Dim cColumn As CriteriaColumn
        Dim cLookup As CompanyLookup

        Dim ERR_MSG As String
        Dim WhatInfo As String = "Dimming Everythin"


        ' Sized from FieldName alone, which gives one criterion per field name.
        Dim lCriteria(FieldName.Length - 1) As Criteria
        Dim MyFieldName As String
        Dim MyTableName As String

        Dim MyFieldValue As Object

        Try
            WhatInfo = "Doing the for i = 0 stuff"

            For i = 0 To FieldName.Length - 1
                WhatInfo = "Getting MyFieldName and MyTableName for passed value:  " & FieldName(i)

                ' A blank field name cancels the whole search and returns Nothing, rather than
                ' skipping that criterion.
                If Trim(FieldName(i)) = "" Then
                    Return Nothing
                End If

                cColumn = Nothing

                ' Errors from name resolution are swallowed here. cColumn stays Nothing and the
                ' descriptor fallback below is tried instead.
                Try
                    MyFieldName = ACTGetDBFieldName(FieldName(i), "Company", False, False, False)
                    MyTableName = ACTGetDBTableName(FieldName(i), "Company", False, False, False)

                    WhatInfo = "Getting cColumn for " & MyTableName & "." & MyFieldName & " (" & FieldName(i) & ")"
                    cColumn = ACTFM.Lookups.GetCriteriaColumn(MyTableName, MyFieldName, True)
                Catch ex As Exception

                End Try

                If cColumn Is Nothing Then
                    ' The fallback asks for the descriptor with the last flag set to True. If this
                    ' throws, the outer Catch reports the error.
                    cColumn = ACTFM.Lookups.GetCriteriaColumn(DirectCast(ACTGetDBFieldObject(FieldName(i), "Company", False, True), CompanyFieldDescriptor))
                End If

                WhatInfo = "Setting lCriteria(" & i & ")"

                ' An empty value turns a value comparison into DoesNotContainData, or NotEqual into
                ' ContainsData. For example, Equal with "" finds companies whose field is empty.
                ' This writes into the caller's SearchType array.
                If SearchType(i) = OperatorEnum.ContainsData Or SearchType(i) = OperatorEnum.DoesNotContainData Or FieldValue(i) = "" Then
                    MyFieldValue = ValueEnum.Nothing
                    If SearchType(i) <> OperatorEnum.ContainsData And SearchType(i) <> OperatorEnum.DoesNotContainData Then SearchType(i) = If(SearchType(i) = OperatorEnum.NotEqual, OperatorEnum.ContainsData, OperatorEnum.DoesNotContainData)
                Else
                    MyFieldValue = FieldValue(i)
                End If

                ' LeftParens and RightParens give the number of parentheses opened before and
                ' closed after this criterion. JoiningOperator(i) links it to its neighbour.
                lCriteria(i) = New Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, SearchType(i), MyFieldValue)
            Next

            WhatInfo = "Creating cLookup"
            cLookup = ACTFM.Lookups.LookupCompaniesReplace(lCriteria)
            WhatInfo = "Getting cList"

            If Not SortCriteria Is Nothing Then
                Return cLookup.GetCompanies(SortCriteria)
            Else
                ' The default sort uses the descriptor of the "Company" field on the Company
                ' table.
                Return cLookup.GetCompanies(New SortCriteria() {New SortCriteria(ACTGetDBFieldObject("Company", "Company", False, False), ListSortDirection.Ascending)})
            End If
        Catch x As Exception
            Dim i2 As Integer
            ' Rebuilds every criterion as text for the message, using the caller's raw inputs.
            ' Because the loop runs over all FieldName entries, it also lists criteria that were
            ' never built. SearchType shows any conversion already made for empty values.
            For i2 = 0 To lCriteria.Length - 1
                If FieldValue(i2) = "" Then
                    MyFieldValue = "ValueEnum.Nothing"
                Else
                    MyFieldValue = FieldValue(i2)
                End If

                ERR_MSG = ERR_MSG & "Criteria(" & i2 & ") = New Criteria(" & JoiningOperator(i2).ToString & ", (" & LeftParens(i2) & "), (" & RightParens(i2) & "), " & FieldName(i2) & ", " & SearchType(i2).ToString & ", " & MyFieldValue & ")" & vbCrLf
            Next
            MsgBox("ACTGetCompanies:  " & Err.Description & vbCrLf & "Error occurred while " & WhatInfo & vbCrLf & ERR_MSG & vbCrLf & "There are " & lCriteria.Length & " criteria total.")
        End Try
    End Function

    ''' <summary>
    ''' Reads search rows from the first table of the parsed XML and runs them through the array
    ''' form of ACTGetCompanies. Columns are read by position: 0 is the opening parentheses, 2 the
    ''' field name, 3 the operator text, 4 the value, 5 the closing parentheses and 6 the joining
    ''' word.
    ''' </summary>
    Public Function ACTGetCompaniesXML(ByVal TheXML As String) As CompanyList
        Dim i As Integer

        Dim FieldName() As String
        Dim FieldValue() As String

        Dim LeftP() As Byte
        Dim RightP() As Byte
        Dim SearchType() As OperatorEnum

        Dim JoiningOp() As LogicalOperator

        Dim ds As New DataSet
        ds.ReadXml(General.StringToStream(TheXML))
        Dim dt As DataTable = ds.Tables(0)

        Dim nRows As Integer = dt.Rows.Count
        ' Each array has one slot per row. With no rows, ReDim to -1 gives empty arrays, and an
        ' empty criteria set is passed on.
        ReDim FieldName(nRows - 1)
        ReDim FieldValue(nRows - 1)
        ReDim JoiningOp(nRows - 1)
        ReDim SearchType(nRows - 1)
        ReDim LeftP(nRows - 1)
        ReDim RightP(nRows - 1)

        For i = 0 To nRows - 1
            Dim dr As DataRow = dt.Rows(i)

            FieldName(i) = dr(2)
            FieldValue(i) = dr(4)

            Dim JoiningWord As String = General.GStr(dr(6))
            ' The match is exact and case-sensitive. Any other word leaves the entry at the
            ' LogicalOperator default.
            If JoiningWord = "And" Then
                JoiningOp(i) = LogicalOperator.AndOp
            ElseIf JoiningWord = "Or" Then
                JoiningOp(i) = LogicalOperator.OrOp
            ElseIf JoiningWord = "End" Then
                JoiningOp(i) = LogicalOperator.Nothing
            End If

            ' Operator text is matched exactly, with both capitalisations accepted for some
            ' phrases and an optional "[days]" suffix on the relative-date operators. Text that
            ' matches none of them leaves SearchType(i) at the OperatorEnum default.
            Dim OperatorText As String = General.GStr(dr(3))
            If OperatorText = "Between" Then
                SearchType(i) = OperatorEnum.Between
            ElseIf OperatorText = "Contains" Then
                SearchType(i) = OperatorEnum.Contains
            ElseIf OperatorText = "Contains Data" Then
                SearchType(i) = OperatorEnum.ContainsData
            ElseIf OperatorText = "Does Not Contain Data" Then
                SearchType(i) = OperatorEnum.DoesNotContainData
            ElseIf OperatorText = "Ends With" Then
                SearchType(i) = OperatorEnum.EndsWith
            ElseIf OperatorText = "Equal To" Then
                SearchType(i) = OperatorEnum.Equal
            ElseIf OperatorText = "Greater Than" Then
                SearchType(i) = OperatorEnum.Greater
            ElseIf OperatorText = "Greater Than Or Equal To" OrElse OperatorText = "Greater Than or Equal To" Then
                SearchType(i) = OperatorEnum.GreaterOrEqual
            ElseIf OperatorText = "Less Than" Then
                SearchType(i) = OperatorEnum.Less
            ElseIf OperatorText = "Less Than Or Equal To" OrElse OperatorText = "Less Than or Equal To" Then
                SearchType(i) = OperatorEnum.LessOrEqual
            ElseIf OperatorText = "Not Equal To" Then
                SearchType(i) = OperatorEnum.NotEqual
            ElseIf OperatorText = "On Or After" OrElse OperatorText = "On or After" Then
                SearchType(i) = OperatorEnum.OnOrAfter
            ElseIf OperatorText = "On Or Before" OrElse OperatorText = "On or Before" Then
                SearchType(i) = OperatorEnum.OnOrBefore
            ElseIf OperatorText = "Starts With" Then
                SearchType(i) = OperatorEnum.StartsWith
            ElseIf OperatorText = "Within Last" OrElse OperatorText = "Within Last [days]" Then
                SearchType(i) = OperatorEnum.WithinLast
            ElseIf OperatorText = "Within Next" OrElse OperatorText = "Within Next [days]" Then
                SearchType(i) = OperatorEnum.WithinNext
            ElseIf OperatorText = "Older Than" OrElse OperatorText = "Older Than [days]" Then
                SearchType(i) = OperatorEnum.OlderThan
            ElseIf OperatorText = "After Next" OrElse OperatorText = "After Next [days]" Then
                SearchType(i) = OperatorEnum.AfterNext
            ElseIf OperatorText = "Month Equals" Then
                SearchType(i) = OperatorEnum.MonthEquals
            ElseIf OperatorText = "Day Equals" Then
                SearchType(i) = OperatorEnum.DayEquals
            ElseIf OperatorText = "Year Equals" Then
                SearchType(i) = OperatorEnum.YearEquals
            End If

            ' The parenthesis count is the length of the column's text. For example, "((" in
            ' column 0 gives LeftP(i) = 2, which means two parentheses are opened before this
            ' criterion.
            LeftP(i) = CStr(dr(0)).Length
            RightP(i) = CStr(dr(5)).Length
        Next

        ' No SortCriteria is passed, so the results come back sorted by company name.
        Return ACTGetCompanies(FieldName, FieldValue, JoiningOp, SearchType, LeftP, RightP)
    End Function

End Module
