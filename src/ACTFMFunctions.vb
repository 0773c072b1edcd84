Partial Public Module ACTFMFunctions

#Region "Private functions/variables"
  ''' <summary>
  ''' Only digits and ASCII letters are kept, plus '^'. Every caret after the first inside the
  ''' brackets is literal, so "a-b^c 1" becomes "ab^c1". Accented letters are removed.
  ''' </summary>
  Private TextRegex As New System.Text.RegularExpressions.Regex("[^\d^A-Z^a-z]")

#End Region

#Region "Common classes, variables, enumerations, etc... used throughout the scripts"
  'These variables (in most cases) are for commonality between UI segments, though
	'some UI segments may or may not use them.
  Private ConnStringDB As String = ""
  Private ConnString As String = ""

  ''' <summary>
  ''' An Act.Framework application object.
  ''' </summary>
  ''' <remarks></remarks>
  Friend WithEvents ACTFM As New Act.Framework.ActFramework

  ''' <summary>
  ''' All fields in the database including supplemental fields.
  ''' </summary>
  ''' <remarks></remarks>
  Public AllFields(0) As ACTField

  ''' <summary>
  ''' All fields from the database that have thus far been requested.
  ''' </summary>
  ''' <remarks></remarks>
  Private AllCachedFields As New System.Collections.ArrayList

  Private ErrorCount As Integer


  '''<summary>
  ''' This enumeration is a list of actions that can be based on user access.
  '''</summary>
  Public Enum UserAction
    ''' <summary>
    ''' Members take implicit values 0 to 4 in the order of the root UserAction (UserAction.vb), so
    ''' either enum's value names the same action in CanUserDoThis.
    ''' </summary>
    DeleteRecords
    ExportToExcel
    RemoteAdmin
    HandheldSync
    AccountingLink
  End Enum



#End Region


#Region "Field specific code"

  ''' <summary>
  ''' Reverse a string given as a String
  ''' </summary>
  ''' <param name="Input">The string to reverse</param>
  ''' <returns>String: The input string in reversed order</returns>
  ''' <remarks></remarks>
  Private Function strrev(ByVal Input As String) As String
    Dim Reversed As String = ""
    Dim i As Integer

    For i = 0 To Input.Length - 1
      ' Mid is 1-based, so i = 0 takes the last character: "abc" gives "c", then "b", then "a". An
      ' empty string returns "".
      Reversed += Mid(Input, Input.Length - i, 1)
    Next

    strrev = Reversed
  End Function

  ''' <summary>
  ''' Converts the object given into an array. Single elements of an object are converted into 1 element arrays.
  ''' </summary>
  ''' <param name="Something">The variable to pass in.</param>
  ''' <returns>Object() Array: uses the object type for it's variable type and can contain more than one element.</returns>
  ''' <remarks></remarks>
  Private Function GetObjectAsArray(ByVal Something As Object) As Object()
    Dim i As Integer
    ' A String is not an Array and becomes one element. Nothing also becomes a one-element array
    ' holding Nothing. Array elements are copied into a new Object array, and Length and the index
    ' are late-bound.
    If TypeOf Something Is Array Then
      Dim Result(Something.Length - 1) As Object
      For i = 0 To Something.length - 1
        Result(i) = Something(i)
      Next
      Return Result
    Else
      Dim Result(0) As Object
      Result(0) = Something
      Return Result
    End If
  End Function

  ''' <summary>
  ''' Removes everything from the given string that the text pattern does not allow (letters and digits).
  ''' </summary>
  ''' <param name="Input">The string to clean.</param>
  ''' <returns>String: The input string with the other characters removed</returns>
  ''' <remarks></remarks>
  Public Function JustText(ByVal Input As String) As String
    ' Regex.Replace throws on Nothing, so Nothing is turned into "" and "" is returned.
    If Input Is Nothing Then Input = ""

    Input = TextRegex.Replace(Input, "")

    Return Input
  End Function

  '''<summary>
  ''' Based on user access, determine if the user can perform a given action.
  '''</summary>
  '''<param name="User">The user.</param>
  '''<param name="TheAction">The action the user is attempting to perform.</param>
  '''<returns>A boolean indicating whether or not the user can perform the given action.</returns>
  Public Function CanUserDoThis(ByVal User As Act.Framework.Users.User, ByVal TheAction As UserAction) As Boolean
    Dim Can_Delete_Records As Boolean
    Dim Can_Export_to_Excel As Boolean
    Dim Use_Handheld_Sync As Boolean
    Dim Use_Remote_Admin As Boolean

    ' Every flag is read before the action is chosen. An exception from any one of these lookups
    ' therefore denies all actions, not just the one asked for. When the Catch runs, or the action
    ' matches no Case, the function ends without Return and yields False.
    Try
      Can_Delete_Records = User.Role.CanI(Act.Framework.Features.FeatureManager.Contact_DeleteOthersContacts)
      Use_Handheld_Sync = User.SyncHandhelds
      Dim Use_Accounting_Link As Boolean = User.UseAccountingLink
      Can_Export_to_Excel = User.Role.CanI(Act.Framework.Features.FeatureManager.DataExchange_ExportToExcel_ListViewsOnly)
      Use_Remote_Admin = False

      Select Case TheAction
        Case UserAction.DeleteRecords
          Return Can_Delete_Records
        Case UserAction.ExportToExcel
          Return Can_Export_to_Excel
        Case UserAction.HandheldSync
          Return Use_Handheld_Sync
        Case UserAction.AccountingLink
          Return Use_Accounting_Link
        Case UserAction.RemoteAdmin
          Return Use_Remote_Admin
      End Select
    Catch ex As Exception
      ' probably means the features aren't yet present in the framework
    End Try
  End Function


#End Region

#Region "Record specific code"

  ''' <summary>
  ''' Gets the items of the picklist with the given name.
  ''' </summary>
  ''' <param name="PicklistName">The name of the picklist.</param>
  ''' <returns>ArrayList: The picklist items, empty if the picklist was not found</returns>
  Public Function GetPicklistItems(ByVal PicklistName As String) As System.Collections.ArrayList
    Dim Item As Act.Framework.PickLists.PickListItem
    Dim ThePickList As Act.Framework.PickLists.PickList = ACTFM.PickLists.GetPickList(PicklistName)
    Dim Items As New System.Collections.ArrayList

    ' When GetPickList returns Nothing the result is an empty list, never Nothing, so callers can
    ' loop over it without a check.
    If ThePickList IsNot Nothing Then
      For Each Item In ThePickList.Items
        Items.Add(Item)
      Next
    End If

    Return Items
  End Function

  ''' <summary>
  ''' Links a contact to a company.
  ''' </summary>
  Public Sub ACTLinkCompany(ByVal Contact As Act.Framework.Contacts.Contact, ByVal Company As Act.Framework.Companies.Company)
    ' Contact and company are saved separately, contact first. An exception after the contact's
    ' Update leaves it linked while the company's static contacts are unchanged.
    ACTFM.Contacts.SetCompanyLink(Contact, Company)
    Contact.Update()
    Company.AppendStaticContacts(ACTFM.Contacts.GetContactAsContactList(Contact))
    Company.Update()
  End Sub

  ''' <summary>
  ''' Builds a DataTable from a contact, group or company list with one column per field descriptor given.
  ''' </summary>
  Public Function ACTGetDataTableFromList(ByVal List As Object, ByVal ReturnColumns As Object()) As System.Data.DataTable
    Dim Column As System.Data.DataColumn
    Dim Row As System.Data.DataRow
    Dim ReturnTable As New System.Data.DataTable
    Dim Field As Object = Nothing
    Dim Item As Object = Nothing

    ' Columns are keyed by DisplayName, so two descriptors with the same display name make
    ' Columns.Add throw. The columns are added even when List is Nothing, which returns a table
    ' with columns and no rows.
    For Each Field In ReturnColumns
      Column = ReturnTable.Columns.Add(Field.DisplayName.ToString())
      Column.Caption = Field.DisplayName.ToString()
    Next

    If List IsNot Nothing Then
      For Each Item In List
        Row = ReturnTable.NewRow()
        For Each Field In ReturnColumns
          Row(Field.DisplayName.ToString()) = Field.GetValue(Item)
        Next
        ReturnTable.Rows.Add(Row)
      Next
    End If

    Return ReturnTable
  End Function

  ''' <summary>
  ''' Creates a company in the database from the given company data.
  ''' </summary>
  Public Function ACTCreateCompany(ByVal Company As ACTCompany) As Act.Framework.Companies.Company
    Dim i As Integer
    Dim NewCompany As Act.Framework.Companies.Company = ACTFM.Companies.CreateCompany()

    NewCompany.Name = Company.Name
    SetData(NewCompany, "Address 1", Company.Address1, False)
    SetData(NewCompany, "Address 2", Company.Address2, False)
    SetData(NewCompany, "Address 3", Company.Address3, False)
    SetData(NewCompany, "City", Company.City, False)
    SetData(NewCompany, "State", Company.State, False)
    SetData(NewCompany, "Zip", Company.Zip, False)
    SetData(NewCompany, "Country", Company.Country, False)
    SetData(NewCompany, "Phone", Company.Phone, False)
    SetData(NewCompany, "Fax_Phone", Company.Fax, False)
    SetData(NewCompany, "Website", Company.Website, False)

    ' Fields and Values are read as parallel lists, indexed together up to FieldCount(). These run
    ' after the standard fields, so a custom entry naming one of them wins. SetData is not wrapped
    ' here, so an exception leaves the function before Update is called.
    If Company.Fields IsNot Nothing Then
      For i = 0 To Company.FieldCount() - 1
        SetData(NewCompany, Company.Fields(i), Company.Values(i), False)
      Next
    End If

    NewCompany.Update()
    Return NewCompany
  End Function

  ''' <summary>
  ''' Creates a contact in the database from the given contact data.
  ''' </summary>
  Public Function ACTCreateContact(ByVal ThisContact As ACTContact) As Act.Framework.Contacts.Contact
    Dim i As Integer
    Dim MyContact As Act.Framework.Contacts.Contact = ACTFM.Contacts.CreateContact()

    ' VB treats Nothing as equal to "", so a missing FullName also falls back to the parts. Trim
    ' drops the joining space when one part is empty: "Ann" and "" give "Ann".
    If ThisContact.FullName = "" Then
      MyContact.FullName = Trim(ThisContact.FirstName & " " & ThisContact.LastName)
    Else
      MyContact.FullName = ThisContact.FullName
    End If

    ' Each field is set in its own Try so that one failing field does not stop the rest. The
    ' failure is dropped and the contact is still saved without that value.
    Try
      MyContact.Company = ThisContact.Company
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "Address 1", ThisContact.Address1, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "Address 2", ThisContact.Address2, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "Address 3", ThisContact.Address3, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "City", ThisContact.City, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "State", ThisContact.State, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "Zip", ThisContact.Zip, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "ID/Status", ThisContact.IDStatus, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "Phone", ThisContact.Phone, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "Mobile", ThisContact.Mobile, False)
    Catch ex As Exception
    End Try
    Try
      SetData(MyContact, "E-mail", ThisContact.Email, False)
    Catch ex As Exception
    End Try

    If ThisContact.Fields IsNot Nothing Then
      For i = 0 To ThisContact.FieldCount() - 1
        Debug.WriteLine("SetData(MyContact, " & ThisContact.Fields(i) & ", " & ThisContact.Values(i) & ")")
        Try
          ' Field names "Contact" and "FullName", in any case, go to FullName instead of SetData.
          ' This loop runs after the standard fields, so a value here overrides the name built
          ' above and any standard field of the same name.
          If ThisContact.Fields(i).ToUpper() = "CONTACT" Or ThisContact.Fields(i).ToUpper() = "FULLNAME" Then
            MyContact.FullName = ThisContact.Values(i)
          Else
            SetData(MyContact, ThisContact.Fields(i), ThisContact.Values(i), False)
          End If
        Catch ex As Exception
        End Try
      Next
    End If

    ThisContact = Nothing
    MyContact.Update()
    Return MyContact
  End Function

  ''' <summary>
  ''' Creates a group in the database from the given group data.
  ''' </summary>
  Public Function ACTCreateGroup(ByVal Group As ACTGroup) As Act.Framework.Groups.Group
    Dim i As Integer
    Dim NewGroup As Act.Framework.Groups.Group = ACTFM.Groups.CreateGroup()

    NewGroup.Name = Group.Name

    If Group.Fields IsNot Nothing Then
      For i = 0 To Group.FieldCount() - 1
        SetData(NewGroup, Group.Fields(i), Group.Values(i), False)
      Next
    End If

    NewGroup.Update()
    Return NewGroup
  End Function

  ''' <summary>
  ''' Creates a note for a contact, optionally with an attachment.
  ''' </summary>
  Public Function ACTCreateNote(ByVal Contact As Act.Framework.Contacts.Contact, ByVal NoteDateTime As DateTime, ByVal NoteText As String, Optional ByVal AttachmentFilePath As String = "", Optional ByVal AttachmentFileDisplayName As String = "", Optional ByVal PrivateNote As Boolean = False) As Boolean
    ' Any error, from creating the attachment through Update, jumps to ErrorHandler and returns
    ' False. Nothing is rethrown.
    On Error GoTo ErrorHandler
    Dim MyNote As Act.Framework.Notes.Note

    ' An attachment is made only when both the path and the display name are given. Either one
    ' alone produces a plain note and the other value is ignored.
    If AttachmentFilePath <> "" And AttachmentFileDisplayName <> "" Then
      Dim MyAttachment As Act.Framework.SupplementalFiles.Attachment = ACTFM.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.Note, AttachmentFilePath, AttachmentFileDisplayName, False)
      Dim MyNoteType As New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.Normal)
      MyNote = ACTFM.Notes.CreateNote(MyNoteType, NoteText, NoteDateTime, PrivateNote, ACTFM.Contacts.GetContactAsContactList(Contact), MyAttachment)
    Else
      Dim MyNoteType As New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.Normal)
      MyNote = ACTFM.Notes.CreateNote(MyNoteType, NoteText, NoteDateTime, PrivateNote, Contact)
    End If

    MyNote.Update()
    MyNote = Nothing
    ACTCreateNote = True
    Exit Function
