' Writes one value into one field of a record object through late-bound calls on Field and
' ACTObject. A missing or blank value clears the field in a way chosen by its ACTFieldType and
' returns at once. Any other value is first passed through GetDataAsTypeForField, then stored
' either with Field.SetValue or, for opportunity USER columns, through the object's
' OpportunityFields array. If storing throws, a read-only message makes the field writable with
' SetIsReadOnly and retries; any other failure retries with the value cut to the length found
' through CheckField and GetField. Failures raise message boxes only when the process runs
' interactively, so unattended runs carry on silently.
Imports System.Web.HttpUtility
Imports Act.Framework

Partial Public Module ACTFMFunctions
    Public Sub SetDataWithField(ByVal ACTObject As Object, ByVal Field As Object, ByRef NewData As Object)
        ' A null Field returns with nothing written and no message.
        If Field Is Nothing Then Exit Sub
        Dim ErrorLocation As String = ""
        Dim Data As Object = NewData
        Try
            ' ErrorLocation records the current step so the outer handler can report where the
            ' failure happened.
            ErrorLocation = "Checking if Data is nothing"
            ' Turning Nothing into an empty string sends it down the clearing path below.
            If Data Is Nothing Then Data = ""
            ErrorLocation = "Checking if Data is a string"
            ' Only strings can count as blank; a non-string such as 0 or False goes straight to
            ' conversion.
            If TypeOf Data Is String Then
                ErrorLocation = "Checking if Data is basically nothing"
                ' Only exactly one space or an empty string counts as blank; two spaces are
                ' converted and written like any other value.
                If Data = " " Or Data = "" Then
                    ErrorLocation = "Select Case Field.ACTFieldType"
                    ' A field type not listed here gets no write at all, but the method still
                    ' exits below, so the field keeps its old value.
                    Select Case Field.ACTFieldType
                        Case Act.Framework.Database.FieldDataType.Address
                            ErrorLocation = "Setting field value"
                            ' Address, Date, DateTime and Time fields get three writes in a row: a
                            ' space, an empty string, then Nothing. If one of them throws, the
                            ' later ones are skipped and the outer handler reports "Setting field
                            ' value".
                            Field.SetValue(ACTObject, " ")
                            Field.SetValue(ACTObject, "")
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.AnnualEvent
                            ErrorLocation = "Setting field value"
                            ' Event, currency, number and picture fields are cleared with Nothing;
                            ' text-like fields get an empty string.
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.Character
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.Currency
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.Date
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, " ")
                            Field.SetValue(ACTObject, "")
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.DateTime
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, " ")
                            Field.SetValue(ACTObject, "")
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.Decimal
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.Email
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.InitialCaps
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.Lowercase
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.Memo
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.Number
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.Phone
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.Picture
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.Time
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, " ")
                            Field.SetValue(ACTObject, "")
                            Field.SetValue(ACTObject, Nothing)
                        Case Act.Framework.Database.FieldDataType.Uppercase
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.URL
                            ErrorLocation = "Setting field value"
                            Field.SetValue(ACTObject, "")
                        Case Act.Framework.Database.FieldDataType.YesNo
                            ErrorLocation = "Setting field value"
                            ' Yes/No fields are cleared to False, not left empty.
                            Field.SetValue(ACTObject, False)
                    End Select
                    ErrorLocation = "Calling ACTObject.Update"
                    Try
                    Catch ex As Exception

                    End Try
                    ' The clearing path never reaches conversion or the retry handlers below.
                    Exit Sub
                End If
            End If
            Try
                ' If conversion fails, a message is shown (in an interactive session only) and the
                ' unconverted value is still written below.
                Data = GetDataAsTypeForField(Field, Data)
            Catch ex As Exception
                Try
                    ' DisplayName is read inside its own Try because it can throw too; the second
                    ' message then reports that instead.
                    If Environment.UserInteractive Then MsgBox("Error getting data as correct type for " & Field.DisplayName.ToString & "." & vbCrLf & ex.Message)
                Catch ex2 As Exception
                    If Environment.UserInteractive Then MsgBox("Error getting displayname for field." & vbCrLf & ex2.Message)
                End Try
            End Try
            Try
                ' Both tests must pass to take the OpportunityFields path. A column "USER3" in a
                ' table whose name contains "OPP" goes there; a "USER3" column on another table
                ' uses SetValue.
                If Not (IsInStr(Field.ColumnName, "USER") And IsInStr(Field.TableName, "OPP")) Then
                    Field.SetValue(ACTObject, Data)
                Else
                    ' The column name is upper-cased, so "User3" maps to index 2. A name such as
                    ' "USER10" matches no case, and nothing is written, with no error raised.
                    Select Case Field.ColumnName.ToUpper
                        Case "USER1"
                            ' USERn is stored at index n-1.
                            ACTObject.OpportunityFields(0) = Data
                        Case "USER2"
                            ACTObject.OpportunityFields(1) = Data
                        Case "USER3"
                            ACTObject.OpportunityFields(2) = Data
                        Case "USER4"
                            ACTObject.OpportunityFields(3) = Data
                        Case "USER5"
                            ACTObject.OpportunityFields(4) = Data
                        Case "USER6"
                            ACTObject.OpportunityFields(5) = Data
                        Case "USER7"
                            ACTObject.OpportunityFields(6) = Data
                        Case "USER8"
                            ACTObject.OpportunityFields(7) = Data
                    End Select

                    Try
                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception
                Try
                    ' The exception text alone picks the branch: a read-only message goes to the
                    ' writable-and-retry path, anything else to the truncate-and-retry path.
                    If Not IsInStr(ex.Message, "read-only field") Then
                        Try
                            Dim ObjectEntityType As EntityType
                            If IsInStr(ACTObject.GetType.ToString, "Company") Then
                                ObjectEntityType = EntityType.Company
                            ElseIf IsInStr(ACTObject.GetType.ToString, "Contact") Then
                                ObjectEntityType = EntityType.Contact
                            ElseIf IsInStr(ACTObject.GetType.ToString, "Group") Then
                                ObjectEntityType = EntityType.Group
                            ElseIf IsInStr(ACTObject.GetType.ToString, "Opportunity") Then
                                ObjectEntityType = EntityType.Opportunity
                            End If
                            ' The lookup key is the field's display name plus the runtime class
                            ' name of ACTObject.
                            Dim ACTField As New ACTField(Field.DisplayName.ToString, ACTObject.GetType.Name.ToString)
                            ' When CheckField is false, the ACTField keeps the state it had after
                            ' construction, and that Length is used as it stands.
                            If CheckField(ACTField) Then ACTField = GetField(ACTField)
                            ' Mid keeps the first Length characters; with a length of 10, "Hello
                            ' World!!" is stored as "Hello Worl".
                            Field.SetValue(ACTObject, Mid(Data, 1, ACTField.Length))
                        Catch ex2 As Exception
                            Try
                                ' The message shows the first failure's text, not the retry's.
                                If Environment.UserInteractive Then MsgBox("Error setting value of field """ & Field.DisplayName.ToString & """ to """ & Data & """." & vbCrLf & ex.Message)
                            Catch ex3 As Exception

                            End Try
                        End Try
                    Else
                        Try
                            Dim ObjectEntityType As EntityType
                            ' Here the entity type comes from an exact match on the upper-cased
                            ' class name. Any other name leaves ObjectEntityType at its default
                            ' value.
                            Select Case UCase(ACTObject.GetType.Name.ToString)
                                Case "CONTACT"
                                    ObjectEntityType = EntityType.Contact
                                Case "COMPANY"
                                    ObjectEntityType = EntityType.Company
                                Case "GROUP"
                                    ObjectEntityType = EntityType.Group
                                Case "OPPORTUNITY"
                                    ObjectEntityType = EntityType.Opportunity
                            End Select
                            ' The field is made writable first, then the same
                            ' unconverted-or-converted Data is written again.
                            SetIsReadOnly(Field.DisplayName.ToString, ObjectEntityType, False)
                            Field.SetValue(ACTObject, Data)
                        Catch ex2 As Exception
                            If Environment.UserInteractive Then MsgBox("Error setting field """ & Field.Displayname.ToString & """ to writable and setting its value to """ & Data & """." & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
                        End Try
                    End If
                Catch ex2 As Exception
                    Try
                        ' Each fallback message drops one more value that could throw: first both
                        ' the display name and the error, then Data, then neither.
                        If Environment.UserInteractive Then MsgBox("Error getting data and fieldname for " & Field.DisplayName.ToString & "." & vbCrLf & ex2.Message)
                    Catch ex3 As Exception
                        Try
                            If Environment.UserInteractive Then MsgBox("Error getting fieldname with data = " & Data & "." & vbCrLf & ex3.Message)
                        Catch ex4 As Exception
                            If Environment.UserInteractive Then MsgBox("Error reading either the field or the data." & vbCrLf & ex4.Message)
                        End Try
                    End Try
                End Try
            End Try
        Catch ex As Exception
            ' Errors whose text contains "does not allow" are swallowed without a message. All
            ' others name the step held in ErrorLocation.
            If Not IsInStr(ex.Message, "does not allow") Then
                If Environment.UserInteractive Then MsgBox("Error setting field value while " & ErrorLocation & "." & vbCrLf & ex.Message)
            End If
        End Try
    End Sub

End Module
