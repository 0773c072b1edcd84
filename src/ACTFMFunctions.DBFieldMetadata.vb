' Resolves a field, given as a name plus a record-type word such as CONTACT, COMPANY or
' OPPORTUNITY, to its table name or field descriptor in the Act framework, and maps field data
' types to .NET types. Both resolvers first try the CheckField/GetField pair on an ACTField built
' from the name and type. They scan the framework's field descriptor arrays only when that check
' is skipped or rejects the field. ACTGetDBFieldObject calls ACTGetDBTableName and
' ACTGetDBFieldName to get a table and column, then confirms the descriptor by name, widening the
' match step by step. Name matching is case-insensitive, and many framework exceptions are
' swallowed, so callers mostly see Nothing (or 0) instead.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Math
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop
Imports Microsoft.Win32

Imports Act.Framework.Database
Imports Act.Framework
Imports Act.Shared
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Opportunities
Imports Act.Framework.Activities
Imports Act.Framework.Histories
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.Exceptions
Imports Act.Framework.MetaData
Imports Act.Framework.Notes
Imports Act.Shared.Collections

Partial Public Module ACTFMFunctions

#Region "Static Functions"
#Region "General Functions"
    ''' <summary>
    ''' Returns the table name for the field, or Nothing when no pass matches or anything throws.
    ''' The passes run from strictest to loosest: exact display name, then, only with
    ''' ExpandedSearch, exact column name, JustText-reduced column name, and display name with
    ''' spaces and underscores removed. The first field matching in a pass wins, so two fields
    ''' sharing a display name resolve to the earlier one's table.
    ''' </summary>
    Public Function ACTGetDBTableName(ByVal FieldName As String, _
                                    ByVal FieldType As String, _
                                    Optional ByVal SkipCheck As Boolean = False, _
                                    Optional ByVal ForLookup As Boolean = False, _
                                    Optional ByVal ExpandedSearch As Boolean = False) As String
        ' Must be used for validated OPPORTUNITY fields only
        Dim eString As String
        Try
            eString = "Checking SkipCheck"
            ' With SkipCheck False, a field that CheckField accepts is answered straight from
            ' GetField; if CheckField rejects it, control falls through to the descriptor scan
            ' below.
            If SkipCheck = False Then
                eString = "Dimming MyField as new ACTField"
                Dim MyField As New ACTField(FieldName, FieldType)

                eString = "CheckField(MyField)"
                If CheckField(MyField) = True Then
                    eString = "Setting MyField = GetField(MyField)"
                    MyField = GetField(MyField)

                    eString = "Returning the field's tablename"
                    Return MyField.TableName.ToString
                End If
            End If

            eString = "Dimming stuff"
            Dim Fields() As Object = Nothing
            Dim oField As Object = Nothing
            ' In lookup mode FieldType names a lookup entity rather than a record type; if several
            ' entities match ignoring case, the columns of the last one are kept.
            If ForLookup Then
                Dim AllEntities() As Entity = ACTFM.Lookups.GetEntities
                For Each Entity As Entity In AllEntities
                    If UCase(Entity.Name) = UCase(FieldType) Then
                        Fields = ACTFM.Lookups.GetColumnsByEntity(Entity)
                    End If
                Next
            Else
                Select Case UCase(FieldType)
                    Case "CONTACT"
                        Fields = ACTFM.Contacts.GetContactFieldDescriptors

                    Case "GROUP"
                        Fields = ACTFM.Groups.GetGroupFieldDescriptors

                    Case "COMPANY"
                        Fields = ACTFM.Companies.GetCompanyFieldDescriptors

                    Case "OPPORTUNITY"
                        ' The opportunity manager is called late-bound; if
                        ' GetOpportunityFieldDescriptors fails on it, GetFieldDescriptors is used
                        ' instead.
                        Try
                            Fields = CObj(ACTFM.Opportunities).GetOpportunityFieldDescriptors
                        Catch ex As Exception
                            Fields = CObj(ACTFM.Opportunities).GetFieldDescriptors
                        End Try

                    Case "NOTE"
                        Fields = ACTFM.Notes.GetFieldDescriptors

                    Case "ACTIVITY"
                        Fields = ACTFM.Activities.GetFieldDescriptors

                    Case "HISTORY"
                        Fields = ACTFM.Histories.GetFieldDescriptors

                    Case "PRODUCT"
                        Fields = ACTFM.Products.GetFieldDescriptors

                    Case "SECONDARYCONTACT"
                        Fields = ACTFM.Contacts.GetSecondaryContactFieldDescriptors
                End Select
            End If

            eString = "Getting the number of fields with an actual display name"
            Dim DisplayNameCount As Integer
            ' A FieldType that matches no case, or no lookup entity, leaves Fields as Nothing;
            ' iterating it throws, and the Catch turns that into a Nothing result.
            For Each oField In Fields
                ' Only fields with a display name are counted (every lookup column is, since the
                ' lookup pass below keeps them all), and the three arrays are sized from this
                ' count. With a count of 0 they are zero-length, no pass below runs, and the
                ' function returns Nothing.
                If ForLookup Or oField.DisplayName IsNot Nothing Then DisplayNameCount = DisplayNameCount + 1
            Next

            eString = "Dimming my arrays"
            ' The three arrays are parallel: index i holds one field's display name, column and
            ' table. Because i advances only for a stored field, every slot up to DisplayNameCount
            ' - 1 gets filled.
            Dim FieldDisplayNames(DisplayNameCount - 1) As String
            Dim FieldColumns(DisplayNameCount - 1) As String
            Dim FieldTables(DisplayNameCount - 1) As String
            Dim i As Integer = 0
            If ForLookup Then
                Dim oCriteriaColumn As Act.Framework.Lookups.CriteriaColumn
                For Each oCriteriaColumn In Fields
                    ' Lookup columns without a display name are still stored, with an empty
                    ' string, so they can still match in the column-name passes.
                    If oCriteriaColumn.DisplayName IsNot Nothing Then
                        FieldDisplayNames(i) = oCriteriaColumn.DisplayName
                    Else
                        FieldDisplayNames(i) = ""
                    End If

                    If oCriteriaColumn.Column.Name.ToString IsNot Nothing Then
                        FieldColumns(i) = oCriteriaColumn.Column.Name.ToString
                    Else
                        FieldColumns(i) = ""
                    End If

                    If oCriteriaColumn.Table.Name.ToString IsNot Nothing Then
                        FieldTables(i) = oCriteriaColumn.Table.Name.ToString
                    Else
                        FieldTables(i) = ""
                    End If

                    i = i + 1
                Next
            Else
                eString = "For Each Field in Fields"
                For Each oField In Fields
                    eString = "Checking if DisplayName is Nothing"
                    ' Descriptors without a display name are skipped here, as in the count above,
                    ' which keeps i within the array bounds.
                    If oField.DisplayName IsNot Nothing Then
                        eString = "Setting DisplayName(" & i & ")"
                        FieldDisplayNames(i) = oField.DisplayName.ToString
                        If oField.ColumnName Is Nothing Then
                            FieldColumns(i) = ""
                        Else
                            FieldColumns(i) = oField.ColumnName.ToString
                        End If

                        If oField.TableName Is Nothing Then
                            FieldTables(i) = ""
                        Else
                            FieldTables(i) = oField.TableName.ToString
                        End If

                        i = i + 1
                    End If
                Next
            End If

            eString = "For i = 0 to DisplayName.Length - 1 (Direct DisplayName Comparison)"
            For i = 0 To FieldDisplayNames.Length - 1
                ' UCase makes the comparison case-insensitive, e.g. "company name" matches the
                ' display name "Company Name".
                If UCase(FieldDisplayNames(i)) = UCase(FieldName) Then
                    Return FieldTables(i)
                End If
            Next

            ' Without ExpandedSearch only the display-name pass is tried.
            If ExpandedSearch = False Then Return Nothing

            eString = "For i = 0 to DisplayName.Length - 1 (Direct ColumnName Comparison)"
            For i = 0 To FieldDisplayNames.Length - 1
                If UCase(FieldColumns(i)) = UCase(FieldName) Then
                    Return FieldTables(i)
                End If
            Next

            eString = "For i = 0 to DisplayName.Length - 1 (Just Text ColumnName Comparison)"
            For i = 0 To FieldDisplayNames.Length - 1
                ' JustText is applied to both sides, so a column matches whenever the two JustText
                ' results agree ignoring case.
                If UCase(JustText(FieldColumns(i))) = UCase(JustText(FieldName)) Then
                    Return FieldTables(i)
                End If
            Next

            eString = "For i = 0 to DisplayName.Length - 1 (Short DisplayName Comparison)"
            Dim z As Integer
            Dim ShortName As String
            ' Each display name is rebuilt without spaces and underscores and compared to
            ' FieldName as given, which is not stripped; e.g. "Last Results" becomes "LastResults"
            ' and matches a request for "lastresults", and "User_1" matches "USER1".
            For i = 0 To FieldDisplayNames.Length - 1
                ShortName = ""
                For z = 1 To Len(FieldDisplayNames(i))
                    If Not Mid(FieldDisplayNames(i), z, 1) = " " And _
                        Not Mid(FieldDisplayNames(i), z, 1) = "_" Then ShortName = ShortName & Mid(FieldDisplayNames(i), z, 1)
                Next
                If UCase(ShortName) = UCase(FieldName) Then
                    Return FieldTables(i)
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the field descriptor as Object, or Nothing. Unlike ACTGetDBTableName, the descriptor
    ''' scans below are not inside a Try, so an exception from their late-bound member access
    ''' reaches the caller.
    ''' </summary>
    Public Function ACTGetDBFieldObject(ByVal FieldName As String, _
                                        ByVal FieldType As String, _
                                        Optional ByVal skipcheck As Boolean = False, _
                                        Optional ByVal ExpandedSearch As Boolean = False) As Object
        ' Must be used for validated OPPORTUNITY fields only
        Dim eString As String
        eString = "Checking SkipCheck"
        ' The CheckField/GetField path returns MyField.Field directly, bypassing every name check
        ' below.
        If skipcheck = False Then
            eString = "Dimming MyField as new ACTField"
            Dim MyField As New ACTField(FieldName, FieldType)

            eString = "CheckField(MyField)"
            If CheckField(MyField) = True Then
                eString = "Setting MyField = GetField(MyField)"
                MyField = GetField(MyField)

                eString = "Returning the Field object"
                Return MyField.Field
            End If
        End If

        Dim oFieldDescriptor As Object = Nothing
        Dim ColFieldDesc As Object = Nothing

        Dim TableName As String = String.Empty
        Dim ColumnName As String = String.Empty
        Try
            ' ACTGetDBTableName runs here with ForLookup True, so FieldType is matched against
            ' lookup entity names there; an exception from either call leaves both values at their
            ' empty defaults.
            TableName = ACTGetDBTableName(FieldName, FieldType, False, True, ExpandedSearch)
            ColumnName = ACTGetDBFieldName(FieldName, FieldType, False, True, ExpandedSearch)
        Catch ex As Exception
        End Try

        Try
            ' Nothing results become empty strings so the Length tests below do not fail on them.
            If TableName Is Nothing Then
                TableName = ""
            End If
            If ColumnName Is Nothing Then
                ColumnName = ""
            End If
        Catch ex As Exception
        End Try

        ' A direct fetch by key is tried only when both parts are known; e.g. table TBL and column
        ' COL give the key "TBL.COL".
        If TableName.Length > 0 And ColumnName.Length > 0 Then
            Try
                Select Case UCase(FieldType)
                    Case "CONTACT"
                        oFieldDescriptor = ACTFM.Contacts.GetContactFieldDescriptor(TableName & "." & ColumnName)

                    Case "COMPANY"
                        oFieldDescriptor = ACTFM.Companies.GetCompanyFieldDescriptor(TableName & "." & ColumnName)

                    Case "GROUP"
                        oFieldDescriptor = ACTFM.Groups.GetGroupFieldDescriptor(TableName & "." & ColumnName)

                    Case "NOTE"
                        oFieldDescriptor = ACTFM.Notes.GetFieldDescriptor(TableName & "." & ColumnName)

                    Case "HISTORY"
                        oFieldDescriptor = ACTFM.Histories.GetFieldDescriptor(TableName & "." & ColumnName)

                    Case "ACTIVITY"
                        oFieldDescriptor = ACTFM.Activities.GetFieldDescriptor(TableName & "." & ColumnName)

                    Case "OPPORTUNITY"
                        oFieldDescriptor = ACTFM.Opportunities.GetFieldDescriptor(TableName & "." & ColumnName)

                    Case "PRODUCT"
                        oFieldDescriptor = ACTFM.Products.GetFieldDescriptor(TableName & "." & ColumnName)

                    Case "SECONDARYCONTACT"
                        ' Secondary contacts are fetched through the contact manager viewed as a
                        ' MutableEntityManager.
                        oFieldDescriptor = CType(ACTFM.Contacts, Act.Framework.MutableEntities.MutableEntityManager).GetFieldDescriptor(TableName & "." & ColumnName)

                End Select
            Catch ex As Exception
            End Try

            ' A descriptor fetched by key is kept only if its display name equals FieldName after
            ' JustText and upper-casing; otherwise it is cleared and the list scan below runs.
            If oFieldDescriptor IsNot Nothing Then 'check to make sure it found the object
                If JustText(CType(oFieldDescriptor.DisplayName, String)).ToUpper = JustText(FieldName).ToUpper Then

                Else
                    oFieldDescriptor = Nothing
                End If
            End If
        End If

        If oFieldDescriptor Is Nothing Then
            Select Case UCase(FieldType)
                Case "CONTACT"
                    ColFieldDesc = ACTFM.Contacts.GetContactFieldDescriptors
                    'for older acts where all the contact field descriptors are not returned
                    Dim ColFieldDesc2() As ContactFieldDescriptor = ACTFM.Contacts.GetSecondaryContactFieldDescriptors
                    ' The primary and secondary contact descriptors are concatenated, primary
                    ' first, so the scans see both; e.g. 120 primary and 15 secondary descriptors
                    ' fill indices 0 to 134, the secondary ones from 120 on.
                    Dim CombinedColFieldDesc(DirectCast(ColFieldDesc, ContactFieldDescriptor()).Length + ColFieldDesc2.Length - 1) As ContactFieldDescriptor
                    Dim i As Integer
                    For i = 0 To DirectCast(ColFieldDesc, ContactFieldDescriptor()).Length - 1

                        CombinedColFieldDesc(i) = DirectCast(ColFieldDesc, ContactFieldDescriptor())(i)
                    Next
                    For i = 0 To ColFieldDesc2.Length - 1
                        CombinedColFieldDesc(i + DirectCast(ColFieldDesc, ContactFieldDescriptor()).Length) = ColFieldDesc2(i)
                    Next
                    ColFieldDesc = CombinedColFieldDesc

                Case "GROUP"
                    ColFieldDesc = ACTFM.Groups.GetGroupFieldDescriptors

                Case "COMPANY"
                    ColFieldDesc = ACTFM.Companies.GetCompanyFieldDescriptors

                Case "OPPORTUNITY"
                    ColFieldDesc = ACTFM.Opportunities.GetFieldDescriptors

                Case "ACTIVITY"
                    ColFieldDesc = ACTFM.Activities.GetFieldDescriptors

                Case "NOTE"
                    ColFieldDesc = ACTFM.Notes.GetFieldDescriptors

                Case "HISTORY"
                    ColFieldDesc = ACTFM.Histories.GetFieldDescriptors

                Case "SECONDARYCONTACT"
                    ColFieldDesc = ACTFM.Contacts.GetSecondaryContactFieldDescriptors

                Case "PRODUCT"
                    ColFieldDesc = ACTFM.Products.GetFieldDescriptors

            End Select
            ' A record type not listed above has no descriptors to search.
            If ColFieldDesc Is Nothing Then Return Nothing

            ' When table and column are known, a descriptor must match both exactly, and here the
            ' comparison is case-sensitive, unlike the name comparisons.
            If TableName.Length > 0 And ColumnName.Length > 0 Then
                For Each oFieldDescriptor In ColFieldDesc
                    If oFieldDescriptor.TableName.ToString = TableName And _
                        oFieldDescriptor.ColumnName.ToString = ColumnName Then
                        Exit For
                    End If
                Next
                ' A For Each that finds no match leaves its loop variable on the last descriptor,
                ' so the match is tested again and a non-matching leftover is cleared; an empty
                ' list leaves it Nothing.
                If oFieldDescriptor IsNot Nothing AndAlso Not (oFieldDescriptor.TableName.ToString = TableName And _
                        oFieldDescriptor.ColumnName.ToString = ColumnName) Then
                    oFieldDescriptor = Nothing
                End If
            Else
                ' Without a table and column, a descriptor matches if its display name or its
                ' column name equals FieldName after JustText, ignoring case; the first such
                ' descriptor wins.
                For Each oFieldDescriptor In ColFieldDesc
                    If JustText(CType(oFieldDescriptor.DisplayName, String)).ToUpper = JustText(FieldName).ToUpper Or _
                        JustText(CType(oFieldDescriptor.ColumnName, String)).ToUpper = JustText(FieldName).ToUpper Then
                        Exit For
                    End If
                Next
                ' Same leftover check as after the table and column scan, applied to the name
                ' comparison.
                If oFieldDescriptor IsNot Nothing AndAlso (JustText(CType(oFieldDescriptor.DisplayName, String)).ToUpper = JustText(FieldName).ToUpper Or _
                    JustText(CType(oFieldDescriptor.ColumnName, String)).ToUpper = JustText(FieldName).ToUpper) Then

                Else
                    oFieldDescriptor = Nothing
                End If
            End If

            ' The expanded pass runs after either scan fails. It removes "Phone" and "Extension"
            ' from both sides and trims before comparing. Replace runs before ToUpper, so only
            ' those exact casings are removed; for names JustText leaves unchanged, "Mobile Phone"
            ' and "Mobile" then compare equal.
            If ExpandedSearch = True And oFieldDescriptor Is Nothing Then
                For Each oFieldDescriptor In ColFieldDesc
                    If JustText(CType(oFieldDescriptor.DisplayName, String)).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper = JustText(FieldName).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper Or _
                        JustText(CType(oFieldDescriptor.ColumnName, String)).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper = JustText(FieldName).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper Then
                        Exit For
                    End If
                Next
                ' Clears the leftover last descriptor when the expanded comparison found nothing.
                If oFieldDescriptor IsNot Nothing AndAlso (JustText(CType(oFieldDescriptor.DisplayName, String)).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper = JustText(FieldName).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper Or _
                    JustText(CType(oFieldDescriptor.ColumnName, String)).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper = JustText(FieldName).Replace("Phone", "").Replace("Extension", "").Trim.ToUpper) Then

                Else
                    oFieldDescriptor = Nothing
                End If
            End If
        End If

        Return oFieldDescriptor
    End Function

    ''' <summary>
    ''' Returns the field length derived from the descriptor whose name matches FieldName,
    ''' searching the fields of the record type that corresponds to TheEntityType; 0 when no
    ''' field has that name.
    ''' </summary>
    Public Function ACTGetFieldLength(ByVal FieldName As String, ByVal TheEntityType As EntityType) As Integer
        Dim ACTRecordType As RecordType = GetACTEntityType(TheEntityType)
        Dim fd As Act.Framework.Database.FieldDescriptor = Nothing
        Dim fdc As FieldDescriptorCollection = ACTFM.Fields.GetFields(ACTRecordType)
        ' The first field whose Name equals FieldName ignoring case is used; a later field with
        ' the same name is never reached.
        For i = 0 To fdc.Count - 1
            Dim fdName As String = fdc.Item(i).Name.ToUpper
            If fdName = FieldName.ToUpper Then
                fd = fdc.Item(i)
                Exit For
            End If
        Next
        ' No matching field gives 0 rather than an exception.
        If fd Is Nothing Then Return 0
        ' CInt rounds halves to even, so a size of 100 gives 50, 51 (25.5) gives 26, and 53 (26.5)
        ' also gives 26.
        Return CInt(fd.GetSize / 2)
    End Function

    ''' <summary>
    ''' Maps the field's ACTFieldType, read late-bound from Field, to the .NET type for its values.
    ''' Time, Date, DateTime and AnnualEvent all give System.DateTime, since Date is that type in
    ''' VB. Currency and Decimal give Decimal, Number gives Integer, YesNo gives Boolean, and every
    ''' text-style or unlisted type gives String.
    ''' </summary>
    Public Function GetTypeForField(ByVal Field As Object) As System.Type
        Dim TheType As System.Type
        Select Case Field.ACTFieldType
            Case Act.Framework.Database.FieldDataType.Time
                TheType = GetType(Date)
            Case Act.Framework.Database.FieldDataType.Character
                TheType = GetType(String)
            Case Act.Framework.Database.FieldDataType.Currency
                TheType = GetType(Decimal)
            Case Act.Framework.Database.FieldDataType.DateTime
                TheType = GetType(System.DateTime)
            Case Act.Framework.Database.FieldDataType.AnnualEvent
                TheType = GetType(Date)
            Case Act.Framework.Database.FieldDataType.Decimal
                TheType = GetType(System.Decimal)
            Case Act.Framework.Database.FieldDataType.Address
                TheType = GetType(System.String)
            Case Act.Framework.Database.FieldDataType.InitialCaps
                TheType = GetType(String)
            Case Act.Framework.Database.FieldDataType.Lowercase
                TheType = GetType(String)
            Case Act.Framework.Database.FieldDataType.Email
                TheType = GetType(String)
            Case Act.Framework.Database.FieldDataType.Number
                TheType = GetType(Integer)
            Case Act.Framework.Database.FieldDataType.URL
                TheType = GetType(String)
            Case Act.Framework.Database.FieldDataType.Date
                TheType = GetType(Date)
            Case Act.Framework.Database.FieldDataType.Uppercase
                TheType = GetType(String)
            Case Act.Framework.Database.FieldDataType.Phone
                TheType = GetType(String)
            Case Act.Framework.Database.FieldDataType.YesNo
                TheType = GetType(System.Boolean)

            Case Else
                TheType = GetType(String)
        End Select
        Return TheType
    End Function
#End Region
#End Region

End Module