ErrorHandler:
    ACTCreateNote = False
  End Function

  ''' <summary>
  ''' Creates a note for a list of contacts with the given record manager.
  ''' </summary>
  Public Function ACTCreateNote(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal NoteDateTime As DateTime, ByVal NoteText As String, ByVal RecordManagerID As Guid) As Boolean
    On Error GoTo ErrorHandler
    Dim MyNoteType As New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.Normal)
    Dim MyNote As Act.Framework.Notes.Note = ACTFM.Notes.CreateNote(MyNoteType, NoteText, NoteDateTime, False, Contacts)

    MyNote.CreateUserID = RecordManagerID
    MyNote.ManageUserID = RecordManagerID
    MyNote.Update()
    MyNote = Nothing
    ACTCreateNote = True
    Exit Function
ErrorHandler:
    ACTCreateNote = False
  End Function

  ''' <summary>
  ''' Creates a note for lists of contacts, groups and companies with the given record manager.
  ''' </summary>
  Public Function ACTCreateNote(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal Groups As Act.Framework.Groups.GroupList, ByVal Companies As Act.Framework.Companies.CompanyList, ByVal NoteDateTime As DateTime, ByVal NoteText As String, ByVal RecordManagerID As Guid) As Boolean
    On Error GoTo ErrorHandler
    Dim MyNoteType As New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.Normal)
    Dim MyNote As Act.Framework.Notes.Note = ACTFM.Notes.CreateNote(MyNoteType, NoteText, NoteDateTime, False, Contacts)

    MyNote.CreateUserID = RecordManagerID
    MyNote.ManageUserID = RecordManagerID
    ' Companies and Groups are assigned as passed, even when Nothing or empty. The history
    ' overloads only assign non-empty lists.
    MyNote.CompanyList = Companies
    MyNote.GroupList = Groups
    MyNote.Update()
    MyNote = Nothing
    ACTCreateNote = True
    Exit Function
