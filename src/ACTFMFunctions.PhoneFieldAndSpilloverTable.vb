' Adds custom schema to the database behind the framework. ACTCreatePhoneField normalizes a field
' name and saves a phone template through the framework's template API while holding a schema
' lock. CreateSpilloverTable opens its own SQL connection and runs raw statements in a fixed
' order: create the table, register it in the system tables, link it to its entity, add triggers
' and sync entries, then build a filtered table-valued function and a reporting view over it.
' Later steps look up rows and objects made by earlier ones, and a stage counter records how far
' the sequence got.
Imports ACTDatabaseFunctions
Imports Act.Shared
Imports System.Data.SqlClient

Partial Public Module ACTFMFunctions

#Region "Function - Create Phone Field"

	''' <summary>
	''' Returns the name the field was saved under, or an empty string when the name ends in "
	''' Extension" and no field is created. The trailing " Phone" is stripped before the extension
	''' test, so "Work Phone" is saved as "Work".
	''' </summary>
	Public Function ACTCreatePhoneField(ByVal Name As String, ByVal EntityType As EntityType) As String
		Dim EntType As Act.Framework.RecordType
		' GetACTEntityType converts the module's EntityType into the framework RecordType that the
		' template constructor needs.
		EntType = GetACTEntityType(EntityType)
		Try
			If Mid(Name, Len(Name) - 5, 6) = " Phone" Then
				Name = Trim(Mid(Name, 1, Len(Name) - 5))
			End If
		Catch ex As Exception
		End Try

		Try
			' The same short-name guard applies here. A name such as "Fax Extension" makes the
			' function return "" before any lock is taken.
			If Mid(Name, Len(Name) - 9, 10) = " Extension" Then
				Return ""
			End If
		Catch ex As Exception
		End Try

        Dim tpl As New Act.Framework.Database.PhoneTemplate(Name, EntType)
        ' The schema lock is taken outside the Try, so a failed lock propagates to the caller and
        ' nothing is saved.
        ACTFM.Database.LockDatabase(Act.Framework.DatabaseLockReason.ClientSchema)
        ' Exceptions from Save are swallowed. This means UnlockDatabase on the next line still
        ' runs, and the caller gets the trimmed name back whatever the outcome of Save.
        Try
            ACTFM.Templates.Save(tpl)
        Catch ex As Exception
        End Try
        ACTFM.Database.UnlockDatabase()
        Return Name
	End Function
	
#End Region

#Region "Private subroutine to create a spillover table"

    ''' <summary>
    ''' Each SQL statement runs separately on one connection with no enclosing transaction, so a
    ''' failure at step N leaves the objects from steps before N in place. Entity types other than
    ''' the four handled below leave the table name empty, and the CREATE TABLE at step 2 then
    ''' fails.
    ''' </summary>
    Private Sub CreateSpilloverTable(ByVal EntityType As EntityType)

        ' GetConn opens a connection with a 30-second setting to the current host. The Using block
        ' disposes it on every exit path, including the rethrow at the end.
        Using oConn As SqlClient.SqlConnection = GetSAPass.GetConn(ACTFM.CurrentHost, 30)
        oConn.ChangeDatabase(ACTFM.CurrentDatabase)

        Dim cmd As SqlCommand = Nothing

        Dim strCommand As String = ""
        Dim strIDField As String = ""
        Dim strTableName As String = ""
        Dim strTables() As String

        ' The table list is read once, before the search, and the counter loops below scan this
        ' snapshot rather than querying again.
        strTables = SQL.SQLGetTables(oConn, False)
        Dim intRow As Integer = 0
        Dim boolRecTest As Boolean = True

        ' One GUID identifies the new table in TBL_SYSTABLE, TBL_SYSENTITY_SYSTABLE, CTL_SYNCTABLE
        ' and the TBL_SYSCOLUMN lookup, so all four must receive the same value.
        Dim guidNewTableUID As System.Guid = System.Guid.NewGuid

        Dim strTableDomainID As String = ""
        Dim strTableTitle As String = ""
        Dim strParentTableName As String = ""

        ' The stage number is only used in the outer Catch message, so it tells which statement in
        ' the sequence failed.
        Dim intStage As Integer = 0

        Dim iEntityType As Integer = 0

        Try
            intStage = 1
            Select Case EntityType
                Case EntityType.Contact
                    intStage = 1
                    ' Looks for the lowest N from 1 to 999 for which no existing table name
                    ' matches "ContactsTable" & N under IsInStr. The Company, Group and
                    ' Opportunity branches repeat this search with their own prefix.
                    Do While boolRecTest
                        Dim intCounter1 As Integer = 1
                        Do
                            boolRecTest = False
                            For intRow = 0 To UBound(strTables)
                                If IsInStr(strTables(intRow), "ContactsTable" & intCounter1) Then
                                    boolRecTest = True
                                    Exit For
                                End If
                            Next intRow
                            If boolRecTest = False Then
                                'This is a new table
                                strTableName = "CUST_ContactsTable" & intCounter1 & "_" & Now.ToString("ffffff")
                                strIDField = "CONTACTID"
                                ' strTableDomainID is a String, so CInt(0) is stored as "0" and
                                ' passed to the @TABLEDOMAINID parameter as text. The other
                                ' branches store "1", "2" and "4".
                                strTableDomainID = CInt(0)
                                strTableTitle = "Contacts Table " & intCounter1
                                strParentTableName = "CONTACT"
                                iEntityType = 4
                                Exit Do
                            End If
                            intCounter1 += 1
                        Loop While intCounter1 <= 999
                    Loop
                Case EntityType.Company
                    intStage = 1
                    Do While boolRecTest
                        Dim intCounter1 As Integer = 1
                        Do
                            boolRecTest = False
                            For intRow = 0 To UBound(strTables)
                                If IsInStr(strTables(intRow), "CompaniesTable" & intCounter1) Then
                                    boolRecTest = True
                                    Exit For
                                End If
                            Next intRow
                            If boolRecTest = False Then
                                'This is a new table
                                strTableName = "CUST_CompaniesTable" & intCounter1 & "_" & Now.ToString("ffffff")
                                strIDField = "COMPANYID"
                                strTableDomainID = CInt(1)
                                strTableTitle = "Companies Table " & intCounter1
                                strParentTableName = "COMPANY"
                                iEntityType = 5
                                Exit Do
                            End If
                            intCounter1 += 1
                        Loop While intCounter1 <= 999
                    Loop
                Case EntityType.Group
                    intStage = 1
                    Do While boolRecTest
                        Dim intCounter1 As Integer = 1
                        Do
                            boolRecTest = False
                            For intRow = 0 To UBound(strTables)
                                If IsInStr(strTables(intRow), "GroupsTable" & intCounter1) Then
                                    boolRecTest = True
                                    Exit For
                                End If
                            Next intRow
                            If boolRecTest = False Then
                                'This is a new table
                                strTableName = "CUST_GroupsTable" & intCounter1 & "_" & Now.ToString("ffffff")
                                strIDField = "GROUPID"
                                strTableDomainID = CInt(2)
                                strTableTitle = "Groups Table " & intCounter1
                                strParentTableName = "GROUP"
                                iEntityType = 3
                                Exit Do
                            End If
                            intCounter1 += 1
                        Loop While intCounter1 <= 999
                    Loop
                Case EntityType.Opportunity
                    intStage = 1
                    Do While boolRecTest
                        Dim intCounter1 As Integer = 1
                        Do
                            boolRecTest = False
                            For intRow = 0 To UBound(strTables)
                                If IsInStr(strTables(intRow), "OpportunitiesTable" & intCounter1) Then
                                    boolRecTest = True
                                    Exit For
                                End If
                            Next intRow
                            If boolRecTest = False Then
                                'This is a new table
                                strTableName = "CUST_OpportunitiesTable" & intCounter1 & "_" & Now.ToString("ffffff")
                                strIDField = "OPPORTUNITYID"
                                strTableDomainID = CInt(4)
                                strTableTitle = "Opportunities Table " & intCounter1
                                strParentTableName = "OPPORTUNITY"
                                iEntityType = 6
                                Exit Do
                            End If
                            intCounter1 += 1
                        Loop While intCounter1 <= 999
                    Loop
            End Select
            intStage = 2

            ' The table's own key column is named after the table plus "ID" and fills itself with
            ' NEWID(). The second column holds the parent record's id and is NOT NULL.
            strCommand = "CREATE TABLE " & strTableName & "(" & strTableName & "ID uniqueidentifier NOT NULL DEFAULT NEWID(), " & strIDField & " uniqueidentifier NOT NULL)"

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            intStage = 3

            ' Registers the table as custom, field-definable and displayed, with virtual columns
            ' off, under the GUID generated above.
            strCommand = "INSERT INTO dbo.TBL_SYSTABLE (TABLEID, TABLEDOMAINID, TABLENAME, DISPLAYNAME, ISCUSTOM, ISDEFINEFIELD, ISDISPLAYED, CREATEUSERID, CREATEDATE, TYPENUM, HASVIRTUALCOLUMNS, CONTAINSVIRTUALS) VALUES(@TABLEID, @TABLEDOMAINID, @TABLENAME, @DISPLAYNAME, 1, 1, 1, @CREATEUSERID, @CREATEDATE, @TYPENUM, 0, 0);"

            cmd = New SqlCommand(strCommand, oConn)
            cmd.Parameters.Add(New SqlParameter("@TABLEID", guidNewTableUID))
            cmd.Parameters.Add(New SqlParameter("@TABLEDOMAINID", strTableDomainID))
            cmd.Parameters.Add(New SqlParameter("@TABLENAME", strTableName))
            cmd.Parameters.Add(New SqlParameter("@DISPLAYNAME", strTableTitle))
            cmd.Parameters.Add(New SqlParameter("@CREATEUSERID", ACTFM.CurrentUser.ID))
            cmd.Parameters.Add(New SqlParameter("@CREATEDATE", Now))
            cmd.Parameters.Add(New SqlParameter("@TYPENUM", 1))
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            intStage = 4

            ' Uses INSERT ... SELECT, so when no TBL_SYSENTITY row has the parent name, no link
            ' row is written and no error is raised.
            strCommand = "INSERT INTO dbo.TBL_SYSENTITY_SYSTABLE (ENTITYID, TABLEID, ISPRIMARYTABLE ) SELECT ENTITYID, @TABLEID, 0 FROM dbo.TBL_SYSENTITY WHERE NAME = @ENTITYNAME;"
            cmd = New SqlCommand(strCommand, oConn)
            cmd.Parameters.Add(New SqlParameter("@TABLEID", guidNewTableUID))
            cmd.Parameters.Add(New SqlParameter("@ENTITYNAME", strParentTableName))
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            intStage = 5

            ' Gives the parent id column a NEWID() default as well. The constraint is named
            ' "<table>_<idfield>_DEF".
            strCommand = "ALTER TABLE [dbo].[" & strTableName & "] ADD CONSTRAINT [" & strTableName & "_" & strIDField & "_DEF] DEFAULT (newid()) FOR [" & strIDField & "]"

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            intStage = 6

            strCommand = "EXECUTE [dbo].[PRC_SYNC_MAKETRIGGERS] @TABLENAME, 0"
            cmd = New SqlCommand(strCommand, oConn)
            cmd.Parameters.Add(New SqlParameter("@TABLENAME", strTableName))
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            Dim rowCount As Integer = -1

            ' Steps 7 and 8 are optional. The table is added to CTL_SYNCTABLE only when that table
            ' already has rows, and any error here, such as the table not existing, is ignored so
            ' the sequence continues.
            Try
                intStage = 7
                strCommand = "SELECT COUNT(TABLEUID) FROM CTL_SYNCTABLE"
                cmd = New SqlCommand(strCommand, oConn)
                rowCount = CInt(cmd.ExecuteScalar)
                cmd.Dispose()
                strCommand = ""
                intStage = 8
                If rowCount > 0 Then
                    intStage = 8
                    strCommand = "INSERT INTO CTL_SYNCTABLE (TABLEID) VALUES(@TABLEID)"
                    cmd = New SqlCommand(strCommand, oConn)
                    cmd.Parameters.Add(New SqlParameter("@TABLEID", guidNewTableUID))
                    rowCount = cmd.ExecuteNonQuery
                    cmd.Dispose()
                    strCommand = ""
                End If
            Catch ex As Exception
                'ignore the error
            End Try

            intStage = 9
            strCommand = "EXEC PRC_UPD_TABLEORDER"
            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            strCommand = ""

            cmd = New SqlCommand("SELECT COLUMNID FROM TBL_SYSCOLUMN WHERE COLUMNNAME = @COLUMNNAME AND TABLEID = @TABLEID", oConn)
            cmd.Parameters.Add(New SqlParameter("@COLUMNNAME", strIDField))
            cmd.Parameters.Add(New SqlParameter("@TABLEID", guidNewTableUID))

            ' Builds a table-valued function named by swapping the CUST_ prefix for FNB_. It
            ' returns one column titled "<Title> <IDFIELD>", for example "[Contacts Table 2
            ' CONTACTID]".
            strCommand = strCommand & "CREATE FUNCTION [dbo].[" & strTableName.Replace("CUST_", "FNB_") & "]()" & vbCrLf
            strCommand = strCommand & "RETURNS @" & strTableName.Replace("CUST_", "") & " TABLE" & vbCrLf
            strCommand = strCommand & "(" & vbCrLf
            strCommand = strCommand & vbTab & "[" & strTableTitle & " " & strIDField & "] UNIQUEIDENTIFIER)" & vbCrLf
            strCommand = strCommand & "WITH ENCRYPTION" & vbCrLf
            strCommand = strCommand & "AS" & vbCrLf
            strCommand = strCommand & "BEGIN" & vbCrLf
            strCommand = strCommand & vbTab & "DECLARE @accesslevel1 tinyint" & vbCrLf
            strCommand = strCommand & vbTab & "SELECT @accesslevel1 = dbo.FNC_GET_ACCESSOR_COLUMN_OLEDB('" & cmd.ExecuteScalar.ToString() & "') INSERT INTO @" & strTableName.Replace("CUST_", "") & " " & vbCrLf
            strCommand = strCommand & "SELECT " & vbCrLf
            strCommand = strCommand & vbTab & "CASE WHEN @accesslevel1 > 0 THEN " & strTableName & "." & strIDField & " ELSE NULL END AS '" & strTableTitle & " " & strIDField & "'  FROM " & strTableName & " " & vbCrLf

            ' Row filtering depends on the parent entity. Contacts are limited to those the user
            ' enumeration view links to APP_NAME(). Groups and opportunities are limited to
            ' non-private ones or those managed by the current record's user. Companies only need
            ' an existing company row.
            If strParentTableName = "CONTACT" Then
                strCommand = strCommand & "WHERE EXISTS (SELECT UAE.CONTACTID FROM dbo.VWX_CONTACT_USER_ENUM UAE WHERE UAE.USERID = APP_NAME() AND " & strTableName & "." & strIDField & " = UAE.CONTACTID)" & vbCrLf
            ElseIf strParentTableName = "GROUP" Then
                strCommand = strCommand & "WHERE EXISTS (SELECT G.GROUPID FROM dbo.TBL_GROUP G WHERE G.GROUPID = " & strTableName & "." & strIDField & " AND (G.ISPRIVATE = 0 OR G.MANAGEUSERID = (SELECT USERID FROM dbo.VRP_MYRECORD)))" & vbCrLf
            ElseIf strParentTableName = "COMPANY" Then
                strCommand = strCommand & "WHERE EXISTS (SELECT C.COMPANYID FROM dbo.TBL_COMPANY C WHERE C.COMPANYID = " & strTableName & "." & strIDField & ")" & vbCrLf
            ElseIf strParentTableName = "OPPORTUNITY" Then
                strCommand = strCommand & "WHERE EXISTS (SELECT O.OPPORTUNITYID FROM dbo.TBL_OPPORTUNITY O WHERE O.OPPORTUNITYID = " & strTableName & "." & strIDField & " AND (O.ISPRIVATE = 0 OR O.MANAGEUSERID = (SELECT USERID FROM dbo.VRP_MYRECORD)))" & vbCrLf
            End If

            strCommand = strCommand & " RETURN" & vbCrLf
            strCommand = strCommand & " END;" & vbCrLf

            Try
                cmd = New SqlCommand(strCommand, oConn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Catch ex As Exception
                ' Rethrows with the full generated SQL appended to the message so the failing text
                ' can be inspected. The outer Catch then wraps it again as step 9, since intStage
                ' has not changed since then.
                Throw New Exception(ex.Message & vbCrLf & vbCrLf & strCommand, ex)
            End Try

            strCommand = ""

            intStage = 10
            ' The view name comes from the display title with spaces replaced, so "Contacts Table
            ' 2" gives "VRP_Contacts_Table_2".
            Dim strViewName As String = "VRP_" & strTableTitle.Replace(" ", "_")

            strCommand = strCommand & "CREATE VIEW [dbo].[" & strViewName & "]" & vbCrLf
            strCommand = strCommand & "AS" & vbCrLf
            ' The view selects from the FNB_ function built above, so the function must exist
            ' before this statement runs.
            strCommand = strCommand & "SELECT * FROM dbo.FNB_" & strTableName.Replace("CUST_", "") & "()" & vbCrLf

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            ' Reporting access goes through the view. ACT_REPORTER gets SELECT, while the four
            ' statements that follow deny DELETE, INSERT, SELECT and UPDATE on the same view to
            ' ACTREADER.
            strCommand = strCommand & "GRANT SELECT ON OBJECT::[dbo].[" & strViewName & "] TO [ACT_REPORTER]" & vbCrLf

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            strCommand = strCommand & "DENY DELETE ON OBJECT::[dbo].[" & strViewName & "] TO [ACTREADER]" & vbCrLf

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            strCommand = strCommand & "DENY INSERT ON OBJECT::[dbo].[" & strViewName & "] TO [ACTREADER]" & vbCrLf

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            strCommand = strCommand & "DENY SELECT ON OBJECT::[dbo].[" & strViewName & "] TO [ACTREADER]" & vbCrLf

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

            strCommand = strCommand & "DENY UPDATE ON OBJECT::[dbo].[" & strViewName & "] TO [ACTREADER]" & vbCrLf

            cmd = New SqlCommand(strCommand, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            strCommand = ""

        Catch ex As Exception
            ' Reports the last stage reached along with the original message, and keeps the
            ' original exception as the inner exception.
            Throw New Exception("Error at step " & intStage & ":  " & ex.Message, ex)
        End Try
        End Using
    End Sub

#End Region

End Module
