' Builds and searches a picture of the running ACT window's controls, reports which kind of record
' the current view shows, and watches which form is active. All of it goes through ACTAPP, which
' must be assigned before any member is called. LoadControls fills ControlArray by walking the
' control tree, and FindControl only searches that list, so LoadControls must run first. The other
' Find functions walk the live tree instead. ACTWindowWatcher polls the active form from a
' background thread, reads the UI through ACTAPP.Invoke, and raises ActiveWindowChanged when the
' form's handle or its top-level control count changes.
Option Strict Off
Option Explicit On

Imports System.Threading

Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Activities
Imports Act.UI

Friend Module ACT_Application


    ''' <summary>
    ''' Every method here dereferences this without a null check. It is declared WithEvents so
    ''' module handlers can attach to the application's events.
    ''' </summary>
    Public WithEvents ACTAPP As Act.UI.ActApplication

    ''' <summary>
    ''' Flattens the whole control tree of ACTAPP into ControlArray. Top-level controls are added
    ''' here, and rLoadControls handles every deeper level. On any error the rest of the walk is
    ''' abandoned and a message box names the step from StillToDo.
    ''' </summary>
    Public Sub LoadControls()

        On Error GoTo errHandler

        Dim StillToDo As String

        ':DIMS
        StillToDo = "dimming stuff"
        ' Replacing the list rather than clearing it means each call rebuilds from scratch, so
        ' calling LoadControls twice does not double the entries.
        ControlArray = New ArrayList()
        Dim Control As Control

        ':now for the recursive part which covers the rest of the controls
        StillToDo = "for each control"
        ' Top-level controls are added without a duplicate check; the IndexOf checks only happen
        ' in the deeper passes.
        For Each Control In ACTAPP.Controls
            'add it to the list (which covers the controls on invisible toolbars
            ControlArray.Add(Control)
            If Control.Controls.Count > 0 Then
                ':if true then we want to add this controlcollection to the list
                rLoadControls(Control)
            End If
        Next


        Exit Sub
errHandler:
        ' StillToDo holds the last step label set before the failure, so the message shows roughly
        ' where the walk stopped.
        MsgBox("LoadControls:  " & Err.Description & vbCrLf & "Error occurred while " & StillToDo)

    End Sub

    ''' <summary>
    ''' Late-bound under Option Strict Off, so BaseControl is probed for four child collections in
    ''' turn: Controls, ControlCollection(), Items and Panels. Each pass sits in its own Try, so an
    ''' object without one of these members just skips that pass and the others still run. Only
    ''' children that expose a non-empty Controls are recursed into. Each IndexOf is a linear scan,
    ''' so the cost grows roughly with the square of the number of controls.
    ''' </summary>
    Sub rLoadControls(ByVal BaseControl As Object)
        Dim rcontrol As Object
        Try
            For Each rcontrol In BaseControl.Controls
                ControlArray.Add(rcontrol)
                ' The inner Try lets a child without a Controls member be kept in the list while
                ' the loop moves on to its siblings.
                Try
                    If rcontrol.Controls.Count > 0 Then
                        ':if true then we want to add this controlcollection to the list
                        rLoadControls(rcontrol)
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

        Try
            For Each rcontrol In BaseControl.ControlCollection()
                ' This skips objects already listed, so a child exposed both through Controls and
                ' through this collection is stored once.
                If ControlArray.IndexOf(rcontrol) <= -1 Then
                    ControlArray.Add(rcontrol)

                End If
                Try
                    If rcontrol.Controls.Count > 0 Then
                        ':if true then we want to add this controlcollection to the list
                        rLoadControls(rcontrol)
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

        ':either toolbar or menus
        Try
            For Each rcontrol In BaseControl.Items
                If ControlArray.IndexOf(rcontrol) <= -1 Then
                    ControlArray.Add(rcontrol)

                End If
                Try
                    If rcontrol.Controls.Count > 0 Then
                        ':if true then we want to add this controlcollection to the list
                        rLoadControls(rcontrol)
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
        'and now for toolstrips
        'and status bars
        Try
            For Each rcontrol In BaseControl.Panels
                If ControlArray.IndexOf(rcontrol) <= -1 Then
                    ControlArray.Add(rcontrol)

                End If
                Try
                    If rcontrol.Controls.Count > 0 Then
                        ':if true then we want to add this controlcollection to the list
                        rLoadControls(rcontrol)
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the reversed string by appending characters taken from the end. Mid is 1-based, so
    ''' Input.Length - intLoop runs from Length down to 1. For "abc", intLoop 0, 1, 2 picks "c",
    ''' "b", "a" and returns "cba". An empty string skips the loop, since it runs 0 To -1, and
    ''' returns "".
    ''' </summary>
    Private Function strrev(ByVal Input As String) As String
        Dim intLoop As Integer
        Dim ReversedString As String
        ReversedString = ""
        For intLoop = 0 To Input.Length - 1
            ReversedString = ReversedString & Mid(Input, Input.Length - intLoop, 1)
        Next intLoop
        strrev = ReversedString
    End Function

    ''' <summary>
    ''' Always returns a fresh Object array. An array input is copied element by element, so {4, 5}
    ''' gives an Object() holding 4 and 5, and an empty array gives a zero-length result through
    ''' ReDim (-1). Anything else, including a String or Nothing, is wrapped as the single element.
    ''' </summary>
    Private Function GetObjectAsArray(ByVal Something As Object) As Object()
        Dim intLoop As Integer
        Dim ResultArray As Object()
        If TypeOf Something Is System.Array Then
            'return the array
            ReDim ResultArray(Something.Length - 1)
            For intLoop = 0 To Something.length - 1
                ResultArray(intLoop) = Something(intLoop)
            Next intLoop
            GetObjectAsArray = ResultArray
        Else
            'return it in another array
            ReDim ResultArray(0)
            ResultArray(0) = Something
            GetObjectAsArray = ResultArray
        End If
    End Function

    ''' <summary>
    ''' Picks a record kind from the current view's display name with IsInStr checks. The first test
    ''' that matches wins, so a name containing both "Contact" and "Company" yields "Contact". A
    ''' view matching "Task" is reported as "Activity". When nothing matches, the return value is
    ''' never assigned and the String result is Nothing.
    ''' </summary>
    Public Function ACTGetCurrentlyDisplayed() As String
        Dim ViewDisplayName As String
        ViewDisplayName = ACTAPP.CurrentView.InterfaceDisplayName()

        ':try contact
        If IsInStr(ViewDisplayName, "Contact") Then
            ACTGetCurrentlyDisplayed = "Contact"
        ElseIf IsInStr(ViewDisplayName, "Company") Then
            ACTGetCurrentlyDisplayed = "Company"
        ElseIf IsInStr(ViewDisplayName, "Group") Then
            ACTGetCurrentlyDisplayed = "Group"
        ElseIf IsInStr(ViewDisplayName, "Task") Then
            ACTGetCurrentlyDisplayed = "Activity"
        ElseIf IsInStr(ViewDisplayName, "Opportunity") Then
            ACTGetCurrentlyDisplayed = "Opportunity"
        End If
    End Function
    ''' <summary>
    ''' The return type is untyped, so callers get an Object. Only Contact, Company and Group views
    ''' give a record. Activity, Opportunity and unrecognised views all give Nothing.
    ''' </summary>
    Public Function ACTGetCurrentObject()
        ':returns an object of the current ACT object
        Dim CurView As String
        CurView = ACTGetCurrentlyDisplayed()

        If CurView = "Contact" Then
            ACTGetCurrentObject = ACTAPP.ApplicationState.CurrentContact
        ElseIf CurView = "Company" Then
            ACTGetCurrentObject = ACTAPP.ApplicationState.CurrentCompany
        ElseIf CurView = "Group" Then
            ACTGetCurrentObject = ACTAPP.ApplicationState.CurrentGroup

        Else

            ACTGetCurrentObject = Nothing
        End If
    End Function
    ''' <summary>
    ''' Mirrors ACTGetCurrentObject but returns the list state for the same three kinds, and Nothing
    ''' for everything else.
    ''' </summary>
    Public Function ACTGetCurrentObjectList()
        ':returns an object of the current ACT object
        Dim CurView As String
        CurView = ACTGetCurrentlyDisplayed()

        If CurView = "Contact" Then
            ACTGetCurrentObjectList = ACTAPP.ApplicationState.CurrentContactList
        ElseIf CurView = "Company" Then
            ACTGetCurrentObjectList = ACTAPP.ApplicationState.CurrentCompanyList
        ElseIf CurView = "Group" Then
            ACTGetCurrentObjectList = ACTAPP.ApplicationState.CurrentGroupList
        Else
            ACTGetCurrentObjectList = Nothing
        End If
    End Function




    ''' <summary>
    ''' Top-level controls are matched by type name, but their descendants are matched by control
    ''' Name through FindControlName. Matching is a case-insensitive substring test. A top-level
    ''' control whose type matches is returned even if it has children, because the first condition
    ''' is then false and the ElseIf fires. A control whose type does not match and that has no
    ''' children is skipped.
    ''' </summary>
    Public Function FindACTAPPControlName(ByVal ControlName As String) As Control
        ':this function will find a control in a groupboxredux item
        On Error GoTo ErrHandler

        Dim StillToDo As String
        ':DIMS
        StillToDo = "dimming stuff"
        Dim ix As Integer
        Dim ThisControl As Control

        StillToDo = "for each control"
        For ix = 0 To ACTAPP.Controls.Count - 1
            StillToDo = "check its type and whether it has any sub controls"
            ' This uses And, not AndAlso, so both sides are always evaluated.
            If (Not (InStr(ACTAPP.Controls(ix).GetType.ToString(), ControlName, CompareMethod.Text) <> 0)) _
                 And (ACTAPP.Controls(ix).Controls.Count > 0) Then
                ':no we must search within its children
                StillToDo = "search its subcontrols"
                ThisControl = FindControlName(ACTAPP.Controls(ix), ControlName)

                StillToDo = "if we found something, return it"
                If ThisControl Is Nothing = False Then
                    FindACTAPPControlName = ThisControl
                    Exit Function
                End If


            ElseIf InStr(ACTAPP.Controls(ix).GetType.ToString(), ControlName, CompareMethod.Text) Then
                ':if its a match for the type and it has no subcontrols, then just return it
                FindACTAPPControlName = ACTAPP.Controls(ix)
                Exit Function
            End If

        Next

        ' If an error jumps to ErrHandler, this line is skipped and the function returns Nothing
        ' after the message box.
        FindACTAPPControlName = Nothing
        Exit Function
