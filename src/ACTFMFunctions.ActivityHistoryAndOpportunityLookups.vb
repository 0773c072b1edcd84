' Queries the Act framework through ACTFM for activities, histories, opportunities, user IDs and
' sort criteria, then narrows the results in memory. Activities come from a query whose date
' window is padded, and each one is then rechecked against the exact range. Histories are gathered
' per contact, company or group and then stripped by type and time. Opportunities are either
' compared field by field through GetData, or turned into lookup Criteria resolved against the
' Opportunity entity's columns and run as a framework lookup. The sort-criteria helpers build the
' arrays that the second ACTGetOpportunities overload accepts, and errors end as Nothing or as a
' message box naming the sWhere step.
Partial Public Module ACTFMFunctions

#Region "ACTGet Functions"

    ''' <summary>
    ''' Returns activities that overlap StartDT..EndDT, sorted by StartTime, optionally restricted
    ''' by FilterFields paired index by index with FilterValues. FilterValues needs at least as many
    ''' entries as FilterFields. Any exception makes the function return Nothing, and no message is
    ''' shown.
    ''' </summary>
    Public Function ACTGetActivities(ByVal StartDT As Date, ByVal EndDT As Date, Optional ByVal FilterFields() As Act.Framework.Activities.ActivityField = Nothing, Optional ByVal FilterValues() As Object = Nothing) As Act.Framework.Activities.ActivityList

        Try

            ' sWhere records the current step, but the Catch below does not report it.
            Dim sWhere As String = "dimming stuff"

            Dim MyFilter() As Act.Framework.Activities.ActivityFieldDescriptor = Nothing
            Dim MyFilterCriteria() As Act.Framework.Activities.ActivityInFilterCriteria = Nothing

            If FilterFields IsNot Nothing Then
                ' MyFilter gets one descriptor per filter field, in the caller's order, so index j
                ' here matches index j in FilterValues.
                ReDim MyFilter(FilterFields.Length - 1)
                sWhere = "setting up MyFilter from FilterFields"
                Dim i As Integer = 0
                For Each FilterField As Act.Framework.Activities.ActivityField In FilterFields
                    MyFilter(i) = New Act.Framework.Activities.ActivityFieldDescriptor(FilterField)
                    i += 1
                Next
                ' MyFilterCriteria gets one slot more than MyFilter. The loop fills the caller's
                ' pairs, and the last slot holds the fixed IsCleared criterion. With 2 filter fields
                ' the length is 3, the loop fills 0 and 1, and j ends at 2.
                ReDim MyFilterCriteria(MyFilter.Length)
                Dim j As Integer
                For j = 0 To MyFilterCriteria.Length - 2
                    sWhere = "Defining MyFilter"
                    ' A FilterValues array shorter than FilterFields throws here, and the Catch
                    ' turns that into Nothing.
                    MyFilterCriteria(j) = New Act.Framework.Activities.ActivityInFilterCriteria(MyFilter(j), FilterValues(j))
                Next
                Dim AF As New Act.Framework.Activities.ActivityFieldDescriptor(Act.Framework.Activities.ActivityField.IsCleared)
                MyFilterCriteria(j) = New Act.Framework.Activities.ActivityInFilterCriteria(AF, New Byte() {0, 1})

            Else
                sWhere = "setting up MyFilter from nothing"
                ReDim MyFilterCriteria(0)
                ' Without caller filters the IsCleared criterion is still applied, so it is always
                ' part of the query.
                Dim AF As New Act.Framework.Activities.ActivityFieldDescriptor(Act.Framework.Activities.ActivityField.IsCleared)
                MyFilterCriteria(0) = New Act.Framework.Activities.ActivityInFilterCriteria(AF, New Byte() {0, 1})
            End If
            ' i2 is declared outside the growth loop because its value after the copy loop gives
            ' the slot for the next activity.
            Dim i2 As Integer = 0

            sWhere = "dimming MyActivity"
            Dim MyActivity As Act.Framework.Activities.Activity

            sWhere = "setting up the sort"
            Dim FieldDesc As Act.Framework.Activities.ActivityFieldDescriptor = New Act.Framework.Activities.ActivityFieldDescriptor(Act.Framework.Activities.ActivityField.StartTime)
            Dim MySort As New Act.Framework.Activities.ActivitySortCriteria(FieldDesc, Nothing)
            sWhere = "Getting the actual aList"
            ' The query window is widened by two days on each side, so a three-day request fetches
            ' seven days; exact overlap is decided below from the display times.
            Dim aList As Act.Framework.Activities.ActivityList = ACTFM.Activities.GetActivityList(MySort, MyFilterCriteria, StartDT.AddDays(-2), EndDT.AddDays(2))
            ' tmpAct is sized to the full query count, and slots past tmpCount stay Nothing for
            ' the merge loop to skip. An empty query gives Dim tmpAct(-1), a zero-length array.
            Dim tmpAct(aList.Count - 1) As Act.Framework.Activities.Activity
            Dim tmpCount As Integer = 0

            'Going through the activities
            sWhere = "Going through the activities to make sure they're all what we want"
            For i3 As Integer = 0 To aList.Count - 1
                Dim ActivityStart As Date
                Dim ActivityEnd As Date
                Dim TimeS As String
                Dim TimeE As String
                ' An activity whose display time prints as "None" is treated as starting and
                ' ending at midnight on its dates.
                If aList(i3).ListDisplayOccurTime.ToString = "None" Then
                    TimeS = "12:00:00 AM"
                    TimeE = "12:00:00 AM"
                Else
                    TimeS = aList(i3).ListDisplayOccurTime
                    TimeE = aList(i3).ListDisplayOccurEndTime
                End If
                ' Start and end are rebuilt from the date part of OccurTime and OccurEndTime plus
                ' the display time text, then parsed by CDate under the current culture. A parse
                ' failure lands in the Catch.
                ActivityStart = CDate(Format(aList(i3).OccurTime, "yyyy-MM-dd") & " " & TimeS)
                ActivityEnd = CDate(Format(aList(i3).OccurEndTime, "yyyy-MM-dd") & " " & TimeE)
                ' An activity is kept when it ends at or after StartDT and starts at or before
                ' EndDT, so one that only touches an edge of the range still counts.
                If ActivityEnd.Ticks >= StartDT.Ticks _
                    AndAlso ActivityStart.Ticks <= EndDT.Ticks Then
                    tmpAct(tmpCount) = aList(i3)
                    tmpCount += 1
                End If
            Next

            Dim tmpActivities() As Act.Framework.Activities.Activity
            ' tmpActivities starts as one Nothing slot, which the check below reads as "empty". If
            ' nothing matched, that single Nothing slot is what reaches the returned list.
            ReDim tmpActivities(0)
            tmpActivities(0) = Nothing
            If tmpAct IsNot Nothing Then
                sWhere = "Creating the new array of activities)"
                For Each MyActivity In tmpAct
                    sWhere = "If Not MyActivity is Nothing"
                    If MyActivity IsNot Nothing Then
                        sWhere = "if tmpActivities is Nothing"
                        ' The first real activity fills the placeholder, and each later one grows
                        ' the array by one.
                        If tmpActivities.Length = 1 And tmpActivities(0) Is Nothing Then
                            tmpActivities(0) = MyActivity
                        Else
                            sWhere = "tmpAct() = tmpActivities"
                            ' tmpAct is reused as scratch for the old array. For Each evaluated
                            ' its array once at the start, so the enumeration continues over the
                            ' original query results.
                            tmpAct = tmpActivities
                            ReDim tmpActivities(tmpAct.Length)
                            For i2 = 0 To tmpAct.Length - 1
                                tmpActivities(i2) = tmpAct(i2)
                            Next
                            ' After the copy loop, i2 equals the old length, which is the new last
                            ' slot. For example, an old length of 2 gives ReDim indices 0..2, the
                            ' loop copies 0 and 1, and slot 2 receives MyActivity.
                            tmpActivities(i2) = MyActivity
                        End If
                    End If
                Next

                ' The returned list is built with the same StartTime descriptor that sorted the
                ' query.
                Return New Act.Framework.Activities.ActivityList(tmpActivities, FieldDesc, Nothing)
            End If
        Catch e As Exception
            ' Every failure, from the framework query to a date parse, ends here silently.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gathers every history of every contact, company or group, chosen by ForEntityType without
    ''' regard to case. It then drops histories outside HistoryTypes and those not overlapping
    ''' StartDT..EndDT. Any other entity type yields an empty list, and errors show a message and
    ''' return Nothing.
    ''' </summary>
    Public Function ACTGetHistories(ByVal StartDT As Date, ByVal EndDT As Date, ByVal ForEntityType As String, Optional ByVal HistoryTypes() As Act.Framework.Histories.HistoryType = Nothing) As ArrayList

        ' Any runtime error jumps to Error_Handler, where sWhere names the step that failed.
        On Error GoTo Error_Handler

        Dim sWhere As String = "Getting the hList"

        Dim hList As Act.Framework.Histories.HistoryList
        Dim Hist As Act.Framework.Histories.History
        Dim Histories As New ArrayList

        sWhere = "Setting up the sortCriteria"
        Dim FieldDesc As Act.Framework.Histories.HistoryFieldDescriptor = New Act.Framework.Histories.HistoryFieldDescriptor(13)
        Dim MySort As New Act.Framework.Histories.HistorySortCriteria(FieldDesc, Nothing)

        sWhere = "Getting the histories for an entity type"
        Select Case UCase(ForEntityType)
            Case "CONTACT"
                sWhere = "Creating MyCList"
                ' GetContacts(Nothing) supplies the contact set, and each contact's histories are
                ' fetched one by one below.
                Dim MyCList As Act.Framework.Contacts.ContactList = ACTFM.Contacts.GetContacts(Nothing)
                sWhere = "Creating MyContact"
                Dim MyContact As Act.Framework.Contacts.Contact
                sWhere = "For each MyContact in MyCList"
                For Each MyContact In MyCList
                    sWhere = "Getting an hList"
                    hList = ACTFM.Histories.GetHistories(Nothing, MyContact)
                    sWhere = "if not hList is nothing"
                    If hList IsNot Nothing Then
                        sWhere = "For each MyHistory in hList"
                        For Each MyHistory As Act.Framework.Histories.History In hList
                            ' The contact branch skips Nothing entries, while the company and
                            ' group branches below add whatever the list yields.
                            If MyHistory IsNot Nothing Then
                                Histories.Add(MyHistory)
                            End If
                        Next
                    End If
                Next

            Case "COMPANY"
                Dim cList As Act.Framework.Companies.CompanyList = ACTFM.Companies.GetCompanies(Nothing)
                For Each co As Act.Framework.Companies.Company In cList
                    hList = ACTFM.Histories.GetHistories(Nothing, co, Act.Framework.ComponentModel.AggregationType.NotSet, Nothing, Nothing)
                    If hList IsNot Nothing Then
                        For Each Hist In hList
                            Histories.Add(Hist)
                        Next
                    End If
                Next
            Case "GROUP"
                Dim gList As Act.Framework.Groups.GroupList = ACTFM.Groups.GetGroups(Nothing)
                For Each g As Act.Framework.Groups.Group In gList
                    hList = ACTFM.Histories.GetHistories(Nothing, g, Act.Framework.ComponentModel.AggregationType.NotSet, Nothing, Nothing)
                    If hList IsNot Nothing Then
                        For Each Hist In hList
                            Histories.Add(Hist)
                        Next
                    End If
                Next

        End Select

        ' Rejects from both filter passes are collected here and removed afterwards, because
        ' removing from an ArrayList while For Each walks it would throw.
        Dim alToRemove As New ArrayList

        Dim TypeFound As Boolean = False
        Dim HistType As Act.Framework.Histories.HistoryType

        sWhere = "Filtering types"

        ' The type pass runs only when HistoryTypes is given, so Nothing keeps every type.
        For Each Hist In Histories
            If HistoryTypes IsNot Nothing Then
                For Each HistType In HistoryTypes
                    ' The match uses Is, which compares references, not values.
                    If Hist.HistoryType Is HistType Then
                        TypeFound = True
                        Exit For
                    End If
                Next
                If TypeFound = False Then
                    alToRemove.Add(Hist)
                Else
                    ' TypeFound is reset so the next history starts unmatched.
                    TypeFound = False
                End If
            End If
        Next

        sWhere = "Filtering by time"
        For Each Hist In Histories
            ' A history is rejected when it starts after EndDT or ends before StartDT, so any
            ' overlap, edges included, keeps it.
            If Hist.StartTime > EndDT Or Hist.EndTime < StartDT Then
                alToRemove.Add(Hist)
            End If
        Next

        sWhere = "removing the ones we don't want"
        'Removing the ones we don't want
        For Each Hist In alToRemove
            ' A history rejected by both passes appears twice in alToRemove. The second Remove
            ' finds nothing and leaves the list unchanged.
            Histories.Remove(Hist)
        Next

        ' This returns before Error_Handler, so the error block runs only through On Error.
        Return Histories

