' Imports Act.Framework: maps .NET types and runtime values to FieldType, converts raw input into
' the form an Act field type expects, assigns a record manager by user name, and reads a field
' value from an Act object. GetDataAsTypeForField runs in two stages: it first screens empty input
' by field type, then converts by ACTFieldType. GetData builds an ACTField, passes it through
' CheckField and GetField, reads the value via ACTGetDBFieldObject, and can format the result as
' text. SetRecordManager and GetData both branch on the upper-cased runtime class name of the
' object passed in. SetRecordManager searches the shared ACTFM.Users.Users list.
Imports Act.Framework
Imports Act.Shared
Imports SD = System.Data
Partial Public Module ACTFMFunctions
#Region " GetFieldTypeForType(TheType) - Function to determine a field type for a given System.Type "

    '''<summary>
    ''' Determine a field type for a given System.Type
    '''</summary>
    Public Function GetFieldTypeForType(ByVal TheType As System.Type) As FieldType
        ' Type.Name has no namespace, so System.Int32 arrives as "Int32". A VB Date is a
        ' System.DateTime, so date types reach the DateTime case. Names not listed here, such as
        ' "Single" or "Byte", fall back to Character.
        Select Case TheType.Name
            Case "System.String", "String"
                Return FieldType.Character
            Case "System.Integer", "Integer", "System.Int16", "System.Int32", "System.Int64", "Int16", "Int32", "Int64"
                Return FieldType.Number
            Case "System.Double", "Double", "System.Decimal", "Decimal"
                Return FieldType.Decimal
            Case "System.Date", "Date"
                Return FieldType.Date
            Case "System.DateTime", "DateTime"
                Return FieldType.DateTime
            Case "System.Boolean", "Boolean"
                Return FieldType.YesNo
            Case Else
                Return FieldType.Character
        End Select
    End Function

#End Region
#Region " GetFieldTypeForData(Data) - Function to determine a field type for a given object "

    '''<summary>
    ''' Determine a field type for a given object
    '''</summary>
    Public Function GetFieldTypeForData(ByVal Data As Object) As FieldType
        ' TypeOf tests the exact boxed type, so a Long, Decimal or Single value falls through to
        ' Character, and Nothing does too. In VB, Date and DateTime are the same type, so any date
        ' value returns FieldType.Date at the Date test.
        If TypeOf Data Is String Then
            Return FieldType.Character
        ElseIf TypeOf Data Is Integer Then
            Return FieldType.Number
        ElseIf TypeOf Data Is Double Then
            Return FieldType.Decimal
        ElseIf TypeOf Data Is Date Then
            Return FieldType.Date
        ElseIf TypeOf Data Is DateTime Then
            Return FieldType.DateTime
        ElseIf TypeOf Data Is Boolean Then
            Return FieldType.YesNo
        Else
            Return FieldType.Character
        End If
    End Function