ErrHandler:
        MsgBox("FindACTAPPControlName:  " & Err.Description & vbCrLf & "Error occurred while " & StillToDo)

    End Function
    ''' <summary>
    ''' A linear scan of the list built by LoadControls, using an exact, case-sensitive Name
    ''' comparison. The first hit wins. Entries without a Name member throw inside the Try and are
    ''' passed over. If no entry matches, the result is Nothing.
    ''' </summary>
    Public Function FindControl(ByVal ControlName As String) As Object
        Dim intLoop As Integer
        FindControl = Nothing
        For intLoop = 0 To ControlArray.Count - 1
            Try
                If ControlArray(intLoop).Name.ToString() = ControlName Then
                    FindControl = (ControlArray(intLoop))
                    Exit For
                End If
            Catch ex As Exception

            End Try

        Next
    End Function


    ''' <summary>
    ''' A depth-first, pre-order search. Each child's Name is tested before its own children are
    ''' searched, so a match deep under an earlier sibling beats a later sibling. The test is a
    ''' case-insensitive substring, so "grid" also finds "ContactGrid".
    ''' </summary>
    Public Function FindControlName(ByRef BaseControl As Control, ByVal ControlName As String) As Control
        ':this function will find a control in a body of other controls
        On Error GoTo ErrHandler
        Dim StillToDo As String
        StillToDo = "creating ThisControl"
        Dim ThisControl As Control
        StillToDo = "for each control in our base control"
        For Each ThisControl In BaseControl.Controls
            StillToDo = "checking if it's the target type"
            If InStr(ThisControl.Name.ToString, ControlName, CompareMethod.Text) Then
                FindControlName = ThisControl
                Exit Function
            End If

            StillToDo = "going through its sub controls"
            If ThisControl.Controls.Count > 0 Then
                ' The recursive result is stored in the return value. If it is Nothing, the loop
                ' simply goes on to the next sibling.
                FindControlName = FindControlName(ThisControl, ControlName)
                If Not FindControlName Is Nothing Then Exit Function
            End If
        Next


        Exit Function