ErrorHandler:
    ACTCreateNote = False
  End Function

  ''' <summary>
  ''' Creates a note for an opportunity, optionally with an attachment.
  ''' </summary>
  Public Function ACTCreateNote(ByVal Opportunity As Act.Framework.Opportunities.Opportunity, ByVal NoteDateTime As DateTime, ByVal NoteText As String, Optional ByVal AttachmentFilePath As String = "", Optional ByVal AttachmentFileDisplayName As String = "", Optional ByVal PrivateNote As Boolean = False) As Boolean
    On Error GoTo ErrorHandler
    Dim MyNote As Act.Framework.Notes.Note
    Dim MyAttachment As Act.Framework.SupplementalFiles.Attachment
    Dim AttachNoteType, PlainNoteType As Act.Framework.Notes.NoteType

    If AttachmentFilePath <> "" And AttachmentFileDisplayName <> "" Then
      MyAttachment = ACTFM.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.Note, AttachmentFilePath, AttachmentFileDisplayName, False)
      AttachNoteType = New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.Normal)
      ' The note is created with the opportunity's contacts. It is then linked to the opportunity
      ' and its contact list is set to Nothing before saving.
      MyNote = ACTFM.Notes.CreateNote(AttachNoteType, NoteText, NoteDateTime, PrivateNote, Opportunity.GetContacts(Nothing), MyAttachment)
      MyNote.OpportunityList = ACTFM.Opportunities.GetOpportunityAsOpportunityList(Opportunity)
      MyNote.ContactList = Nothing
    Else
      PlainNoteType = New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.Normal)
      MyNote = ACTFM.Notes.CreateNote(PlainNoteType, NoteText, NoteDateTime, PrivateNote, Opportunity.GetContacts(Nothing))
      MyNote.OpportunityList = ACTFM.Opportunities.GetOpportunityAsOpportunityList(Opportunity)
      MyNote.ContactList = Nothing
    End If

    MyNote.Update()
    MyNote = Nothing
    ACTCreateNote = True
    Exit Function
ErrorHandler:
    ACTCreateNote = False
  End Function

  ''' <summary>
  ''' Creates a history record for a contact.
  ''' </summary>
  Public Function ACTCreateHistory(ByVal Contact As Act.Framework.Contacts.Contact, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime, ByVal Details As String) As Boolean
    On Error GoTo ErrorHandler
    Dim MyHistory As Act.Framework.Histories.History = ACTFM.Histories.CreateHistory(Contact, Guid.Empty, HistoryType, False, StartDateTime, EndDateTime, Regarding, Details)

    MyHistory.Update()
    MyHistory = Nothing
    ACTCreateHistory = True
    Exit Function
