' Reads one field value for an ACT entity object straight from the ACT SQL database, and maps a
' field's display name to its database column name. GetDataNow resolves the field through
' CheckField and GetField. It then walks the schema tables TBL_SYSTABLE, TBL_SYSCOLUMN and
' TBL_SYSENTITY to find where the value is stored, and runs one query keyed on the object's ID
' column. NewParameterizedCommand and QuoteName build those commands: values go in as positional
' @p parameters, and table and column names, which cannot be parameters, are bracket-quoted.
' ACTGetDBFieldName instead searches the framework's field descriptors in memory, trying looser
' name matches in turn.
Imports Act.Platform
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Opportunities
Imports Act.Framework.Lookups
Imports Act.Framework.MetaData
Imports Act.Framework.HistoryTypes
Imports Act.Framework.EntityTypes
Imports Act.Framework.Companies
Imports Act.Framework.Activities
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.Notes
Imports Act.Framework.Products

Partial Public Module ACTFMFunctions

    ''' <summary>
    ''' Returns the value as a string by default, or as the raw database value when ReturnString is
    ''' False. The result is Nothing when CheckField rejects the field or when any step throws.
    ''' StepDesc is updated before each step so the error message can say how far the call got.
    ''' </summary>
    Public Function GetDataNow(ByVal ACTObject As Object, ByVal FieldName As String, Optional ByVal Silent As Boolean = False, Optional ByVal SkipID As Boolean = False, Optional ByVal ReturnString As Boolean = True) As Object
        'get the data from the ACT database, and return it from there instead of going through the COM component for each field.
        Dim FieldValue As Object
        Dim StepDesc As String = ""
        Try
            StepDesc = "Getting the Start DateTime"
            Dim StartTime As Date = Now
            StepDesc = "Getting the ObjectType"
            ' The upper-cased runtime type name picks the ID property and ID column below. It is
            ' also passed as the entity name that the schema queries filter on.
            Dim ObjectType As String = UCase(ACTObject.GetType().Name)
            StepDesc = "Creating the ACTField"
            Dim MyField As New ACTField(FieldName, ACTObject)

            ' With SkipID set, a request for "ID" is not answered here. It goes through the
            ' database lookup like any other field.
            If SkipID = False Then
                StepDesc = "Checking if we want the ID"
                If UCase(FieldName) = "ID" Then
                    'return the ID
                    Select Case ObjectType
                        Case "CONTACT" : Return ACTObject.ID.ToString
                        Case "COMPANY" : Return ACTObject.ID.ToString
                        Case "GROUP" : Return ACTObject.ID.ToString
                        ' Activities expose their key as ActivityID rather than ID, both here and
                        ' in the ID-column mapping below.
                        Case "ACTIVITY" : Return ACTObject.ActivityID.ToString
                        Case "NOTE" : Return ACTObject.ID.ToString
                        Case "HISTORY" : Return ACTObject.ID.ToString
                        Case "OPPORTUNITY" : Return ACTObject.ID.ToString
                        Case "PRODUCT" : Return ACTObject.ID.ToString
                    End Select
                End If
            End If

            Dim IDField As String = ""
            Dim IDFieldVal As String = ""
            ' Pairs each entity type with the key column of its row, used in every WHERE clause
            ' below, and the object's key value. For any other type both stay empty.
            Select Case ObjectType
                Case "CONTACT" : IDField = "CONTACTID" : IDFieldVal = ACTObject.ID.ToString
                Case "COMPANY" : IDField = "COMPANYID" : IDFieldVal = ACTObject.ID.ToString
                Case "GROUP" : IDField = "GROUPID" : IDFieldVal = ACTObject.ID.ToString
                Case "ACTIVITY" : IDField = "ACTIVITYID" : IDFieldVal = ACTObject.ActivityID.ToString
                Case "NOTE" : IDField = "NOTEID" : IDFieldVal = ACTObject.ID.ToString
                Case "HISTORY" : IDField = "HISTORYID" : IDFieldVal = ACTObject.ID.ToString
                Case "OPPORTUNITY" : IDField = "OPPORTUNITYID" : IDFieldVal = ACTObject.ID.ToString
                Case "PRODUCT" : IDField = "PRODUCTID" : IDFieldVal = ACTObject.ID.ToString
            End Select

            StepDesc = "Running CheckField"
            If CheckField(MyField) = True Then
                StepDesc = "Trying to get the field"
                MyField = GetField(MyField)
                StepDesc = "Setting val to MyField.Field.GetValue(ACTObject)"

                'I will need to gather some information in order to query for this info.
                'I will need to get the info from the actdatabase itself, since there is more info there then I can get otherwise
                'there may be code to try to handle most of the cases but I don't want to handle every case

                Dim Descriptor As Act.Framework.Contacts.ContactFieldDescriptor = ACTGetDBFieldObject(MyField.DisplayName, MyField.RequestedObjectType, False, False)

                Dim TableName As String = ""
                Dim ColumnName As String = ""
                Dim TableID As String = ""
                Dim RealTableName As String = ""
                Dim RealColumnName As String = ""
                Dim RefTypeID As String = ""
                Dim RefTypeColumn As String = ""

                Dim SQLConn As New SqlClient.SqlConnection(GetConnectionString)
                Dim QueryValue As Object = Nothing
                Try
                    SQLConn.Open()
                    ' Finds the table holding a column with this display name, limited to tables
                    ' linked to the entity named ObjectType. ExecuteScalar keeps only the first
                    ' column of the first row if several match.
                    TableName = General.GStr(NewParameterizedCommand("SELECT TABLENAME FROM TBL_SYSTABLE WHERE TABLEID IN (SELECT TABLEID FROM TBL_SYSCOLUMN WHERE DISPLAYNAME = @p0 AND TABLEID IN (SELECT TABLEID FROM TBL_SYSENTITY_SYSTABLE INNER JOIN TBL_SYSENTITY ON TBL_SYSENTITY_SYSTABLE.ENTITYID = TBL_SYSENTITY.ENTITYID WHERE TBL_SYSENTITY.NAME = @p1))", SQLConn, MyField.DisplayName, ObjectType).ExecuteScalar)
                    ColumnName = General.GStr(NewParameterizedCommand("SELECT COLUMNNAME FROM TBL_SYSCOLUMN WHERE DISPLAYNAME = @p0 AND TABLEID IN (SELECT TABLEID FROM TBL_SYSENTITY_SYSTABLE INNER JOIN TBL_SYSENTITY ON TBL_SYSENTITY_SYSTABLE.ENTITYID = TBL_SYSENTITY.ENTITYID WHERE TBL_SYSENTITY.NAME = @p1)", SQLConn, MyField.DisplayName, ObjectType).ExecuteScalar)
                    ' The table name is turned back into its TABLEID so the column's reference
                    ' settings can be read by table and column name.
                    TableID = General.GStr(NewParameterizedCommand("SELECT TABLEID FROM TBL_SYSTABLE WHERE TABLENAME = @p0", SQLConn, TableName).ExecuteScalar)
                    ' REF_REALCOLUMN holds a qualified name when the value is stored in another
                    ' table. After "dbo." is stripped, the text before the first dot is used as
                    ' the table and the text after it as the column.
                    RealColumnName = General.GStr(NewParameterizedCommand("SELECT REF_REALCOLUMN FROM TBL_SYSCOLUMN WHERE TABLEID = @p0 AND COLUMNNAME = @p1", SQLConn, TableID, ColumnName).ExecuteScalar)
                    RealColumnName = RealColumnName.Replace("dbo.", "")
                    ' For example, "dbo.TBL_X.COL" becomes "TBL_X.COL", so RealTableName gets
                    ' "COL" (the selected column) and RealColumnName gets "TBL_X" (the FROM
                    ' table). With no dot, RealColumnName ends up empty.
                    RealTableName = Mid(RealColumnName, InStr(RealColumnName, ".") + 1, Len(RealColumnName))
                    RealColumnName = Mid(RealColumnName, 1, InStr(RealColumnName, ".")).Replace(".", "")
                    RefTypeID = General.GStr(NewParameterizedCommand("SELECT REF_TYPEID FROM TBL_SYSCOLUMN WHERE TABLEID = @p0 AND COLUMNNAME = @p1", SQLConn, TableID, ColumnName).ExecuteScalar)
                    RefTypeColumn = General.GStr(NewParameterizedCommand("SELECT REF_TYPECOLUMN FROM TBL_SYSCOLUMN WHERE TABLEID = @p0 AND COLUMNNAME = @p1", SQLConn, TableID, ColumnName).ExecuteScalar)
                    ' Strips the "dbo.<table>." prefix so only the bare type column name is left
                    ' for the filter.
                    RefTypeColumn = RefTypeColumn.Replace("dbo." & RealColumnName & ".", "")

                    ' Chooses among three query shapes. A reference type ID means the value comes
                    ' from the referenced table, filtered both by the object's ID and by the type
                    ' column equal to RefTypeID. Otherwise a different non-empty referenced table
                    ' is read by ID alone. In the remaining case the column is read directly from
                    ' the table found above.
                    If RefTypeID.Length > 0 Then
                        QueryValue = NewParameterizedCommand("SELECT " & QuoteName(RealTableName) & " FROM " & QuoteName(RealColumnName) & " WHERE " & QuoteName(IDField) & " = @p0 AND " & QuoteName(RefTypeColumn) & " = @p1", SQLConn, IDFieldVal, RefTypeID).ExecuteScalar
                    ElseIf RealColumnName <> TableName And RealColumnName.Length > 0 Then
                        ' As above, column B from table A.
                        QueryValue = NewParameterizedCommand("SELECT " & QuoteName(RealTableName) & " FROM " & QuoteName(RealColumnName) & " WHERE " & QuoteName(IDField) & " = @p0", SQLConn, IDFieldVal).ExecuteScalar
                    Else
                        ' Identifiers are bracket-quoted because they come from schema data and
                        ' cannot be sent as parameters; only the ID value is a parameter.
                        QueryValue = NewParameterizedCommand("SELECT " & QuoteName(ColumnName) & " FROM " & QuoteName(TableName) & " WHERE " & QuoteName(IDField) & " = @p0", SQLConn, IDFieldVal).ExecuteScalar
                    End If

                    ' On success the connection is closed and disposed here; the failure path
                    ' disposes it in the Catch below.
                    SQLConn.Close()
                    SQLConn.Dispose()
                    ' Mapping DBNull to Nothing lets an empty database value flow to the "" result
                    ' below instead of being returned as DBNull.
                    If QueryValue Is DBNull.Value Then QueryValue = Nothing
                Catch ex As Exception
                    SQLConn.Dispose()
                    ' A failed query is an error (the handler below returns Nothing), not a blank field.
                    Throw
                End Try
                FieldValue = QueryValue

                StepDesc = "Checking if it's a date and we need to do special stuff"
                ' When the field name contains "DATE" and the value is non-null but its string
                ' form is empty, the value is replaced with midnight on 1/1/1900.
                If Not FieldValue Is Nothing AndAlso (InStr(UCase(FieldName), "DATE") > 0 And General.GStr(FieldValue) = "") Then FieldValue = CDate("1/1/1900 12:00:00 AM")

                StepDesc = "returning our value"
                If ReturnString = True Then
                    If Not FieldValue Is Nothing Then
                        ' The field's ACT data type is compared as an integer against the
                        ' framework's Database.FieldDataType values to spot date and time fields.
                        Select Case CInt(MyField.Field.ACTFieldType)
                            Case Database.FieldDataType.DateTime, Database.FieldDataType.Date, Database.FieldDataType.AnnualEvent, Database.FieldDataType.Time
                                'date field
                                If FieldValue.ToString = "12:00:00 AM" Then
                                    Return ""
                                Else
                                    Return FieldValue.ToString
                                End If
                            Case Else
                                '1, 5, 9, 500, 3, 4, 2
                                Return FieldValue.ToString
                        End Select
                    Else
                        Return ""
                    End If
                Else
                    Return FieldValue
                End If
            Else
                ' CheckField rejected the field, so no database work is done.
                Return Nothing
            End If
        Catch ex As Exception
            ' When not silent, the message names the last step reached through StepDesc. The
            ' function then ends without a Return, so VB hands back Nothing in both branches.
            If Silent = False Then
                MsgBox("GetData:  " & Err.Description & vbCrLf & "FieldName:  " & FieldName & vbCrLf & "Object Type:  " & ACTObject.GetType.ToString & vbCrLf & "Error occurred while " & StepDesc)
            Else
                Return Nothing
            End If
        End Try
    End Function

    Private Function NewParameterizedCommand(ByVal CommandText As String, ByVal Connection As SqlClient.SqlConnection, ByVal ParamArray Values() As Object) As SqlClient.SqlCommand
        Dim Command As New SqlClient.SqlCommand(CommandText, Connection)
        For Index As Integer = 0 To Values.Length - 1
            Command.Parameters.AddWithValue("@p" & Index, If(Values(Index), DBNull.Value))
        Next
        Return Command
    End Function

    ''' <summary>
    ''' Wraps a SQL Server identifier in brackets and doubles any "]", so "a]b" becomes "[a]]b]" and
    ''' stays one identifier. Nothing becomes "[]".
    ''' </summary>
    Private Function QuoteName(ByVal Name As String) As String
        Return "[" & If(Name, "").Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Unless SkipCheck is set, a field that CheckField accepts is answered directly from
    ''' GetField's column name. Otherwise the descriptors for FieldType are searched. Any exception,
    ''' including an unknown FieldType that leaves Fields as Nothing, yields Nothing.
    ''' </summary>
    Public Function ACTGetDBFieldName(ByVal FieldName As String, ByVal FieldType As String, Optional ByVal SkipCheck As Boolean = False, Optional ByVal ForLookup As Boolean = False, Optional ByVal ExpandedSearch As Boolean = False) As String
        Dim StepDesc As String
        Try
            StepDesc = "Checking SkipCheck"
            If SkipCheck = False Then
                Dim MyField As New ACTField(FieldName, FieldType)
                If CheckField(MyField) = True Then
                    MyField = GetField(MyField)
                    Return MyField.ColumnName.ToString
                End If
            End If

            Dim ncount As Integer = 0

            Dim Fields() As Object = Nothing
            Dim Field As Object = Nothing
            Dim TempDisplayname As String = ""
            Dim i As Integer = 0 'loop counter
            Dim i2 As Integer = 0 'loop counter 2

            If ForLookup = True Then
                Dim LookupEntities() As Act.Framework.MetaData.Entity = ACTFM.Lookups.GetEntities
                ' Every entity is scanned, so if more than one name matches FieldType, the columns
                ' of the last match are used.
                For Each EN As Act.Framework.MetaData.Entity In LookupEntities
                    If UCase(EN.Name) = UCase(FieldType) Then
                        Fields = ACTFM.Lookups.GetColumnsByEntity(EN)
                    End If
                Next
            Else
                Select Case UCase(FieldType)
                    Case "CONTACT" : Fields = ACTFM.Contacts.GetContactFieldDescriptors
                    Case "GROUP" : Fields = ACTFM.Groups.GetGroupFieldDescriptors
                    Case "COMPANY" : Fields = ACTFM.Companies.GetCompanyFieldDescriptors
                    ' Opportunity descriptors are fetched late-bound. If
                    ' GetOpportunityFieldDescriptors throws, GetFieldDescriptors is tried instead.
                    Case "OPPORTUNITY" : Try : Fields = CObj(ACTFM.Opportunities).GetOpportunityFieldDescriptors : Catch ex As Exception : Fields = CObj(ACTFM.Opportunities).GetFieldDescriptors : End Try
                    Case "NOTE" : Fields = ACTFM.Notes.GetFieldDescriptors
                    Case "ACTIVITY" : Fields = ACTFM.Activities.GetFieldDescriptors
                    Case "HISTORY" : Fields = ACTFM.Histories.GetFieldDescriptors
                    Case "PRODUCT" : Fields = ACTFM.Products.GetFieldDescriptors
                    Case "SECONDARYCONTACT" : Fields = ACTFM.Contacts.GetSecondaryContactFieldDescriptors
                End Select
            End If

            ' Only descriptors with a DisplayName are counted (every lookup column is, since the
            ' lookup pass below keeps them all), so the arrays are sized to exactly those entries.
            ' A count of 0 gives empty arrays, and the result is Nothing.
            For Each Field In Fields
                If ForLookup = True Or Not Field.DisplayName Is Nothing Then ncount = ncount + 1
            Next

            StepDesc = "Dimming my arrays"
            Dim DisplayNames() As String
            Dim ColumnNames() As String
            ReDim DisplayNames(ncount - 1)
            ReDim ColumnNames(ncount - 1)

            ' The index restarts at 0 so DisplayNames and ColumnNames stay parallel: entry i of
            ' each belongs to the same descriptor.
            i = 0
            If ForLookup = True Then
                For Each LookupColumn As Act.Framework.Lookups.CriteriaColumn In Fields
                    If LookupColumn.DisplayName Is Nothing = False Then
                        DisplayNames(i) = LookupColumn.DisplayName
                    Else
                        DisplayNames(i) = ""
                    End If

                    If Not LookupColumn.Column.Name.ToString Is Nothing Then
                        ColumnNames(i) = LookupColumn.Column.Name.ToString
                    Else
                        ColumnNames(i) = ""
                    End If

                    i = i + 1
                Next
            Else
                StepDesc = "For Each Field in Fields"
                For Each Field In Fields
                    StepDesc = "Checking if DisplayName is Nothing"
                    ' Descriptors without a display name are skipped and do not use an index,
                    ' which matches how ncount was counted.
                    If Not Field.DisplayName Is Nothing Then
                        StepDesc = "Setting DisplayName(" & i & ")"
                        DisplayNames(i) = Field.DisplayName.ToString
                        If Field.ColumnName Is Nothing Then
                            ColumnNames(i) = ""
                        Else
                            ColumnNames(i) = Field.ColumnName.ToString
                        End If
                        i = i + 1
                    End If
                Next
            End If
            'first try to find an exact match to the field name and return it 
            For i = 0 To DisplayNames.Length - 1
                If UCase(DisplayNames(i)) = UCase(FieldName) Then
                    Return ColumnNames(i)
                End If
            Next
            ' The looser matches below run only when ExpandedSearch is set.
            If ExpandedSearch = False Then
                Return Nothing
            End If
            'next try to find an exact match to the field name as a column name and return it
            For i = 0 To DisplayNames.Length - 1
                If UCase(ColumnNames(i)) = UCase(FieldName) Then
                    Return ColumnNames(i)
                End If
            Next
            'finally, try to find a matching just text entry.
            For i = 0 To DisplayNames.Length - 1
                ' Compares both names after passing them through JustText, so they match when the
                ' JustText forms are equal.
                If UCase(JustText(ColumnNames(i))) = UCase(JustText(FieldName)) Then
                    Return ColumnNames(i)
                End If
            Next
            'final try, (some will just not work, but try the display name without spaces and underscores
            For i = 0 To DisplayNames.Length - 1
                TempDisplayname = ""
                ' Rebuilds the display name without spaces or underscores, so "First_Name" becomes
                ' "FirstName" and matches a FieldName of "firstname". FieldName itself is not
                ' stripped.
                For i2 = 1 To Len(DisplayNames(i))
                    If Mid(DisplayNames(i), i2, 1) <> " " And Mid(DisplayNames(i), i2, 1) <> "_" Then
                        TempDisplayname = TempDisplayname & Mid(DisplayNames(i), i2, 1)
                    End If
                Next
                If UCase(TempDisplayname) = UCase(FieldName) Then
                    Return ColumnNames(i)
                End If
            Next
            ' No pass matched, so the caller gets Nothing rather than an empty string.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