ErrHandler:
        MsgBox(Err.Description)

    End Function

    ''' <summary>
    ''' Works the same way as FindControlName but tests the full type name, namespace included. As a
    ''' result, "TextBox" matches both System.Windows.Forms.TextBox and MaskedTextBox, and a
    ''' namespace fragment can match too.
    ''' </summary>
    Public Function FindControlType(ByRef BaseControl As Control, ByVal ControlType As String) As Control
        ':this function will find a control in a body of other controls
        On Error GoTo ErrHandler

        Dim StillToDo As String
        ':DIMS
        StillToDo = "creating ThisControl"
        Dim ThisControl As Control

        StillToDo = "for each control in our base control"
        For Each ThisControl In BaseControl.Controls
            StillToDo = "checking if it's the target type"
            If InStr(ThisControl.GetType.ToString(), ControlType, CompareMethod.Text) Then
                FindControlType = ThisControl
                Exit Function
            End If
            StillToDo = "going through its sub controls"
            If ThisControl.Controls.Count > 0 Then
                FindControlType = FindControlType(ThisControl, ControlType)
                If Not FindControlType Is Nothing Then Exit Function
            End If
        Next

        Exit Function
ErrHandler:
        MsgBox("FindControlType:  " & Err.Description & vbCrLf & "Error occurred while " & StillToDo)

    End Function
    ''' <summary>
    ''' Uses the same top-level logic as FindACTAPPControlName, except that descendants are also
    ''' matched by type through FindControlType.
    ''' </summary>
    Public Function FindACTAPPControlType(ByVal ControlType As String) As Control
        ':this function will find a control in ACTAPP
        On Error GoTo ErrHandler

        Dim StillToDo As String
        ':DIMS
        StillToDo = "dimming stuff"
        Dim ix As Integer
        Dim ThisControl As Control

        StillToDo = "for each control"
        For ix = 0 To ACTAPP.Controls.Count - 1
            StillToDo = "check its type and whether it has any sub controls"
            If (Not (InStr(ACTAPP.Controls(ix).GetType.ToString(), ControlType, CompareMethod.Text) <> 0)) _
                 And (ACTAPP.Controls(ix).Controls.Count > 0) Then
                ':no we must search within its children
                StillToDo = "search its subcontrols"
                ThisControl = FindControlType(ACTAPP.Controls(ix), ControlType)

                StillToDo = "if we found something, return it"
                If ThisControl Is Nothing = False Then
                    FindACTAPPControlType = ThisControl
                    Exit Function
                End If


            ElseIf InStr(ACTAPP.Controls(ix).GetType.ToString(), ControlType, CompareMethod.Text) Then
                ':if its a match for the type and it has no subcontrols, then just return it
                FindACTAPPControlType = ACTAPP.Controls(ix)
                Exit Function
            End If

        Next

        FindACTAPPControlType = Nothing
        Exit Function
ErrHandler:
        MsgBox("FindACTAPPControlType:  " & Err.Description & vbCrLf & "Error occurred while " & StillToDo)
    End Function
    Public Function ACTGetSelectedContacts() As Act.Framework.Contacts.ContactList
        Dim ctlWindow As Act.UI.IProvideSelectedContacts

        ' When CurrentView is Nothing or has no selected contacts (a calendar view, say) the cast
        ' gives Nothing, and the current contact is returned through GetContactAsContactList.
        ctlWindow = TryCast(ACTAPP.CurrentView, Act.UI.IProvideSelectedContacts)
        If Not ctlWindow Is Nothing Then
            ' Both branches return a ContactList, so callers can treat a single current contact
            ' the same way as a multi-selection.
            Return ctlWindow.GetSelectedContacts
        Else
            Return ACTAPP.ActFramework.Contacts.GetContactAsContactList(ACTAPP.ApplicationState.CurrentContact)
        End If

    End Function

    ''' <summary>
    ''' CType throws when the current view is not an ISelectableActivityView. On Error then shows
    ''' the message and the function returns Nothing. On success, Return leaves before the handler
    ''' label is reached.
    ''' </summary>
    Public Function ACTGetSelectedActivity() As Act.Framework.Activities.Activity
        ':this function will see if a window is present, so ActivityPrint enabled for it
        On Error GoTo errHandler

        Dim TheWindow As ISelectableActivityView

        TheWindow = CType(ACTAPP.CurrentView, Act.UI.ISelectableActivityView)

        Return TheWindow.SelectedActivity

