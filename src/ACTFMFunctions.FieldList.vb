' Lists the fields of one record type from the ACT framework object held in ACTFM, for use when
' ACT7 is defined. The function fetches that record type's field descriptors, filters them by
' visibility and by protected or read-only status, and collects display names, field names, table
' names or the descriptors themselves into an ArrayList. String results are then compacted into a
' String array with empty entries removed, while descriptor results come back as the ArrayList.
' ACTFM must be assigned before the call, because every record-type branch reads it.
#If ACT7 Then
Option Explicit On

Imports System.Collections

Imports System.Windows.Forms
Imports Microsoft.Office.Interop

Imports ACT = Act.Framework
Imports ACTCL = Act.Framework.Lookups

Imports ActivityPrint.General
#End If

Partial Public Module ACTFMFunctions
#If ACT7 Then
    ''' <summary>
    ''' Module-level framework instance shared by the module; WithEvents lets the module handle its
    ''' events, and ACTGetFieldList reads every descriptor list through it.
    ''' </summary>
    Friend WithEvents ACTFM As ACT.ActFramework
    ''' <summary>
    ''' The return type is Object because the result is an ArrayList of descriptors for FieldObject
    ''' and a String array for every other ReturnData value, so callers must cast to match the
    ''' option they passed.
    ''' </summary>
    Public Function ACTGetFieldList(ByVal RecordType As String, _
        ByVal ReturnData As ReturnDataType, _
        Optional ByVal OnlyVisible As Boolean = True, _
        Optional ByVal NoSystem As Boolean = False) As Object

        Dim retval As New System.Collections.ArrayList
        Dim FieldDisplayNames() As String
        ' Matching is case-insensitive. A value outside the listed record types leaves
        ' ColumnInfoList as Nothing, and the list returned is empty.
        Dim strRecType As String = UCase(RecordType)
        ' idx2 is the next free slot in FieldDisplayNames, and EmptyStrCount is the number of
        ' empty strings dropped when sizing that array.
        Dim idx As Integer
        Dim idx2 As Integer
        Dim EmptyStrCount As Integer
        Dim CurColInfo As ACTCL.CriteriaColumn
        ' Starting as Nothing lets the loop below fall back to an empty array when no record type
        ' matched or the opportunity lookup failed.
        Dim ColumnInfoList() As Object = Nothing
        Dim itmObject As Object = Nothing

        Select Case strRecType

            Case "CONTACT"
                ColumnInfoList = ACTFM.Contacts.GetContactFieldDescriptors

            Case "GROUP"
                ColumnInfoList = ACTFM.Groups.GetGroupFieldDescriptors

            Case "COMPANY"
                ColumnInfoList = ACTFM.Companies.GetCompanyFieldDescriptors

            Case "OPPORTUNITY"

                ' Any failure here, such as a missing registry value or text that System.Version
                ' cannot parse, is swallowed and leaves ColumnInfoList as Nothing, so no
                ' opportunity fields are returned.
                Try

                    Dim ACTVersion As System.Version
                    ACTVersion = New System.Version(ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, _
                                                              "Software\ACT\ACT7Updater", _
                                                              "LastAppliedUpdateVersion"))

                    ' A version such as 12.0 has Major 12 and takes GetFieldDescriptors, while
                    ' 11.2 takes GetOpportunityFieldDescriptors; CObj makes both calls late-bound,
                    ' so they compile whichever member the framework exposes.
                    If ACTVersion.Major > 11 Then
                        ColumnInfoList = CObj(ACTFM.Opportunities).GetFieldDescriptors
                    Else
                        ColumnInfoList = CObj(ACTFM.Opportunities).GetOpportunityFieldDescriptors
                    End If

                Catch ex As Exception

                End Try


            Case "ACTIVITY"
                ColumnInfoList = ACTFM.Activities.GetFieldDescriptors

            Case "HISTORY"
                ColumnInfoList = ACTFM.Histories.GetFieldDescriptors

            Case "NOTE"
                ColumnInfoList = ACTFM.Notes.GetFieldDescriptors

            Case "PRODUCT"
                ColumnInfoList = ACTFM.Products.GetFieldDescriptors

            Case "SECONDARY CONTACT"
                ColumnInfoList = ACTFM.Contacts.GetSecondaryContactFieldDescriptors

        End Select


        ' If() substitutes an empty array for Nothing, so an unmatched record type simply produces
        ' no entries.
        For Each itmObject In If(ColumnInfoList, New Object() {})

            Select Case ReturnData

                Case ReturnDataType.DisplayName
                    If OnlyVisible = True Then
                        ' Descriptors come in two shapes: CriteriaColumn is checked through
                        ' Column.IsDisplayed and Column.IsProtected, and any other object is read
                        ' late-bound through IsBrowsable and IsReadOnly.
                        If TypeOf itmObject Is ACTCL.CriteriaColumn Then
                            CurColInfo = CType(itmObject, ACTCL.CriteriaColumn)
                            If CurColInfo.Column.IsDisplayed = True And CurColInfo.DisplayName Is Nothing = False Then
                                ' The condition reduces to "NoSystem is off, or the column is not
                                ' protected"; with NoSystem True, a protected column is skipped,
                                ' and with NoSystem False it is kept whatever its protection.
                                If NoSystem = False Or _
                                    (NoSystem = True And (CurColInfo.Column.IsProtected = False)) Then
                                    retval.Add(CurColInfo.DisplayName.ToString)
                                End If
                            End If
                        ElseIf itmObject.IsBrowsable = True And itmObject.DisplayName Is Nothing = False Then
                            If NoSystem = False Or _
                                (NoSystem = True And (itmObject.IsReadOnly = False)) Then
                                retval.Add(itmObject.DisplayName.ToString)
                            End If
                        End If
                    Else
                        ' Without OnlyVisible, hidden fields are kept, and only the NoSystem
                        ' filter applies; a field without a display name has none to list.
                        If itmObject.DisplayName Is Nothing = False AndAlso (NoSystem = False Or _
                            (NoSystem = True And (itmObject.IsReadOnly = False))) Then
                            retval.Add(itmObject.DisplayName.ToString)
                        End If
                    End If

                ' For a CriteriaColumn the entry is Column.Name, but it is still gated on having a
                ' display name, matching the DisplayName branch above.
                Case ReturnDataType.FieldName
                    If OnlyVisible = True Then
                        If TypeOf itmObject Is ACTCL.CriteriaColumn Then
                            CurColInfo = CType(itmObject, ACTCL.CriteriaColumn)
                            If CurColInfo.Column.IsDisplayed = True And CurColInfo.DisplayName Is Nothing = False Then
                                If NoSystem = False Or _
                                    (NoSystem = True And (CurColInfo.Column.IsProtected = False)) Then
                                    retval.Add(CurColInfo.Column.Name.ToString)
                                End If
                            End If
                        ElseIf itmObject.IsBrowsable = True And itmObject.Name Is Nothing = False Then
                            If NoSystem = False Or _
                                (NoSystem = True And (itmObject.IsReadOnly = False)) Then
                                retval.Add(itmObject.Name.ToString)
                            End If
                        End If
                    Else
                        ' Here only the NoSystem filter applies, so hidden fields are listed by
                        ' name as well.
                        If NoSystem = False Or _
                            (NoSystem = True And (itmObject.IsReadOnly = False)) Then
                            retval.Add(itmObject.Name.ToString)
                        End If
                    End If

                ' For CriteriaColumn entries only the protection filter applies, so hidden columns
                ' are included; one table name is added per field, and repeated table names are
                ' not removed.
                Case ReturnDataType.TableName

                    If OnlyVisible = True Then
                        If TypeOf itmObject Is ACTCL.CriteriaColumn Then
                            CurColInfo = CType(itmObject, ACTCL.CriteriaColumn)
                            If CurColInfo.Table.Name.ToString Is Nothing = False Then
                                If NoSystem = False Or _
                                    (NoSystem = True And (CurColInfo.Column.IsProtected = False)) Then
                                    retval.Add(CurColInfo.Table.Name.ToString)
                                End If
                            End If
                        ElseIf itmObject.IsBrowsable = True And itmObject.TableName Is Nothing = False Then
                            If NoSystem = False Or _
                                (NoSystem = True And (itmObject.IsReadOnly = False)) Then
                                retval.Add(itmObject.TableName.ToString)
                            End If
                        End If
                    Else
                        If NoSystem = False Or _
                            (NoSystem = True And (itmObject.IsReadOnly = False)) Then
                            retval.Add(itmObject.TableName.ToString)
                        End If
                    End If

                ' Uses the same filters as TableName but adds the descriptor object itself, which
                ' is why the result stays an ArrayList.
                Case ReturnDataType.FieldObject
                    If OnlyVisible = True Then
                        If TypeOf itmObject Is ACTCL.CriteriaColumn Then
                            CurColInfo = CType(itmObject, ACTCL.CriteriaColumn)
                            If CurColInfo.Table.Name.ToString Is Nothing = False Then
                                If NoSystem = False Or _
                                    (NoSystem = True And (CurColInfo.Column.IsProtected = False)) Then
                                    retval.Add(CurColInfo)
                                End If
                            End If
                        ElseIf itmObject.IsBrowsable = True And itmObject.TableName Is Nothing = False Then
                            If NoSystem = False Or _
                                (NoSystem = True And (itmObject.IsReadOnly = False)) Then
                                retval.Add(itmObject)
                            End If
                        End If
                    Else
                        If NoSystem = False Or _
                            (NoSystem = True And (itmObject.IsReadOnly = False)) Then
                            retval.Add(itmObject)
                        End If
                    End If

            End Select


        Next


        ' Only String entries are counted, so for FieldObject the count stays zero; any exception
        ' in the scan is swallowed.
        Try
            For idx = 0 To retval.Count - 1
                If TypeOf (retval(idx)) Is String AndAlso (retval(idx) = "") Then
                    EmptyStrCount = EmptyStrCount + 1
                End If
            Next
        Catch ex As Exception

        End Try

        'Now create the correct size array
        ReDim FieldDisplayNames(retval.Count - 1 - EmptyStrCount)

        ' The array was sized to retval.Count minus EmptyStrCount, so with five entries of which
        ' two are empty it has three slots, and an empty retval gives a zero-length array.
        Try
            For idx = 0 To retval.Count - 1
                ' Non-empty strings are packed in their original order, so entries "A", "" and "B"
                ' become the array {"A", "B"}.
                If TypeOf (retval(idx)) Is String AndAlso (retval(idx) <> "") Then
                    FieldDisplayNames(idx2) = CStr(retval(idx))
                    idx2 = idx2 + 1
                End If
            Next
        Catch ex As Exception

        End Try


        ' For FieldObject the String array holds no values because no entries were strings, so the
        ' ArrayList is returned instead.
        Select Case ReturnData
            Case ReturnDataType.FieldObject
                Return retval
                '' this is a ArrayList
            Case Else
                Return FieldDisplayNames
        End Select

    End Function

#End If
End Module
