' Wrappers around the ACT! framework object ACTFM that create history records and scheduled
' activities for one or many contacts. A history is built by ACTFM.Histories.CreateHistory, which
' takes the contacts and any attachment; the caller's record manager, privacy and company or group
' lists are then set on it, and Update saves it. An attachment is made by
' ACTFM.SupplementalFileManager.CreateAttachment before the history or activity that carries it.
' An activity starts as an ActivityTemplate from ACTFM.Activities.CreateActivity, gets its
' contacts and fields, optionally gets an organizer found by scanning ACTFM.Users.Users, and is
' saved by Update. Failures become False, Nothing, Guid.Empty or an error string, and some
' overloads also show a message box.
Imports System.IO

Partial Public Module ACTFMFunctions

#Region "Create History with Contacts, Regarding, Details, and Attachment"

    ' This creates a history for multiple contacts instead of a singular like the 
    ' other histories.
    Public Function ACTCreateHistory(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, _
                                            ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
                                            ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean, ByVal CompanyList As ACT.Framework.Companies.CompanyList) As Boolean
        ' Any error in creation, in a setter or in Update jumps to LocalErr and returns False, so
        ' the caller gets no error detail; Return True sits above the label so the success path
        ' never reaches it.
        On Error GoTo LocalErr
        Dim Hist As ACT.Framework.Histories.History

        ' Create the history
        Hist = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, False, _
                                             StartDateTime, EndDateTime, Regarding, Details, Nothing)
        ' These setters change the history object in memory, and the Update call below saves them,
        ' so every property change must come before Update.
        Hist.ManageUserID = RecordManagerID
        Hist.IsPrivate = IsPrivate
        ' The list is assigned as given, even when it is Nothing, unlike the combined overload
        ' further down, which skips lists that are Nothing.
        Hist.CompanyList = CompanyList
        Hist.Update()

        Hist = Nothing
        Return True
LocalErr:
        Return False
    End Function

    ''' <summary>
    ''' This overload differs from the one above only in the type of its last parameter, so a call
    ''' that passes a literal Nothing there cannot pick between them and will not compile.
    ''' </summary>
    Public Function ACTCreateHistory(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, _
                                           ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
                                           ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean, ByVal GroupList As ACT.Framework.Groups.GroupList) As Boolean
        On Error GoTo LocalErr
        Dim Hist As ACT.Framework.Histories.History

        ' Create the history
        Hist = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, False, _
                                             StartDateTime, EndDateTime, Regarding, Details, Nothing)
        Hist.ManageUserID = RecordManagerID
        Hist.IsPrivate = IsPrivate
        Hist.GroupList = GroupList
        Hist.Update()

        Hist = Nothing
        Return True