errHandler:
        MsgBox("ACTGetSelectedActivity:  " & Err.Description)

    End Function
    ''' <summary>
    ''' Maps a form's Name to a WindowType, and only six names are recognised. Any other name gives
    ''' -1, which is not one of the enum's values. This keeps an unknown window distinct from Note,
    ''' which is 0.
    ''' </summary>
    Public Function GetWindowType(ByRef TheWindow As System.Windows.Forms.Form) As WindowType

        ':evaluate which window the user requested
        Select Case TheWindow.Name.ToString()

            Case "AuthenticationForm"
                GetWindowType = WindowType.LogIn
            Case "NewDatabaseForm"
                GetWindowType = WindowType.CreateDatabase

            Case "OpportunityDialog"
                GetWindowType = WindowType.Opportunity
            Case "NuInsertNoteDialog"
                GetWindowType = WindowType.Note
            Case "NuRecordHistoryDialog"
                GetWindowType = WindowType.History
            Case "SchedDialogOwnerEdit"
                GetWindowType = WindowType.Activity
            Case Else
                GetWindowType = CType(-1, WindowType)
        End Select

    End Function

    ''' <summary>
    ''' Members take implicit values from 0 in declaration order. Inserting or reordering members
    ''' shifts every later value, which matters wherever these values are stored or compared as
    ''' numbers.
    ''' </summary>
    Public Enum WindowType
        ':all of the possible windows
        Note
        History
        Activity
        Opportunity
        SecondaryContact
        Alarm
        SelectUsers
        SyncWindow
        ManageUsers
        DefineFields
        SyncPanel
        ManageActivitySeries
        ScheduleActivitySeries
        AboutACT
        ManageActivityTypes
        Import
        Export
        Backup
        EditReplace
        Preferences
        AdvancedQuery
        LookupWindow
        LookupByExample
        LookupContactActivity 'modeless
        SaveAs
        LogIn
        ACTEmail
        Invitations
        KeywordSearch
        GroupMembership
        CompanyMembership
        Restore
        SetPassword
        EditSwap
        EditCopy
        MiniCal '<-- pains me for even putting this in here
        EditSort
        Print
        QuickPrint
        FilterNotes
        FilterHistories
        FilterActivities
        FilterOpportunities
        CustomizeColumns
        GrantCalendarAccess
        Priorities
        Resources
        Events
        MailMerge
        Spelling
        DesignLayouts
        ManageTeams
        DBMaint
        CheckRepair
        LockUnlock
        ConvertACTItems
        ScanForDupes
        CopyMove
        UpdateSalutation
        Timer
        ACTScheduler
        OutlookActivities
        CustomizeMenusToolbars
        ACTUpdate
        RegisterACT
        CreateDatabase
    End Enum

    ''' <summary>
    ''' Start runs DoWatch on its own STA thread. ActiveWindowChanged is raised on that background
    ''' thread, so handlers that touch UI must marshal back themselves. Stop only sets flags, and
    ''' the loop ends at its next check.
    ''' </summary>
    Public Class ACTWindowWatcher
        ':watches the active window of the application
        'and raises an event when it changes


#Region "field declarations"

        ''' <summary>
        ''' A parameterless delegate matching GetCurrentHandleAndControlCount so ACTAPP.Invoke can
        ''' run it on the UI thread.
        ''' </summary>
        Private Delegate Sub delGetCurrentHandleAndControlCount()

        Private thrMyWatchThread As Thread

        ''' <summary>
        ''' The loop condition for DoWatch. It is cleared by Start and set by Stop, from whichever
        ''' thread calls them.
        ''' </summary>
        Private ExitThread As Boolean
        Private boolIsRunning As Boolean
        ''' <summary>
        ''' The last handle the watcher has reported, kept as a string and compared against
        ''' CurrentWindowHandle on each poll.
        ''' </summary>
        Public ActiveWindowHandle As String
        Dim ControlCount As Integer

        ''' <summary>
        ''' The Current fields are written on the UI thread during Invoke and read by the watcher
        ''' once Invoke returns. If no form is found on the first poll, CurrentControlCount stays -1
        ''' and differs from ControlCount's default of 0, so the event fires once with Nothing.
        ''' </summary>
        Dim CurrentWindowHandle As String = ""
        Dim CurrentControlCount As Integer = -1
        Dim CurrentForm As Form = Nothing