Error_Handler:
        ' The message shows the error text plus sWhere, so the user can see which stage failed.
        MsgBox("ACTGetHistories:  " & Err.Description & vbCrLf & "Error occurred while " & sWhere)
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads all opportunities and keeps those where, for every i, GetData of FieldName(i) equals
    ''' FieldValue(i). If either array is Nothing, every opportunity is returned. FieldValue needs
    ''' at least as many entries as FieldName.
    ''' </summary>
    Public Function ACTGetOpportunities(ByVal FieldName() As String, ByVal FieldValue() As Object) As Act.Framework.Opportunities.Opportunity()

        Dim Opps As New ArrayList

        Dim opList As Act.Framework.Opportunities.OpportunityList = ACTFM.Opportunities.GetOpportunities(Nothing)

        Dim i As Integer
        Dim Add As Boolean = True
        For Each Opp As Act.Framework.Opportunities.Opportunity In opList
            ' Add is reset for each opportunity. One mismatched field clears it, and the remaining
            ' fields are still compared.
            Add = True
            If FieldName IsNot Nothing And FieldValue IsNot Nothing Then
                For i = 0 To FieldName.Length - 1
                    ' The values are compared with VB's = operator on whatever GetData returns, so
                    ' the comparison follows the runtime types involved.
                    If Not GetData(Opp, FieldName(i), False, False, True) = FieldValue(i) Then
                        Add = False
                    End If
                Next
            End If
            If Add = True Then
                Opps.Add(Opp)
            End If
        Next

        ' When nothing matches, the bound is -1 and the result is a zero-length array, not
        ' Nothing.
        Dim MyOpps(Opps.Count - 1) As Act.Framework.Opportunities.Opportunity

        For i = 0 To Opps.Count - 1
            MyOpps(i) = Opps(i)
        Next

        Return MyOpps
    End Function

    ''' <summary>
    ''' Builds one lookup Criteria per FieldName entry, taking the joining operator, parentheses,
    ''' operator and value from the parallel arrays at the same index. It then runs a replace-lookup
    ''' over opportunities, sorted by SortCriteria when given. Every parallel array must be at least
    ''' as long as FieldName. A blank field name returns Nothing, and an exception shows the rebuilt
    ''' criteria in a message box.
    ''' </summary>
    Public Function ACTGetOpportunities(ByVal FieldName() As String, ByVal FieldValue() As Object, ByVal JoiningOperator() As Act.Framework.Lookups.LogicalOperator, ByVal SearchType() As Act.Framework.Lookups.OperatorEnum, ByVal LeftParens() As Byte, ByVal RightParens() As Byte, Optional ByVal SortCriteria() As Act.Shared.Collections.SortCriteria = Nothing) As Act.Framework.Opportunities.OpportunityList

        Dim sCriteriaText As String
        Dim col As Act.Framework.Lookups.CriteriaColumn = Nothing
        Dim sWhere As String = "Dimming Everything"
        ' search has one slot per field name. This line sits outside the Try, so a Nothing
        ' FieldName throws straight to the caller.
        Dim search(FieldName.Length - 1) As Act.Framework.Lookups.Criteria
        Dim MyFieldName As String
        Dim MyTableName As String
        Dim v As Object
        Dim oList As Act.Framework.Opportunities.OpportunityList
        Dim oLookup As Act.Framework.Lookups.OpportunityLookup
        Dim colArray() As Act.Framework.Lookups.CriteriaColumn
        Dim OppEntity As Act.Framework.MetaData.Entity
        Dim i As Integer
        Dim v1 As Integer
        Dim e11 As Exception
        Dim j3 As Integer
        Dim e13 As Exception
        Dim OppFieldDesc As Act.Framework.Opportunities.OpportunityFieldDescriptor
        Dim exErr As Exception
        Try

            ' OppEntity ends as the last entity named "OPPORTUNITY", ignoring case, and its
            ' columns are the candidates for every field below.
            Dim entities() As Act.Framework.MetaData.Entity = ACTFM.Lookups.GetEntities
            For i = 0 To entities.Length - 1
                If entities(i).Name.ToUpper = "OPPORTUNITY" Then
                    OppEntity = entities(i)
                End If
            Next

            colArray = ACTFM.Lookups.GetColumnsByEntity(OppEntity)

            sWhere = "Doing the for i = 0 stuff"
            For i = 0 To FieldName.Length - 1
                sWhere = "Getting MyFieldName and MyTableName for passed value:  " & FieldName(i)
                If Trim(FieldName(i)) = "" Then Return Nothing
                ' The database field and table names come from the shared name-mapping helpers for
                ' the Opportunity entity.
                MyFieldName = ACTGetDBFieldName(FieldName(i), "Opportunity", False, False, False)
                MyTableName = ACTGetDBTableName(FieldName(i), "Opportunity", False, False, False)

                sWhere = "Getting cColumn for " & MyTableName & "." & MyFieldName
                ' The first pass needs an exact table-name match, plus either an equal column name
                ' or a passing IsInStr test on the two uppercased names. The first column that
                ' matches wins.
                For j3 = 0 To colArray.Length - 1
                    ' The per-column Try swallows errors from a column whose Table or Column can't
                    ' be read, so the scan continues with the next one.
                    Try
                        If colArray(j3).Table.Name.ToUpper = MyTableName And _
                        (colArray(j3).Column.Name.ToUpper = MyFieldName.ToUpper _
                            Or General.IsInStr(MyFieldName.ToUpper, colArray(j3).Column.Name.ToUpper)) Then
                            col = colArray(j3)
                            Exit For
                        End If
                    Catch e11
                    End Try
                Next

                ' The fallback pass matches the caller's own field name against a column's
                ' DisplayName or column name, ignoring case.
                If col Is Nothing Then
                    For j3 = 0 To colArray.Length - 1
                        Try
                            If colArray(j3).DisplayName.ToUpper = FieldName(i).ToUpper _
                                Or colArray(j3).Column.Name.ToUpper = FieldName(i).ToUpper Then
                                col = colArray(j3)
                                Exit For
                            End If
                        Catch e13
                        End Try
                    Next
                End If

                sWhere = "Setting lCriteria(" & i & ")"
                ' For ContainsData and DoesNotContainData the value is ValueEnum.Nothing, and the
                ' field's type is not looked up.
                If SearchType(i) = Act.Framework.Lookups.OperatorEnum.ContainsData Or SearchType(i) = Act.Framework.Lookups.OperatorEnum.DoesNotContainData Then
                    v = Act.Framework.Lookups.ValueEnum.Nothing
                Else
                    ' The field descriptor is fetched only for operators that compare a value, to
                    ' tell Boolean fields apart.
                    OppFieldDesc = ACTGetDBFieldObject(FieldName(i), "Opportunity", False, False)
                    ' For a Boolean field the value becomes ValueEnum.True or ValueEnum.False from
                    ' GBool. FieldValue(i) is overwritten with it.
                    If OppFieldDesc.ACTFieldType = Act.Framework.Database.FieldDataType.Boolean Then
                        If General.GBool(FieldValue(i)) Then
                            v = Act.Framework.Lookups.ValueEnum.True
                        Else
                            v = Act.Framework.Lookups.ValueEnum.False
                        End If
                        FieldValue(i) = v
                    Else
                        ' Dates are passed as "yyyy-M-d" text, so a single-digit month or day is
                        ' not zero-padded.
                        If TypeOf FieldValue(i) Is Date Then
                            v = CDate(FieldValue(i)).ToString("yyyy-M-d")
                        ElseIf TypeOf FieldValue(i) Is DateTime Then
                            v = CDate(FieldValue(i)).ToString("yyyy-M-d h:mm:ss")
                        ElseIf TypeOf FieldValue(i) Is String Then
                            v = FieldValue(i)
                        Else
                            ' Any other type, such as a number, is converted to text with CType.
                            v = CType(FieldValue(i), String)
                        End If
                    End If
                End If
                ' An empty or Nothing value switches SearchType(i) to DoesNotContainData unless it is
                ' ContainsData, or to ContainsData when it is NotEqual. This change is written back
                ' into the caller's array.
                ' Only text can be empty, so a yes/no, number or date value is not compared with ""
                ' (that would throw).
                If (FieldValue(i) Is Nothing OrElse (TypeOf FieldValue(i) Is String AndAlso CStr(FieldValue(i)) = "")) And (Not SearchType(i) = Act.Framework.Lookups.OperatorEnum.ContainsData) Then
                    SearchType(i) = If(SearchType(i) = Act.Framework.Lookups.OperatorEnum.NotEqual, Act.Framework.Lookups.OperatorEnum.ContainsData, Act.Framework.Lookups.OperatorEnum.DoesNotContainData)
                    v = Act.Framework.Lookups.ValueEnum.Nothing
                ElseIf SearchType(i) = Act.Framework.Lookups.OperatorEnum.ContainsData Then
                    v = Act.Framework.Lookups.ValueEnum.Nothing
                End If
                ' col may still be Nothing here if neither pass found a column.
                search(i) = New Act.Framework.Lookups.Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), col, SearchType(i), v)
                ' Clearing col matters: if the previous field's column were kept, the "col Is
                ' Nothing" fallback would be skipped and that column reused.
                col = Nothing
                MyFieldName = ""
                MyTableName = ""
            Next

            sWhere = "Creating cLookup"
            ' The lookup replaces any current opportunity lookup with these criteria; the list is
            ' then read with or without the caller's sort.
            oLookup = ACTFM.Lookups.LookupOpportunitiesReplace(search)

            sWhere = "Getting cList"
            If Not SortCriteria Is Nothing Then
                oList = oLookup.GetOpportunities(SortCriteria)
            Else
                oList = oLookup.GetOpportunities(Nothing)
            End If

            Return oList
        Catch exErr
            ' The loop rebuilds each criterion as text from the input arrays for the message.
            ' After the message the function ends without a Return, so the caller gets Nothing.
            For v1 = 0 To search.Length - 1
                sCriteriaText = sCriteriaText & _
                    "Criteria(" & v1 & ") = New Criteria(" & JoiningOperator(v1).ToString & _
                    ", (" & CStr(LeftParens(v1)) & "), (" & CStr(RightParens(v1)) & _
                    "), " & FieldName(v1) & _
                    ", " & SearchType(v1).ToString & ", " & FieldValue(v1) & ")" & vbCrLf
            Next
            MsgBox("ACTGetContacts:  " & exErr.Message & vbCrLf & "Error occurred while " & sWhere & _
                   vbCrLf & sCriteriaText & vbCrLf & "There are " & search.Length & " criteria total." & vbCrLf & _
                    exErr.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' A name containing both "Current" and "User", per IsInStr, maps to the logged-in user.
    ''' Otherwise the first user whose DisplayName equals the name exactly is used. If nothing
    ''' matches, no Return runs and the default Guid comes back.
    ''' </summary>
    Public Function ACTGetRecordManagerID(ByVal RecordManagerName As String) As System.Guid
        If General.IsInStr(RecordManagerName, "Current") And General.IsInStr(RecordManagerName, "User") Then
            Return ACTFM.CurrentUser.ID
        Else
            Dim i As Integer
            For i = 0 To ACTFM.Users.Users.Length - 1
                If ACTFM.Users.Users(i).DisplayName = RecordManagerName Then
                    Return ACTFM.Users.Users(i).ID
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Wraps the descriptor that ACTGetDBFieldObject finds for one field of EntityType in a
    ''' one-element SortCriteria array, passing Nothing as the second argument.
    ''' </summary>
    Public Function ACTGetSortCriteria(ByVal FieldName As String, ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()

        Dim s(0) As Act.Shared.Collections.SortCriteria

        s(0) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                                        FieldName, EntityType, False, False), Nothing)

        Return s

    End Function

    ''' <summary>
    ''' Same as the one-field form, for two fields, kept in the order given.
    ''' </summary>
    Public Function ACTGetSortCriteria(ByVal FieldName1 As String, ByVal FieldName2 As String, ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()

        Dim s(1) As Act.Shared.Collections.SortCriteria

        s(0) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                                        FieldName1, EntityType, False, False), Nothing)

        s(1) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                                        FieldName2, EntityType, False, False), Nothing)

        Return s
    End Function

    ''' <summary>
    ''' Same pattern for three fields. Each name is resolved independently against EntityType.
    ''' </summary>
    Public Function ACTGetSortCriteria(ByVal FieldName1 As String, ByVal FieldName2 As String, ByVal FieldName3 As String, ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()

        Dim s(2) As Act.Shared.Collections.SortCriteria

        s(0) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                                        FieldName1, EntityType, False, False), Nothing)

        s(1) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                                        FieldName2, EntityType, False, False), Nothing)

        s(2) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                FieldName3, EntityType, False, False), Nothing)

        Return s
    End Function

    ''' <summary>
    ''' Same pattern for four fields. The array order follows the parameter order, FieldName1 first.
    ''' </summary>
    Public Function ACTGetSortCriteria(ByVal FieldName1 As String, ByVal FieldName2 As String, ByVal FieldName3 As String, ByVal FieldName4 As String, ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()

        Dim s(3) As Act.Shared.Collections.SortCriteria

        s(0) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                                        FieldName1, EntityType, False, False), Nothing)

        s(1) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                                        FieldName2, EntityType, False, False), Nothing)

        s(2) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                FieldName3, EntityType, False, False), Nothing)

        s(3) = _
            New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject( _
                                FieldName4, EntityType, False, False), Nothing)

        Return s
    End Function

#End Region

End Module