#End Region
#Region " GetDataAsTypeForField(Field, Data) - Function to get data in the right format for a field "

    '''<summary>
    ''' Gets data in the right format for a field
    '''</summary>
    Public Function GetDataAsTypeForField(ByVal Field As Object, ByVal Data As Object) As Object
        ' Serves as a conversion probe: assigning Data to it throws when Data cannot become a
        ' Date.
        Dim dteTest As Date
        ' This outer Try turns any conversion failure below into Nothing. For example, CInt("abc")
        ' on a Number field returns Nothing instead of throwing.
        Try
            ' This inner Try swallows errors from screening alone, so conversion still runs when
            ' screening fails.
            Try
                ' Field is late bound, so ACTFieldType is resolved at run time. For types other
                ' than YesNo, DateTime, AnnualEvent and Time, empty input (Nothing, DBNull or "")
                ' returns Nothing. DateTime, AnnualEvent and Time need a value convertible to Date,
                ' else Nothing. YesNo turns empty input into False.
                If (Field.ACTFieldType <> Database.FieldDataType.YesNo And Field.ACTFieldType <> Database.FieldDataType.DateTime And Field.ACTFieldType <> Database.FieldDataType.AnnualEvent And Field.ACTFieldType <> Database.FieldDataType.Time) Then
                    If Data Is Nothing Then Return Nothing
                    If TypeOf (Data) Is DBNull Then Return Nothing
                    If (TypeOf (Data) Is String And Data = "") Then Return Nothing
                    If (TypeOf (Data) Is String And Data = String.Empty) Then Return Nothing
                ElseIf (Field.ACTFieldType = Database.FieldDataType.DateTime Or Field.ACTFieldType = Database.FieldDataType.AnnualEvent Or Field.ACTFieldType = Database.FieldDataType.Time) Then
                    Try
                        ' Nothing assigned to a Date becomes the default date and does not throw,
                        ' so only non-empty unconvertible values return Nothing here.
                        dteTest = Data
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Else
                    If Data Is Nothing Then Return False
                    If TypeOf (Data) Is DBNull Then Return False
                    If (TypeOf (Data) Is String And Data = "") Then Return False
                    If (TypeOf (Data) Is String And Data = String.Empty) Then Return False
                End If
            Catch ex As Exception
            End Try
            'Use the ACTFieldType of the field to determine how we should
            'format the data.
            Select Case Field.ACTFieldType
                Case Database.FieldDataType.AnnualEvent
                    Try
                        dteTest = Data
                        ' And binds tighter than Or, so this reads as "1 Jan 1900" or "year after
                        ' 2200". The time of day is not tested, so 1/1/1900 3:00 PM also returns
                        ' Nothing. 1/1/1900 is the date GetData substitutes for empty date fields,
                        ' so those values go back to Nothing here.
                        If dteTest.Day = 1 And dteTest.Month = 1 And dteTest.Year = 1900 Or dteTest.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(Data)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case Database.FieldDataType.Character
                    ' Character and the other text types use CStr, so a Boolean becomes "True" or
                    ' "False" and a number uses current-culture formatting.
                    Return CStr(Data)
                Case Database.FieldDataType.Currency
                    ' Currency and Decimal both use CDec. Text that is not numeric throws, and the
                    ' outer Try returns Nothing.
                    Return CDec(Data)
                Case Database.FieldDataType.Date
                    Try
                        dteTest = Data
                        If dteTest.Day = 1 And dteTest.Month = 1 And dteTest.Year = 1900 Or dteTest.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(Data)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case Database.FieldDataType.DateTime
                    Try
                        dteTest = Data
                        If dteTest.Day = 1 And dteTest.Month = 1 And dteTest.Year = 1900 Or dteTest.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(Data)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case Database.FieldDataType.Decimal
                    Return CDec(Data)
                Case Database.FieldDataType.Email
                    Return CStr(Data)
                Case Database.FieldDataType.InitialCaps
                    Return CStr(Data)
                Case Database.FieldDataType.Lowercase
                    Return CStr(Data)
                Case Database.FieldDataType.Memo
                    Return CStr(Data)
                Case Database.FieldDataType.Number
                    ' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. A value
                    ' outside the Int32 range throws an overflow, which becomes Nothing.
                    Return CInt(Data)
                Case Database.FieldDataType.Phone
                    Return CStr(Data)
                Case Database.FieldDataType.Time
                    ' Time has no 1900 or year-2200 check, unlike Date, DateTime and AnnualEvent.
                    Return CDate(Data)
                Case Database.FieldDataType.Uppercase
                    Return CStr(Data)
                Case Database.FieldDataType.URL
                    Return CStr(Data)
                Case Database.FieldDataType.YesNo
                    ' Comparison is case-insensitive through UCase, so a Boolean True prints
                    ' "True" and matches "TRUE". Text not listed, such as "maybe" or " ", falls to
                    ' Case Else and counts as True. Empty input never reaches this point, because
                    ' screening returned False already.
                    Select Case UCase(Data.ToString)
                        Case "YES"
                            Return True
                        Case "TRUE"
                            Return True
                        Case "1"
                            Return True
                        Case "CHECKED"
                            Return True
                        Case "NO"
                            Return False
                        Case "FALSE"
                            Return False
                        Case "0"
                            Return False
                        Case "UNCHECKED"
                            Return False
                        Case ""
                            Return False
                        Case Else
                            Return True
                    End Select
                Case Else
                    ' Any field type not named above is passed through as a string.
                    Return CStr(Data)
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region
#Region "Function SetRecordManager(ByVal ACTObject as object,Byval Username as string)"
    ''' <summary>
    ''' Looks up a user by display name or logon and makes that user the record's manager. Contact,
    ''' Company and Group call SetRecordManager(User), while Note and History store the user's ID in
    ''' ManageUserID. If no user matches, or the object is of another type, nothing changes.
    ''' </summary>
    Public Sub SetRecordManager(ByRef ACTObject As Object, ByVal Username As String)

        ' Only the simple class name is used, so an object matches a case only when its runtime
        ' class is named exactly Contact, Company, Group, Note or History.
        Dim ObjectType As String = UCase(ACTObject.GetType().Name)

        Select Case ObjectType

            Case "CONTACT"

                Dim TheContact As Act.Framework.Contacts.Contact
                Dim TheUser As Act.Framework.Users.User

                ' An implicit late-bound cast; an object of an incompatible type would throw here.
                TheContact = ACTObject

                For Each TheUser In ACTFM.Users.Users
                    ' Both checks ignore case, and they run per user in list order. The first user
                    ' whose display name or logon matches wins, even if a later user has that
                    ' exact display name.
                    If UCase(TheUser.DisplayName.ToString) = UCase(Username) Then
                        TheContact.SetRecordManager(TheUser)
                        Exit For
                    ElseIf UCase(TheUser.UserLogOn) = UCase(Username) Then
                        TheContact.SetRecordManager(TheUser)
                        Exit For
                    End If
                Next

            Case "COMPANY"

                Dim TheCompany As Act.Framework.Companies.Company
                Dim TheUser As Act.Framework.Users.User

                TheCompany = ACTObject

                For Each TheUser In ACTFM.Users.Users
                    If UCase(TheUser.DisplayName.ToString) = UCase(Username) Then
                        TheCompany.SetRecordManager(TheUser)
                        Exit For
                    ElseIf UCase(TheUser.UserLogOn) = UCase(Username) Then
                        TheCompany.SetRecordManager(TheUser)
                        Exit For
                    End If
                Next

            Case "GROUP"

                Dim TheGroup As Act.Framework.Groups.Group
                Dim TheUser As Act.Framework.Users.User

                TheGroup = ACTObject

                For Each TheUser In ACTFM.Users.Users
                    If UCase(TheUser.DisplayName.ToString) = UCase(Username) Then
                        TheGroup.SetRecordManager(TheUser)
                        Exit For
                    ElseIf UCase(TheUser.UserLogOn) = UCase(Username) Then
                        TheGroup.SetRecordManager(TheUser)
                        Exit For
                    End If
                Next

            Case "NOTE"

                Dim TheNote As Act.Framework.Notes.Note
                Dim TheUser As Act.Framework.Users.User

                TheNote = ACTObject

                For Each TheUser In ACTFM.Users.Users
                    If UCase(TheUser.DisplayName.ToString) = UCase(Username) Then
                        ' Notes and histories take the user's ID instead of a User object.
                        TheNote.ManageUserID = TheUser.ID
                        Exit For
                    ElseIf UCase(TheUser.UserLogOn) = UCase(Username) Then
                        TheNote.ManageUserID = TheUser.ID
                        Exit For
                    End If
                Next

            Case "HISTORY"

                Dim TheHistory As Act.Framework.Histories.History
                Dim TheUser As Act.Framework.Users.User

                TheHistory = ACTObject

                For Each TheUser In ACTFM.Users.Users
                    If UCase(TheUser.DisplayName.ToString) = UCase(Username) Then
                        TheHistory.ManageUserID = TheUser.ID
                        Exit For
                    ElseIf UCase(TheUser.UserLogOn) = UCase(Username) Then
                        TheHistory.ManageUserID = TheUser.ID
                        Exit For
                    End If
                Next

        End Select
    End Sub