LocalErr:
        Return False
    End Function

    ' This creates a history for multiple contacts instead of a singular like the 
    ' other histories.
    Public Function ACTCreateHistory(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal HistoryType As Act.Framework.Histories.HistoryType, ByVal Regarding As String, _
                                           ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
                                           ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean, ByVal GroupList As ACT.Framework.Groups.GroupList, ByVal CompanyList As ACT.Framework.Companies.CompanyList, _
                                           ByVal AttachmentPath As String, ByVal AttachmentExists As Boolean) As Boolean

        ' This overload combines groups, companies and an attachment, and returns False through
        ' the Catch on any failure. IsPrivate is passed into CreateHistory itself rather than
        ' being set afterwards.
        Dim Hist As ACT.Framework.Histories.History
        Dim Attachment As ACT.Framework.SupplementalFiles.Attachment
        Dim HistoryAttachmentPath As String
        Try
            ' Both variables are set before anything can throw, so the Length check in the Catch
            ' block never reads a Nothing path.
            Attachment = Nothing
            HistoryAttachmentPath = ""

            ' An empty AttachmentPath means no attachment, and the history is then created with a
            ' Nothing attachment. A Nothing AttachmentPath throws here, and the Catch returns
            ' False.
            If AttachmentPath.Length > 0 Then
                If AttachmentExists Then
                    ' When the file is flagged as existing, the file itself is attached under its
                    ' own file name.
                    Attachment = ACTFM.SupplementalFileManager.CreateAttachment(ACT.Framework.SupplementalFiles.AttachmentMate.History, AttachmentPath, JustTheFilename(AttachmentPath), False)
                Else
                    ' Otherwise a Windows shortcut to AttachmentPath is built through the
                    ' late-bound WScript.Shell COM object, and that shortcut is attached instead
                    ' of the file.
                    Dim WshShell As Object = CreateObject("WScript.Shell")
                    Dim oShellLink As Object = Nothing

                    ' Path.GetTempPath ends with a backslash, so the added "\" doubles it until
                    ' the next line removes it; String.Replace swaps every occurrence of the
                    ' extension text in the file name, not only the one at the end.
                    HistoryAttachmentPath = System.IO.Path.GetTempPath() & "\" & JustTheFilename(AttachmentPath).Replace(JustTheExtension(AttachmentPath), "lnk")
                    ' Collapsing "\\" also shortens a leading UNC prefix, so the next check puts
                    ' it back. Example: "\\srv\tmp\\plan.lnk" becomes "\srv\tmp\plan.lnk", and
                    ' then "\\srv\tmp\plan.lnk".
                    HistoryAttachmentPath = HistoryAttachmentPath.Replace("\\", "\")
                    If Mid(HistoryAttachmentPath, 1, 1) = "\" Then
                        HistoryAttachmentPath = "\" & HistoryAttachmentPath
                    End If

                    ' CreateShortcut only builds the link object; nothing is written to disk until
                    ' Save. ExpandEnvironmentStrings resolves %NAME% tokens in the target and the
                    ' working folder.
                    oShellLink = WshShell.CreateShortcut(HistoryAttachmentPath)
                    oShellLink.TargetPath = WshShell.ExpandEnvironmentStrings(AttachmentPath)
                    oShellLink.WorkingDirectory = WshShell.ExpandEnvironmentStrings(JustTheFolder(AttachmentPath))
                    oShellLink.WindowStyle = 4
                    oShellLink.Save()

                    ' The shortcut file must already exist on disk at this point, which the Save
                    ' call above ensures; its file name becomes the attachment's display name.
                    Attachment = ACTFM.SupplementalFileManager.CreateAttachment(ACT.Framework.SupplementalFiles.AttachmentMate.History, HistoryAttachmentPath, JustTheFilename(HistoryAttachmentPath), False)
                End If

            End If

            ' Create the history w/ attachment
            Hist = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, IsPrivate, StartDateTime, EndDateTime, Regarding, Details, Attachment)
            ' The attachment passed into CreateHistory is Nothing when AttachmentPath was empty.
            Hist.ManageUserID = RecordManagerID
            ' A list that is Nothing is skipped, which leaves whatever CreateHistory set for that
            ' property.
            If Not GroupList Is Nothing Then
                Hist.GroupList = GroupList
            End If
            If Not CompanyList Is Nothing Then
                Hist.CompanyList = CompanyList
            End If
            Hist.Update()

            Hist = Nothing
            Try
                ' The temporary shortcut is removed only after Update. The Length check skips the
                ' "" set at the top when no shortcut was made, and a failed delete is ignored, so
                ' a saved history still returns True.
                If HistoryAttachmentPath.Length > 3 AndAlso File.Exists(HistoryAttachmentPath) Then File.Delete(HistoryAttachmentPath)
            Catch ex As Exception
            End Try
            Return True
        Catch ex As Exception
            ' The temporary shortcut is not left behind when the history could not be saved.
            Try
                ' Because HistoryAttachmentPath started as "", this cleanup is a no-op when the
                ' failure came before a shortcut path was built.
                If HistoryAttachmentPath.Length > 3 AndAlso File.Exists(HistoryAttachmentPath) Then File.Delete(HistoryAttachmentPath)
            Catch ex2 As Exception
            End Try
            Return False
        End Try
    End Function


#End Region