ErrorHandler:
    ACTCreateHistory = False
  End Function

  ''' <summary>
  ''' Creates a history record for a list of contacts, optionally also for companies and groups.
  ''' </summary>
  Public Function ACTCreateHistory(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime, ByVal Details As String, Optional ByVal ComList As Act.Framework.Companies.CompanyList = Nothing, Optional ByVal GList As Act.Framework.Groups.GroupList = Nothing) As Boolean
    Try
      Dim MyHistory As Act.Framework.Histories.History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, False, StartDateTime, EndDateTime, Regarding, Details, Nothing)
      ' A Nothing or empty list is not assigned, so the history keeps the lists it was created
      ' with.
      If ComList IsNot Nothing AndAlso ComList.Count > 0 Then
        MyHistory.CompanyList = ComList
      End If
      If GList IsNot Nothing AndAlso GList.Count > 0 Then
        MyHistory.GroupList = GList
      End If
      MyHistory.Update()
      MyHistory = Nothing
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Creates a history record for a list of contacts and returns its ID, or an empty ID on failure.
  ''' </summary>
  Public Function ACTCreateHistoryReturnID(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime, ByVal Details As String, Optional ByVal ComList As Act.Framework.Companies.CompanyList = Nothing, Optional ByVal GList As Act.Framework.Groups.GroupList = Nothing) As Guid
    Dim MyHistory As Act.Framework.Histories.History

    Try
      MyHistory = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, False, StartDateTime, EndDateTime, Regarding, Details, Nothing)
      If ComList IsNot Nothing AndAlso ComList.Count > 0 Then
        MyHistory.CompanyList = ComList
      End If
      If GList IsNot Nothing AndAlso GList.Count > 0 Then
        MyHistory.GroupList = GList
      End If
      MyHistory.Update()
      Return MyHistory.ID
    Catch ex As Exception
      ' Callers detect failure by comparing the result with Guid.Empty.
      Return Guid.Empty
    End Try
  End Function

  ''' <summary>
  ''' Creates a history record for a list of contacts with the given record manager.
  ''' </summary>
  Public Function ACTCreateHistory(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime, ByVal Details As String, ByVal RecordManagerID As Guid) As Boolean
    Try
      Dim MyHistory As Act.Framework.Histories.History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, False, StartDateTime, EndDateTime, Regarding, Details, Nothing)
      ' Only the manager is set here. The note overloads that take a record manager also set
      ' CreateUserID.
      MyHistory.ManageUserID = RecordManagerID
      MyHistory.Update()
      MyHistory = Nothing
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Creates a history record for a list of contacts with the given record manager and privacy.
  ''' </summary>
  Public Function ACTCreateHistory(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime, ByVal Details As String, ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean) As Boolean
    Try
      Dim MyHistory As Act.Framework.Histories.History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, False, StartDateTime, EndDateTime, Regarding, Details, Nothing)
      MyHistory.ManageUserID = RecordManagerID
      MyHistory.IsPrivate = IsPrivate
      MyHistory.Update()
      MyHistory = Nothing
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

#End Region

End Module