#End Region
#Region " GetData(ACTObject, FieldName) - Gets data from an object given an object type and a fieldName "

    '''<summary>
    ''' Gets data from an object given an object type and a fieldName
    '''</summary>
    '''<param name="ACTObject">Object to get data from</param>
    '''<param name="FieldName">Name of the field to get from the object</param>
    '''<param name="Silent">Send error messages to a message box or not</param>
    Public Function GetData(ByVal ACTObject As Object, ByVal FieldName As String, Optional ByVal Silent As Boolean = False, Optional ByVal SkipID As Boolean = False, Optional ByVal ReturnString As Boolean = True) As Object
        Dim ThisField As ACTField
        Dim StartTime As DateTime
        Dim StrAction As String

        StartTime = Now
        StrAction = "Getting the Start DateTime"

        ' Any error jumps to MsgError. StrAction records the current step so the message can
        ' report where the failure happened.
        On Error GoTo MsgError

        'Get the type of object
        StrAction = "Getting the ObjectType"
        Dim ObjectType As String = UCase(ACTObject.GetType().Name)

        'Populate ThisField
        StrAction = "Creating the ACTField"
        ' The ACTField is built before the ID check, so a failure here reaches the handler even
        ' when only the ID was requested.
        ThisField = New ACTField(FieldName, ACTObject)

        If Not SkipID Then
            StrAction = "Checking if we want the ID"
            ' "ID" matches in any case. Activities expose ActivityID, the other seven types expose
            ' ID. An object of any other type falls through to the normal field lookup.
            If UCase(FieldName) = "ID" Then
                Select Case ObjectType
                    Case "CONTACT"
                        Return ACTObject.ID.ToString
                    Case "COMPANY"
                        Return ACTObject.ID.ToString
                    Case "GROUP"
                        Return ACTObject.ID.ToString
                    Case "ACTIVITY"
                        Return ACTObject.ActivityID.ToString
                    Case "NOTE"
                        Return ACTObject.ID.ToString
                    Case "HISTORY"
                        Return ACTObject.ID.ToString
                    Case "OPPORTUNITY"
                        Return ACTObject.ID.ToString
                    Case "PRODUCT"
                        Return ACTObject.ID.ToString
                End Select
            End If
        End If

        Dim val

        StrAction = "Running CheckField"
        ' A field that fails CheckField returns Nothing and is never read.
        If CheckField(ThisField) Then
            StrAction = "Trying to get the field"
            ' GetField replaces the ACTField, and its DisplayName and RequestedObjectType drive
            ' the lookup below.
            ThisField = GetField(ThisField)
            StrAction = "Setting val to MyField.Field.GetValue(ACTObject)"
            val = ACTGetDBFieldObject(ThisField.DisplayName, ThisField.RequestedObjectType, False, False).GetValue(ACTObject)

            StrAction = "Checking if it's a date and we need to do special stuff"
            ' A field whose name contains "DATE" and whose value prints as empty gets the 1/1/1900
            ' date. For example, an empty "Birth Date" becomes that date, and
            ' GetDataAsTypeForField maps it back to Nothing.
            If Not val Is Nothing AndAlso (InStr(UCase(FieldName), "DATE") > 0 And val.ToString = "") Then
                val = CDate("1/1/1900 12:00:00 AM")

            End If

            StrAction = "returning our value"

            If ReturnString Then
                If Not val Is Nothing Then

                    Select Case CType(ThisField.Field.ACTFieldType, Database.FieldDataType)
                        Case Database.FieldDataType.Date, Database.FieldDataType.Time, Database.FieldDataType.DateTime, Database.FieldDataType.AnnualEvent
                            ' For date and time field types, the exact text "12:00:00 AM" comes
                            ' back as an empty string. The check compares culture-formatted text,
                            ' not the Date value.
                            If val.ToString = "12:00:00 AM" Then
                                Return ""
                            Else
                                Return val.ToString
                            End If
                        Case Else
                            Return val.ToString
                    End Select
                Else
                    Return ""
                End If
            Else
                ' With ReturnString False, the raw value comes back, possibly Nothing or the 1900
                ' date.
                Return val
            End If
        Else
            Return Nothing
        End If
        ' Keeps normal flow from running into the error handler.
        Exit Function

MsgError:
        ' Either branch ends the function with Nothing, since an Object function that falls off
        ' its end returns Nothing. The difference is that a message box is shown first when Silent
        ' is False.
        If Not Silent Then
            MsgBox("GetData:  " & Err.Description & vbNewLine & "FieldName:  " & FieldName & vbNewLine & "Object Type:  " & ACTObject.GetType().ToString & vbNewLine & "Error occurred while " & StrAction)
        Else
            Return Nothing
        End If
    End Function

#End Region
End Module