#Region "Create History with Contact, Regarding, Details, and Attachment"

    ''' <summary>
    ''' Finds a single contact by field and value, then attaches File to a new history for that
    ''' contact. The return type is String, so Return True yields "True" through VB conversion, and
    ''' callers compare the result against "True"; any other result is a message.
    ''' </summary>
    Public Function ACTCreateAttachment(ByVal ContactSearchFieldName As String, ByVal ContactSearchValue As String, ByVal File As String, ByVal TimeStamp As Date, ByVal Regarding As String, ByVal Details As String, ByVal HistoryType As String) As String
        On Error GoTo LocalErr
        Dim Attachment As ACT.Framework.SupplementalFiles.Attachment


        Dim Contact As ACT.Framework.Contacts.Contact = ACTGetContact(ContactSearchFieldName, ContactSearchValue, Act.Framework.Lookups.OperatorEnum.Equal)
        If Contact Is Nothing Then
            Return "Could not find a contact with " & ContactSearchValue & " in the " & ContactSearchFieldName & " field."
        End If

        ' The history type is looked up from its name and is used exactly as returned.
        Dim AttachmentHistoryType As ACT.Framework.Histories.HistoryType = ACTFM.Histories.GetHistoryType(HistoryType)

        Dim AttachmentHistory As ACT.Framework.Histories.History

        ' Regarding also serves as the attachment's display name. The attachment has to exist
        ' before CreateHistory, which takes it as an argument.
        Attachment = ACTFM.SupplementalFileManager.CreateAttachment(ACT.Framework.SupplementalFiles.AttachmentMate.History, File, Regarding, False)

        ' Start and end are both TimeStamp, so the history has zero duration, and it is always
        ' created as not private.
        AttachmentHistory = ACTFM.Histories.CreateHistory(Contact, Guid.Empty, AttachmentHistoryType, False, TimeStamp, TimeStamp, Regarding, Details, Attachment)
        AttachmentHistory.Update()

        Return True
LocalErr:
        ' Err.Description is set by the failing call, so the message reports the framework's own
        ' error text after a line break.
        Return "Error creating the attachment.  Error was:" & vbNewLine & Err.Description
    End Function

    ''' <summary>
    ''' This is the same as the search overload but takes a contact that is already resolved, so
    ''' there is no not-found message; it still returns "True" on success.
    ''' </summary>
    Public Function ACTCreateAttachment(ByVal Contact As ACT.Framework.Contacts.Contact, ByVal File As String, ByVal TimeStamp As Date, ByVal Regarding As String, ByVal Details As String, ByVal HistoryType As String) As String
        On Error GoTo LocalErr
        Dim Attachment As ACT.Framework.SupplementalFiles.Attachment

        Dim AttachmentHistoryType As ACT.Framework.Histories.HistoryType = ACTFM.Histories.GetHistoryType(HistoryType)

        Dim AttachmentHistory As ACT.Framework.Histories.History
        Attachment = ACTFM.SupplementalFileManager.CreateAttachment(ACT.Framework.SupplementalFiles.AttachmentMate.History, File, Regarding, False)

        AttachmentHistory = ACTFM.Histories.CreateHistory(Contact, Guid.Empty, AttachmentHistoryType, False, TimeStamp, TimeStamp, Regarding, Details, Attachment)
        AttachmentHistory.Update()

        Return True
LocalErr:
        Return "Error creating the attachment.  Error was:" & vbNewLine & Err.Description
    End Function

    ''' <summary>
    ''' The optional Duration, in seconds, sets the end time. Example: TimeStamp 10:00:00 with
    ''' Duration 90 gives an end time of 10:01:30; the default of 0 gives zero duration.
    ''' </summary>
    Public Function ACTCreateAttachment(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal File As String, ByVal TimeStamp As Date, ByVal Regarding As String, ByVal Details As String, ByVal HistoryType As String, Optional ByVal ComList As ACT.Framework.Companies.CompanyList = Nothing, Optional GList As ACT.Framework.Groups.GroupList = Nothing, Optional ByVal Duration As Integer = 0) As String
        On Error GoTo LocalErr
        Dim Attachment As ACT.Framework.SupplementalFiles.Attachment

        Dim AttachmentHistoryType As ACT.Framework.Histories.HistoryType = ACTFM.Histories.GetHistoryType(HistoryType)

        Dim AttachmentHistory As ACT.Framework.Histories.History
        Attachment = ACTFM.SupplementalFileManager.CreateAttachment(ACT.Framework.SupplementalFiles.AttachmentMate.History, File, Regarding, False)

        AttachmentHistory = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, AttachmentHistoryType, False, TimeStamp, TimeStamp.AddSeconds(Duration), Regarding, Details, Attachment)
        ' Lists are applied only when they are not Nothing and hold at least one entry, so an
        ' empty list leaves the history's own default.
        If Not ComList Is Nothing AndAlso ComList.Count > 0 Then AttachmentHistory.CompanyList = ComList
        If Not GList Is Nothing AndAlso GList.Count > 0 Then AttachmentHistory.GroupList = GList
        AttachmentHistory.Update()

        Return True
LocalErr:
        Return "Error creating the attachment.  Error was:" & vbNewLine & Err.Description
    End Function

#End Region

#Region "Activity Create Functions"

    ''' <summary>
    ''' Creates and saves an activity for one contact and returns False on any error. Unlike the
    ''' later overloads, the record manager here only chooses the organizer, matched by exact,
    ''' case-sensitive display name.
    ''' </summary>
    Public Function ACTCreateActivity(ByVal Contact As ACT.Framework.Contacts.Contact, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, Optional ByVal IsTimeless As Boolean = False, Optional ByVal IsAlarmed As Boolean = False, Optional ByVal AlarmLeadMinutes As Integer = 0, Optional ByVal Details As String = "", Optional ByVal RecordManager As String = "") As Boolean
        On Error GoTo LocalErr

        ' Created Activity
        Dim NewActivityTemplate As ACT.Framework.Activities.ActivityTemplate = ACTFM.Activities.CreateActivity()

        ' Set up the template
        NewActivityTemplate.ActivityContacts.Add(Contact)
        NewActivityTemplate.Regarding = GStr(Regarding)
        NewActivityTemplate.OccurTime = StartDateTime
        NewActivityTemplate.OccurEndTime = EndDateTime
        NewActivityTemplate.Type = ActivityType
        NewActivityTemplate.IsTimeless = IsTimeless
        ' When IsAlarmed is False, AlarmLeadMinutes is ignored and the template keeps its default
        ' alarm settings.
        If IsAlarmed Then
            NewActivityTemplate.IsAlarmed = True
            NewActivityTemplate.LeadMinutes = AlarmLeadMinutes
        End If


        ' MyCDG starts as Nothing. If no user's DisplayName equals RecordManager (including the
        ' default "" when no user has an empty name), the organizer is never assigned.
        Dim MyCDG As ACT.Framework.CalendarDelegates.CalendarDelegateGrantor
        For Each User As ACT.Framework.Users.User In ACTFM.Users.Users
            If User.DisplayName = RecordManager Then
                ' Here the grantor is looked up with User.MyRecord; the multi-list overload below
                ' uses User.ID instead. Exit For makes the first of any users with the same
                ' display name win.
                MyCDG = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(User.MyRecord)
                Exit For
            End If
        Next
        ' The named record manager organizes the activity.
        If Not MyCDG Is Nothing Then NewActivityTemplate.Organizer = MyCDG
        NewActivityTemplate.Details = Details

        ' Save the Template
        NewActivityTemplate.Update()

        Return True
LocalErr:
        Return False
    End Function

    ''' <summary>
    ''' This variant adds Location and an optional recurrence, and returns the new ActivityId.
    ''' Returning Nothing from a Guid function gives Guid.Empty, so callers detect failure by
    ''' comparing the result with Guid.Empty.
    ''' </summary>
    Public Function ACTCreateActivity(ByVal Contact As ACT.Framework.Contacts.Contact, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, ByVal Location As String, Optional ByVal IsTimeless As Boolean = False, Optional ByVal IsAlarmed As Boolean = False, Optional ByVal AlarmLeadMinutes As Integer = 0, Optional ByVal Details As String = "", Optional ByVal RecordManager As String = "", Optional ByVal RecurSpec As Act.Framework.Activities.ActivityRecurSpec = Nothing) As Guid
        Try
            ' Created Activity
            Dim NewActivityTemplate As ACT.Framework.Activities.ActivityTemplate = ACTFM.Activities.CreateActivity()

            ' Set up the template
            NewActivityTemplate.ActivityContacts.Add(Contact)
            NewActivityTemplate.Regarding = GStr(Regarding)
            NewActivityTemplate.OccurTime = StartDateTime
            NewActivityTemplate.OccurEndTime = EndDateTime
            NewActivityTemplate.Type = ActivityType
            NewActivityTemplate.IsTimeless = IsTimeless
            NewActivityTemplate.Location = GStr(Location)
            If IsAlarmed Then
                NewActivityTemplate.IsAlarmed = True
                NewActivityTemplate.LeadMinutes = AlarmLeadMinutes
            End If


            Dim MyCDG As ACT.Framework.CalendarDelegates.CalendarDelegateGrantor
            For Each User As ACT.Framework.Users.User In ACTFM.Users.Users
                If User.DisplayName = RecordManager Then
                    MyCDG = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(User.MyRecord)
                    Exit For
                End If
            Next
            If Not MyCDG Is Nothing Then NewActivityTemplate.Organizer = MyCDG
            ' Details is assigned only when it is non-blank after trimming, so a value of "  "
            ' leaves the template's default details unchanged.
            If GStr(Details).Trim.Length > 0 Then
                NewActivityTemplate.Details = Details
            End If
            ' When RecurSpec is Nothing, the template's recurrence setting is left untouched.
            If Not RecurSpec Is Nothing Then
                NewActivityTemplate.RecurSpec = RecurSpec
            End If

            ' Save the Template
            NewActivityTemplate.Update()

            ' ActivityId is read after Update, so the returned id belongs to the saved activity.
            Return NewActivityTemplate.ActivityId
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves a new activity and then reads it back as an Activity object. It reloads the contact's
    ''' activities (first instances only) and picks the one whose id matches the template's. It
    ''' returns Nothing if no match is found or if any step fails, and it sets no organizer.
    ''' </summary>
    Public Function ACTGetNewActivity(ByVal Contact As ACT.Framework.Contacts.Contact, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, ByVal IsTimeless As Boolean, ByVal IsAlarmed As Boolean, ByVal AlarmLeadMinutes As Integer, ByVal Details As String) As Act.Framework.Activities.Activity
        On Error GoTo LocalErr

        ' Created Activity
        Dim NewActivityTemplate As ACT.Framework.Activities.ActivityTemplate = ACTFM.Activities.CreateActivity()

        ' Set up the template
        NewActivityTemplate.ActivityContacts.Add(Contact)
        NewActivityTemplate.Regarding = GStr(Regarding)
        NewActivityTemplate.OccurTime = StartDateTime
        NewActivityTemplate.OccurEndTime = EndDateTime
        NewActivityTemplate.Type = ActivityType
        NewActivityTemplate.IsTimeless = IsTimeless
        If IsAlarmed Then
            NewActivityTemplate.IsAlarmed = True
            NewActivityTemplate.LeadMinutes = AlarmLeadMinutes
        End If

        NewActivityTemplate.Details = Details

        ' Save the Template
        NewActivityTemplate.Update()

        ' Get the contact's activities to find the instance of the new activity.
        Dim NewActivitiesCollection As Act.Framework.Activities.ActivityList = ACTFM.Activities.GetActivitiesForContact(Contact, Act.Framework.Activities.FirstInstanceRestriction.FirstInstanceOnly)
        Dim NewActivity As Act.Framework.Activities.Activity = Nothing
        ' The loop does not exit early, so if several entries matched, the last one would be
        ' returned.
        For i As Integer = 0 To NewActivitiesCollection.Count - 1
            ' The ids are compared through their string forms, and the same Guid always gives the
            ' same string.
            If NewActivitiesCollection(i).ActivityId.ToString = NewActivityTemplate.ActivityId.ToString Then
                NewActivity = NewActivitiesCollection(i)
            End If
        Next

        Return NewActivity

LocalErr:
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets up a template exactly like ACTGetNewActivity but never calls Update. Nothing is saved
    ''' here; the caller owns the returned template and must call Update for it to be stored.
    ''' </summary>
    Public Function ACTGetNewActivityTemplate(ByVal Contact As ACT.Framework.Contacts.Contact, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, ByVal IsTimeless As Boolean, ByVal IsAlarmed As Boolean, ByVal AlarmLeadMinutes As Integer, ByVal Details As String) As Act.Framework.Activities.ActivityTemplate
        On Error GoTo LocalErr

        ' Created Activity
        Dim NewActivityTemplate As ACT.Framework.Activities.ActivityTemplate = ACTFM.Activities.CreateActivity()

        ' Set up the template
        NewActivityTemplate.ActivityContacts.Add(Contact)
        NewActivityTemplate.Regarding = GStr(Regarding)
        NewActivityTemplate.OccurTime = StartDateTime
        NewActivityTemplate.OccurEndTime = EndDateTime
        NewActivityTemplate.Type = ActivityType
        NewActivityTemplate.IsTimeless = IsTimeless
        If IsAlarmed Then
            NewActivityTemplate.IsAlarmed = True
            NewActivityTemplate.LeadMinutes = AlarmLeadMinutes
        End If

        NewActivityTemplate.Details = Details

        Return NewActivityTemplate
LocalErr:
        Return Nothing
    End Function

    Public Function ACTCreateActivity(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, Optional ByVal IsTimeless As Boolean = False, Optional ByVal IsAlarmed As Boolean = False, Optional ByVal AlarmLeadMinutes As Integer = 0, Optional ByVal Details As String = "", Optional ByVal IsPrivate As Boolean = False, Optional ByVal Priority As String = "Low", Optional ByVal Location As String = "", Optional ByVal RecordManager As String = "", Optional ByVal FileBytes() As Byte = Nothing, Optional ByVal FileName As String = "", Optional ByVal ComList As ACT.Framework.Companies.CompanyList = Nothing, Optional ByVal GList As ACT.Framework.Groups.GroupList = Nothing) As Boolean
        Try
            Dim NewActivityTemplate As ACT.Framework.Activities.ActivityTemplate
            ' The record manager defaults to the current user. A non-empty RecordManager replaces
            ' it with the first user whose display name matches, ignoring case.
            Dim RecordManagerUser As Act.Framework.Users.User = ACTFM.CurrentUser
            If RecordManager <> "" Then
                For i As Integer = 0 To ACTFM.Users.Users.Length - 1
                    If ACTFM.Users.Users(i).DisplayName.ToUpper = RecordManager.ToUpper Then
                        RecordManagerUser = ACTFM.Users.Users(i)
                        Exit For
                    End If
                Next
            End If
            ' Create the activity
            NewActivityTemplate = ACTFM.Activities.CreateActivity(ActivityType, StartDateTime, EndDateTime, RecordManagerUser.ID)

            ' The constructor above already received type, start, end and the manager's ID; the
            ' template properties below set type and times again after the contacts are added.
            Dim Contact As Act.Framework.Contacts.Contact
            For Each Contact In Contacts
                ' Add the contact to the activity
                NewActivityTemplate.ActivityContacts.Add(Contact)
            Next

            ' Set the regarding
            NewActivityTemplate.Regarding = GStr(Regarding)
            NewActivityTemplate.OccurTime = StartDateTime
            NewActivityTemplate.OccurEndTime = EndDateTime
            NewActivityTemplate.Type = ActivityType
            NewActivityTemplate.IsTimeless = IsTimeless
            NewActivityTemplate.IsPrivate = IsPrivate
            ' Priority is looked up by name, with "Low" as the default, and the result is assigned
            ' without checking it for Nothing.
            NewActivityTemplate.Priority = ACTFM.Activities.GetActivityPriority(Priority)
            NewActivityTemplate.Location = Location
            ' If IsAlarmed then set the template alarm info
            If IsAlarmed Then
                NewActivityTemplate.IsAlarmed = True
                NewActivityTemplate.LeadMinutes = AlarmLeadMinutes
            End If

            NewActivityTemplate.Details = Details

            ' Add any files
            If FileBytes IsNot Nothing Then
                ' Characters that are not allowed in Windows file names are stripped from
                ' FileName. Example: "Q3: plan?.pdf" becomes "Q3 plan.pdf" in the temp folder, and
                ' the doubled separator from GetTempPath is collapsed.
                Dim TempFileNamePath As String = (Path.GetTempPath() & "\" & FileName.Replace(":", "").Replace("*", "").Replace("?", "").Replace("""", "").Replace("<", "").Replace(">", "").Replace("|", "").Replace("/", "")).Replace("\\", "\")
                ' The extension is split off at its dot. Example: "C:\Temp\report.docx" gives
                ' "C:\Temp\report" and ".docx".
                Dim TempFileNamePart As String = Mid(TempFileNamePath, 1, Len(TempFileNamePath) - Len(Path.GetExtension(TempFileNamePath)))
                Dim TempExtensionPart As String = Path.GetExtension(TempFileNamePath)
                Dim Counter As Integer = 0
                ' Existing files are never overwritten; a counter is added instead. Example: when
                ' "report.docx" exists, the next try is "report - 1.docx", then "report - 2.docx",
                ' until a free name is found.
                Do While System.IO.File.Exists(TempFileNamePath)
                    Counter += 1
                    TempFileNamePath = TempFileNamePart & " - " & Counter & TempExtensionPart
                Loop

                System.IO.File.WriteAllBytes(TempFileNamePath, FileBytes)
                ' The attachment is made from the written temp file but shows the caller's
                ' original FileName, not the cleaned one.
                NewActivityTemplate.Attachment = ACTFM.SupplementalFileManager.CreateAttachment(ACT.Framework.SupplementalFiles.AttachmentMate.Activity, TempFileNamePath, FileName, False)
            End If

            ' Add the companies to the activity
            If Not ComList Is Nothing AndAlso ComList.Count > 0 Then
                ' Companies and groups are set only for lists that are non-empty.
                NewActivityTemplate.SetCompanies(ComList)
            End If
            ' Add the groups to the activity
            If Not GList Is Nothing AndAlso GList.Count > 0 Then
                NewActivityTemplate.SetGroups(GList)
            End If

            ' Save the template
            NewActivityTemplate.Update()

            Return True
        Catch e As Exception
            ' On failure this shows a modal message box with the message and stack trace before
            ' returning False, so the method needs an interactive session.
            MsgBox(e.Message & vbNewLine & vbNewLine & e.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This matches the single-contact Boolean overload but adds every contact in the list; the
    ''' organizer lookup also uses exact DisplayName and User.MyRecord.
    ''' </summary>
    Public Function ACTCreateActivityWithUser(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, Optional ByVal IsTimeless As Boolean = False, Optional ByVal IsAlarmed As Boolean = False, Optional ByVal AlarmLeadMinutes As Integer = 0, Optional ByVal Details As String = "", Optional ByVal RecordManager As String = "") As Boolean
        On Error GoTo LocalErr

        ' Created Activity
        Dim NewActivityTemplate As ACT.Framework.Activities.ActivityTemplate = ACTFM.Activities.CreateActivity()

        ' Take the contact list and add them to the Activity Template
        For Each Contact As ACT.Framework.Contacts.Contact In Contacts
            NewActivityTemplate.ActivityContacts.Add(Contact)
        Next

        ' Set up the template
        NewActivityTemplate.Regarding = GStr(Regarding)
        NewActivityTemplate.OccurTime = StartDateTime
        NewActivityTemplate.OccurEndTime = EndDateTime
        NewActivityTemplate.Type = ActivityType
        NewActivityTemplate.IsTimeless = IsTimeless
        If IsAlarmed Then
            NewActivityTemplate.IsAlarmed = True
            NewActivityTemplate.LeadMinutes = AlarmLeadMinutes
        End If


        Dim MyCDG As ACT.Framework.CalendarDelegates.CalendarDelegateGrantor
        For Each User As ACT.Framework.Users.User In ACTFM.Users.Users
            If User.DisplayName = RecordManager Then
                MyCDG = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(User.MyRecord)
                Exit For
            End If
        Next
        ' The named record manager organizes the activity.
        If Not MyCDG Is Nothing Then NewActivityTemplate.Organizer = MyCDG
        NewActivityTemplate.Details = Details

        ' Save the Template
        NewActivityTemplate.Update()

        Return True
LocalErr:
        Return False
    End Function

    Public Function ACTCreateActivity(ByVal Contacts As Act.Framework.Contacts.ContactList, _
                                      ByVal Companies As Act.Framework.Companies.CompanyList, _
                                      ByVal Groups As Act.Framework.Groups.GroupList, _
                                      ByVal StartDateTime As Date, ByVal EndDateTime As Date, _
                                      ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, _
                                      Optional ByVal IsTimeless As Boolean = False, _
                                      Optional ByVal IsAlarmed As Boolean = False, _
                                      Optional ByVal AlarmLeadMinutes As Integer = 0, _
                                      Optional ByVal Details As String = "", _
                                      Optional ByVal RecordManager As String = "", _
                                      Optional ByVal ScheduledFor As String = "", _
                                      Optional ByVal IsPrivate As Boolean = False, _
                                      Optional ByVal Location As String = "", _
                                      Optional ByVal Priority As String = "Low") As Boolean

        ' Created Activity
        Dim NewActivityTemplate As ACT.Framework.Activities.ActivityTemplate = ACTFM.Activities.CreateActivity()

        ' The template is created above, outside this Try, so an exception from CreateActivity
        ' itself reaches the caller instead of the message box.
        Try

#Region "Setting variables"

            ' Take the contact list and add them to the Activity Template
            Dim Contact As ACT.Framework.Contacts.Contact = Nothing
            For Each Contact In Contacts
                NewActivityTemplate.ActivityContacts.Add(Contact)
            Next

            ' Set up the template
            NewActivityTemplate.Regarding = GStr(Regarding)
            NewActivityTemplate.OccurTime = StartDateTime
            NewActivityTemplate.OccurEndTime = EndDateTime
            NewActivityTemplate.Type = ActivityType
            ' A Nothing ActivityType falls back to the standard To-do type, so the template never
            ' has an empty type.
            If NewActivityTemplate.Type Is Nothing Then
                ' If the Type is Nothing, then set it to a standard type
                NewActivityTemplate.Type = ACTFM.Activities.GetActivityType(Act.Framework.Activities.StandardActivityType.ToDo)
            End If
            NewActivityTemplate.IsTimeless = IsTimeless

            If IsAlarmed Then
                NewActivityTemplate.IsAlarmed = True
                NewActivityTemplate.LeadMinutes = AlarmLeadMinutes
            End If

            Dim Users() As Act.Framework.Users.User = ACTFM.Users.Users
            Dim MyCDG As ACT.Framework.CalendarDelegates.CalendarDelegateGrantor = Nothing
            Dim ScheduledForCDG As ACT.Framework.CalendarDelegates.CalendarDelegateGrantor = Nothing
            Dim ScheduledForUser As ACT.Framework.Users.User = ACTFM.Users.GetUser(ScheduledFor)
            Dim ActivityPriority As ACT.Framework.Activities.ActivityPriority = ACTFM.Activities.GetActivityPriority(Priority)
            ' A Guid declared as Nothing is Guid.Empty. SetCreateUserID is called only when a
            ' record manager matched, so Guid.Empty is never passed to it.
            Dim RecordUserID As Guid = Nothing
            Dim i, j As Integer

            ' Checks the RecordManager through displayname AND UserLogon 
            For i = 0 To Users.Length - 1
                ' A user matches on trimmed, case-insensitive display name or logon, and the first
                ' match wins. This overload gets the grantor from Users(i).ID rather than
                ' MyRecord.
                If Users(i).DisplayName.Trim.ToUpper = RecordManager.Trim.ToUpper Or _
                    Users(i).UserLogOn.Trim.ToUpper = RecordManager.Trim.ToUpper Then
                    MyCDG = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(Users(i).ID)
                    RecordUserID = Users(i).ID
                    Exit For
                End If
            Next

            ' Checks the Schedule For through displayname AND UserLogon 
            For j = 0 To Users.Length - 1
                ' ScheduledFor is matched the same way. With the default "", it matches only a
                ' user whose trimmed name or logon is empty.
                If Users(j).DisplayName.Trim.ToUpper = ScheduledFor.Trim.ToUpper Or _
                    Users(j).UserLogOn.Trim.ToUpper = ScheduledFor.Trim.ToUpper Then
                    ScheduledForCDG = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(Users(j).ID)
                    Exit For
                End If
            Next

            ' The record manager organizes the activity (ScheduledFor below may take its place as
            ' organizer) and is set as its record manager.
            If Not MyCDG Is Nothing Then
                NewActivityTemplate.Organizer = MyCDG
                NewActivityTemplate.SetCreateUserID(RecordUserID)
            End If

            ' I am putting this here incase I need a different organizer other then the Record Manager
            If Not ScheduledForCDG Is Nothing Then
                ' When both names match, ScheduledFor takes over as organizer. Example:
                ' RecordManager "ann" and ScheduledFor "bob" give Bob's grantor as organizer,
                ' while the create user ID stays Ann's.
                NewActivityTemplate.Organizer = ScheduledForCDG
            End If

            ' An unknown priority name leaves the template's own priority.
            If Not ActivityPriority Is Nothing Then
                NewActivityTemplate.Priority = ActivityPriority
            End If

            NewActivityTemplate.Location = Location
            NewActivityTemplate.IsPrivate = IsPrivate

            ' Add the groups to the activity
            NewActivityTemplate.SetGroups(Groups)
            ' Add the companies to the activity
            NewActivityTemplate.SetCompanies(Companies)

            NewActivityTemplate.Details = Details

#End Region

            ' Always have one attendee
            If NewActivityTemplate.ActivityContacts.Count = 0 Then
                ' The current user's own contact record is fetched by its MyRecord id, passed as a
                ' one-element array, and the first result is taken; this runs only when the
                ' contact list added none.
                NewActivityTemplate.ActivityContacts.Add(ACTFM.Contacts.GetContactsByID(Nothing, New Guid() {ACTFM.CurrentUser.MyRecord})(0))
            End If

            ' Save the Template
            NewActivityTemplate.Update()

            ' Return successful create
            Return True
        Catch ex As Exception
            MsgBox("Error creating an activity.  Error returned was " & ex.Message & vbNewLine & vbNewLine & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The organizer comes from the user whose DisplayName exactly equals Username, and its Key is
    ''' handed to CreateActivity. If no user matches, MyCDG stays Nothing, MyCDG.Key throws, and the
    ''' error is reported as occurring while "Calling CreateActivity".
    ''' </summary>
    Public Function ACTCreateActivity(ByVal Contacts As Act.Framework.Contacts.ContactList, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal ActivityType As Act.Framework.Activities.ActivityType, ByVal Regarding As String, ByVal Username As String, Optional ByVal IsTimeless As Boolean = False, Optional ByVal IsAlarmed As Boolean = False, Optional ByVal AlarmLeadMinutes As Integer = 0, Optional ByVal Details As String = "") As Boolean
        On Error GoTo LocalErr

        Dim MyNewAppointment As ACT.Framework.Activities.ActivityTemplate

        ' Errmsg records the step in progress and is updated before each step, so the message box
        ' names where the failure happened. No step name is set before Update, so a failed save is
        ' reported as "Setting Details".
        Dim Errmsg As String = "Getting the CDG"

        ' Set MyCDG to the desired users CDG  
        Dim MyCDG As ACT.Framework.CalendarDelegates.CalendarDelegateGrantor = Nothing
        Dim User As Act.Framework.Users.User = Nothing
        For Each User In ACTFM.Users.Users
            If User.DisplayName = Username Then
                Errmsg = "Setting MyCDG"
                MyCDG = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(User.MyRecord)
                Exit For
            End If
        Next

        Errmsg = "Calling CreateActivity"
        ' Start and end are given only to CreateActivity here and are not set again on the
        ' template afterwards.
        MyNewAppointment = ACTFM.Activities.CreateActivity(ActivityType, StartDateTime, EndDateTime, MyCDG.Key)
        ' Take a contact list and add them to the Activity
        Errmsg = "Adding the contacts"
        For Each Contact As ACT.Framework.Contacts.Contact In Contacts
            MyNewAppointment.ActivityContacts.Add(Contact)
        Next
        Errmsg = "Setting Regarding"
        MyNewAppointment.Regarding = GStr(Regarding)
        Errmsg = "Setting IsTimeless"
        MyNewAppointment.IsTimeless = IsTimeless
        Errmsg = "Setting Alarm"
        If IsAlarmed Then
            MyNewAppointment.IsAlarmed = True
            MyNewAppointment.LeadMinutes = AlarmLeadMinutes
        End If
        Errmsg = "Setting Details"
        MyNewAppointment.Details = Details
        MyNewAppointment.Update()

        MyNewAppointment = Nothing

        Return True
LocalErr:
        MsgBox("ACTCreateActivity:  " & Err.Description & vbNewLine & "Error occurred while " & Errmsg)
        Return False
    End Function

#End Region
End Module