#End Region

#Region "event definition"

        ''' <summary>
        ''' Raised synchronously on the watcher thread. An exception thrown by a handler is
        ''' swallowed by the loop's Catch.
        ''' </summary>
        Public Event ActiveWindowChanged(ByRef TheWindow As Form)


#End Region

#Region "public methods"

        <STAThread()> _
        Public Sub Start()
            ExitThread = False
            ActiveWindowHandle = ""
            ' ApartmentState is set before thread.Start because a thread's apartment can only be
            ' chosen before it starts.
            thrMyWatchThread = New Thread( _
                AddressOf DoWatch)
            thrMyWatchThread.ApartmentState = ApartmentState.STA
            thrMyWatchThread.Start()
        End Sub

        ''' <summary>
        ''' Stop does not wait for the thread, so a poll already in progress can still raise one
        ''' more event.
        ''' </summary>
        Public Sub [Stop]()
            ExitThread = True
            boolIsRunning = False
        End Sub

#End Region

        <STAThread()> _
        Public Sub DoWatch()

            boolIsRunning = True

            Try
                ActiveWindowHandle = Form.ActiveForm.Handle.ToString()
                ControlCount = Form.ActiveForm.Controls.Count
            Catch ex As Exception

            End Try

            While Not ExitThread

                Try
                    Dim MyDelegate As New delGetCurrentHandleAndControlCount(AddressOf GetCurrentHandleAndControlCount)
                    ':because we'reACT running in a seperate thread than its UI,
                    'we cannot change any members of the UI thread from another thread
                    ACTAPP.Invoke(MyDelegate)

                    '':if windowhandly changed, then raise the event.
                    If (Not ActiveWindowHandle = CurrentWindowHandle) Or (Not ControlCount = CurrentControlCount) Then

                        ActiveWindowHandle = CurrentWindowHandle
                        ControlCount = CurrentControlCount
                        RaiseEvent ActiveWindowChanged(CurrentForm)

                    End If


                    System.Threading.Thread.Sleep(10)
                Catch ex As Exception

                End Try

            End While
        End Sub
        ''' <summary>
        ''' Untyped, so it returns an Object. It becomes true when DoWatch starts and false only
        ''' through Stop.
        ''' </summary>
        ReadOnly Property IsRunning()
            Get
                IsRunning = boolIsRunning
            End Get
        End Property
        ''' <summary>
        ''' Runs on the UI thread. Form.ActiveForm is Nothing when the application is not in the
        ''' foreground, so the active MDI child is tried next. If both are Nothing, the fields keep
        ''' their previous values and no change is detected.
        ''' </summary>
        Private Sub GetCurrentHandleAndControlCount()
            Dim Frm As Form = Form.ActiveForm
            If Frm Is Nothing Then
                Frm = ACTAPP.ActiveMdiChild
            End If
            If Not Frm Is Nothing Then
                CurrentWindowHandle = Frm.Handle.ToString
                CurrentControlCount = Frm.Controls.Count
                CurrentForm = Frm
            End If
        End Sub
        ''' <summary>
        ''' Matches on the exact, case-sensitive form Name, and for the note and history dialogs
        ''' also on the caption. An unmatched name or caption leaves the default of 0, which equals
        ''' MainWindow.
        ''' </summary>
        Public Function GetWhichWindow(ByVal TheWindow As System.Windows.Forms.Form) As ACTWindow

            'auto-popup's

            Select Case TheWindow.Name
                Case "AuthenticationForm"
                    ':LOGIN PROMPT WINDOW
                    GetWhichWindow = ACTWindow.Login

                Case "ActApplication"
                    ':icky... MAIN WINDOW
                    GetWhichWindow = ACTWindow.MainWindow


                Case "AlarmListNonModalDialog"
                    ':ALARM WINDOW
                    GetWhichWindow = ACTWindow.Alarms

                Case "NuInsertNoteDialog"
                    'add a note?
                    If TheWindow.Text = "Insert Note" Then
                        GetWhichWindow = ACTWindow.CreateNote
                    ElseIf TheWindow.Text = "Edit Note" Then
                        GetWhichWindow = ACTWindow.EditNote
                    End If

                Case "NuRecordHistoryDialog"
                    ':add a history?
                    If TheWindow.Text = "Record History" Then
                        GetWhichWindow = ACTWindow.CreateHistory
                    ElseIf TheWindow.Text = "Edit History" Then
                        GetWhichWindow = ACTWindow.EditHistory
                    End If


                Case "SchedDialogOwnerEdit"
                    ':schedule activity or series?
                    GetWhichWindow = ACTWindow.ScheduleActivity

            End Select

        End Function

        ''' <summary>
        ''' MainWindow is 0, so it doubles as the result GetWhichWindow gives for windows it does
        ''' not recognise.
        ''' </summary>
        Public Enum ACTWindow
            ':though this class revolves heavily around automatic windows
            'that pop up (MODELESS) in ACT. this enumeration actually defines
            'any window (modeless or modal(user interaction, so lots at stake))
            MainWindow
            Login
            Alarms

            CreateNote
            EditNote

            CreateHistory
            EditHistory

            ScheduleActivity
        End Enum
    End Class
End Module
