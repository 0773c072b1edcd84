Imports System.Windows.Forms
Imports Xunit
Imports ActivityPrint.ACT_Application

''' <summary>What ACT! shows, a control in ACT!'s window, which window is open.</summary>
Public Class ApplicationTests

    ''' <summary>A contact list view with selected contacts, as ACT!'s contact list is.</summary>
    Private Class ContactListView
        Inherits Act.UI.ActView
        Implements Act.UI.IProvideSelectedContacts
        ''' <summary>
        ''' The contacts this view reports as selected, fixed when the view is built.
        ''' </summary>
        Private ReadOnly Selected As Act.Framework.Contacts.ContactList

        Public Sub New(Selected As Act.Framework.Contacts.ContactList)
            ' The view's name is what ACTGetCurrentlyDisplayed reads to decide the record kind;
            ' "Contact List" gives "Contact".
            MyBase.New("Contact List")
            Me.Selected = Selected
        End Sub

        ''' <summary>
        ''' Lets ACTGetSelectedContacts take its selection from the view instead of falling back to
        ''' the current contact.
        ''' </summary>
        Public Function GetSelectedContacts() As Act.Framework.Contacts.ContactList Implements Act.UI.IProvideSelectedContacts.GetSelectedContacts
            Return Selected
        End Function
    End Class

    ''' <summary>A task list with a selected activity, as ACT!'s task list is.</summary>
    Private Class TaskListView
        Inherits Act.UI.ActView
        Implements Act.UI.ISelectableActivityView

        ''' <summary>
        ''' "Task List" makes the view count as an activity view; the activity given becomes its
        ''' selection.
        ''' </summary>
        Public Sub New(Selected As Act.Framework.Activities.Activity)
            MyBase.New("Task List")
            SelectedActivity = Selected
        End Sub

        ''' <summary>
        ''' Read-only auto property, assigned only in the constructor.
        ''' </summary>
        Public ReadOnly Property SelectedActivity As Act.Framework.Activities.Activity Implements Act.UI.ISelectableActivityView.SelectedActivity
    End Class

    ''' <summary>Nests controls in ACT!'s window as its real window does: a toolbar, a view host with a panel and a grid, a button.</summary>
    Private Shared Sub AddControls(ByVal Window As Form)
        ' The toolbar's items are ToolStripItems, not Controls, so the finders must also search
        ' toolbar items for "btnPrint" to be found.
        Dim Toolbar As New ToolStrip() With {.Name = "MainToolbar"}
        Toolbar.Items.Add(New ToolStripTextBox() With {.Name = "LookupBox"})
        Toolbar.Items.Add(New ToolStripButton("Print") With {.Name = "btnPrint"})
        Dim Detail As New Panel() With {.Name = "DetailPanel"}
        Detail.Controls.Add(New TextBox() With {.Name = "txtNotes"})
        ' The text box is two levels down (ViewHost, then DetailPanel), so a search must recurse
        ' to reach it.
        Dim ViewHost As New Panel() With {.Name = "ViewHost"}
        ViewHost.Controls.Add(Detail)
        ViewHost.Controls.Add(New DataGridView() With {.Name = "ContactGrid"})
        ' The window ends up with three top-level controls: the toolbar, ViewHost and btnTop.
        Window.Controls.AddRange({Toolbar, ViewHost, New Button() With {.Name = "btnTop"}})
    End Sub

    ''' <summary>Pumps the window's messages until Done, for at most Ms milliseconds.</summary>
    Private Shared Function PumpUntil(ByVal Done As Func(Of Boolean), Optional ByVal Ms As Integer = 3000) As Boolean
        ' Polls the condition, pumping window messages between checks so events raised on the UI
        ' thread get delivered.
        Dim Clock = Stopwatch.StartNew()
        Do Until Done() OrElse Clock.ElapsedMilliseconds > Ms
            Application.DoEvents()
            ' The short sleep keeps the loop from spinning a core while it waits.
            Threading.Thread.Sleep(5)
        Loop
        ' Checks Done once more after the loop, so a condition that became true right at the
        ' deadline still counts as success.
        Return Done()
    End Function

    <Fact>
    Public Sub CurrentViewsKindRecordsAndSelection()
        Using TheHost As New Host()
            ' Two contacts are created: one becomes current and both become the view's selection.
            Dim Ann = ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Ann Lee"})
            Dim Bob = ActivityPrint.ACTCreateContact(New ActivityPrint.ACTContact() With {.FullName = "Bob Stone"})
            Dim Contacts = TheHost.Framework.Contacts
            Dim State = TheHost.Window.ApplicationState
            State.CurrentContact = Ann
            State.CurrentContactList = Contacts.GetContacts(Nothing)
            TheHost.Window.CurrentView = New ContactListView(Contacts.GetContactsByID(Nothing, {Ann.ID, Bob.ID}))
            ' A view named "Contact List" is read as the Contact kind.
            Assert.Equal("Contact", ActivityPrint.ACTGetCurrentlyDisplayed())
            ' The current object of a contact view is the application state's current contact.
            Assert.Same(Ann, ActivityPrint.ACTGetCurrentObject())
            Assert.Same(State.CurrentContactList, ActivityPrint.ACTGetCurrentObjectList())
            ' The selection comes from the view's GetSelectedContacts, in the order given.
            Assert.Equal({Ann, Bob}, ActivityPrint.ACTGetSelectedContacts())

            ' This overload returns the new activity's ID as a Guid.
            Dim ID As Guid = ActivityPrint.ACTCreateActivity(Bob, #3/2/2021 9:00 AM#, #3/2/2021 10:00 AM#, TheHost.Framework.Activities.GetActivityType("Call"), "Renewal", "Office")
            ' Finds the stored activity by that ID among the second contact's activities.
            Dim Saved = TheHost.Framework.Activities.GetActivitiesForContact(Bob, Nothing).Single(Function(a) a.ActivityId = ID)
            TheHost.Window.CurrentView = New TaskListView(Saved)
            Assert.Equal("Activity", ActivityPrint.ACTGetCurrentlyDisplayed())
            ' An activity view has no current object, so Nothing is returned.
            Assert.Null(ActivityPrint.ACTGetCurrentObject())
            ' The selected activity is read from the view's SelectedActivity.
            Assert.Same(Saved, ActivityPrint.ACTGetSelectedActivity())
        End Using
    End Sub

    <Fact>
    Public Sub ViewNamesMapInOrderAndOnlyContactCompanyGroupGiveRecords()
        Using TheHost As New Host()
            Dim State = TheHost.Window.ApplicationState
            ' Current records and lists are filled for contact lists, company and group, so each
            ' row below can check it gets the right one.
            State.CurrentContactList = TheHost.Framework.Contacts.GetContacts(Nothing)
            State.CurrentCompany = ActivityPrint.ACTCreateCompany(New ActivityPrint.ACTCompany() With {.Name = "Acme"})
            State.CurrentCompanyList = TheHost.Framework.Companies.GetCompanies(Nothing)
            State.CurrentGroup = ActivityPrint.ACTCreateGroup(New ActivityPrint.ACTGroup() With {.Name = "VIP"})
            State.CurrentGroupList = TheHost.Framework.Groups.GetGroups(Nothing)
            ' Each row is a view name with its expected kind, current object and list. "Company
            ' Contact List" gives Contact while "Company Detail" gives Company. "Group Task List"
            ' gives Group, not Activity. "GROUP LIST" in capitals still gives Group. "Calendar"
            ' maps to no kind.
            For Each C In New(View As String, Kind As String, Current As Object, List As Object)() {
                    ("Company Contact List", "Contact", State.CurrentContact, State.CurrentContactList),
                    ("Company Detail", "Company", State.CurrentCompany, State.CurrentCompanyList),
                    ("GROUP LIST", "Group", State.CurrentGroup, State.CurrentGroupList),
                    ("Group Task List", "Group", State.CurrentGroup, State.CurrentGroupList),
                    ("Task List", "Activity", Nothing, Nothing),
                    ("Opportunity List", "Opportunity", Nothing, Nothing),
                    ("Calendar", Nothing, Nothing, Nothing)}
                ' Each row replaces the current view with a plain view of that name.
                TheHost.Window.CurrentView = New Act.UI.ActView(C.View)
                Assert.Equal(C.Kind, ActivityPrint.ACTGetCurrentlyDisplayed())
                ' For the contact row the expected object is whatever State.CurrentContact holds,
                ' because this test never sets it. Task, opportunity and calendar views give
                ' Nothing.
                Assert.Same(C.Current, ActivityPrint.ACTGetCurrentObject())
                Assert.Same(C.List, ActivityPrint.ACTGetCurrentObjectList())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SelectionWithoutAViewIsTheCurrentContactAndNoActivityViewShowsTheError()
        Using TheHost As New Host()
            ' With no view, the selection falls back to a one-element list holding the current
            ' contact.
            TheHost.Window.CurrentView = Nothing
            Assert.Equal({TheHost.Window.ApplicationState.CurrentContact}, ActivityPrint.ACTGetSelectedContacts())
            ' So does a view without a contact selection.
            TheHost.Window.CurrentView = New Act.UI.ActView("Calendar")
            Assert.Equal({TheHost.Window.ApplicationState.CurrentContact}, ActivityPrint.ACTGetSelectedContacts())
            TheHost.Window.CurrentView = New Act.UI.ActView("Contact Detail")
            ' Result starts as a string, so the Null below proves the call returned Nothing.
            Dim Result As Object = "unset"
            ' A contact view is no activity view: the call returns Nothing and shows one error box
            ' that starts with its name.
            Dim Texts = Host.Dismissed(Sub() Result = ActivityPrint.ACTGetSelectedActivity())
            Assert.Null(Result)
            Assert.StartsWith("ACTGetSelectedActivity:  ", Assert.Single(Texts))
        End Using
    End Sub

    <Fact>
    Public Sub FindsControlsOfACTsWindowByNameAndType()
        Using TheHost As New Host()
            ' Adds the nested controls to the host's window before any lookup runs.
            AddControls(TheHost.Window)
            Dim ViewHost = TheHost.Window.Controls("ViewHost")
            Dim Notes = ViewHost.Controls("DetailPanel").Controls("txtNotes")
            Dim Grid = ViewHost.Controls("ContactGrid")
            ' LoadControls builds the list that FindControl searches, so it must run after the
            ' controls exist.
            ActivityPrint.LoadControls()
            Assert.Same(Notes, ActivityPrint.FindControl("txtNotes"))
            ' FindControl also returns a toolbar item, which is not a Control.
            Assert.Same(CType(TheHost.Window.Controls("MainToolbar"), ToolStrip).Items("btnPrint"), ActivityPrint.FindControl("btnPrint"))
            ' FindACTAPPControlName matches names in any case: "TXTNOTES" finds txtNotes.
            Assert.Same(Notes, ActivityPrint.FindACTAPPControlName("TXTNOTES"))
            Assert.Same(Grid, ActivityPrint.FindACTAPPControlType("DataGridView"))
            ' FindControlName matches part of a name: "Notes" finds txtNotes two levels down.
            Assert.Same(Notes, ActivityPrint.FindControlName(TheHost.Window, "Notes"))
            ' FindControlType matches the type name, so "Forms.TextBox" finds the TextBox inside
            ' DetailPanel.
            Assert.Same(Notes, ActivityPrint.FindControlType(ViewHost, "Forms.TextBox"))
        End Using
    End Sub

    <Fact>
    Public Sub NameAndTypeMatchingAndTheControlListRebuiltByLoadControls()
        Using TheHost As New Host()
            AddControls(TheHost.Window)
            Dim Top = TheHost.Window.Controls("btnTop")
            Dim Grid = TheHost.Window.Controls("ViewHost").Controls("ContactGrid")
            ' The top level is matched by type, children by name (substring, any case) or by type.
            Assert.Null(ActivityPrint.FindACTAPPControlName("btnTop"))
            ' The name finder matches top-level controls by type, in any case, so "forms.button"
            ' finds btnTop although its name does not.
            Assert.Same(Top, ActivityPrint.FindACTAPPControlName("forms.button"))
            Assert.Same(Top, ActivityPrint.FindACTAPPControlType("Forms.Button"))
            ' Below the top level the name finder does not look at types, so a type name finds
            ' nothing.
            Assert.Null(ActivityPrint.FindControlName(TheHost.Window, "DataGridView"))
            ' "grid" is part of DataGridView's type name, so the grid is found by type.
            Assert.Same(Grid, ActivityPrint.FindControlType(TheHost.Window, "grid"))
            ' FindControl: exact names, as listed by the last LoadControls.
            ActivityPrint.LoadControls()
            ' Remembers the list's size so the rebuild below can be compared with it.
            Dim Count = ActivityPrint.ControlArray.Count
            ' FindControl needs the exact name: a different case or a prefix finds nothing.
            Assert.Null(ActivityPrint.FindControl("btntop"))
            Assert.Null(ActivityPrint.FindControl("btnTo"))
            TheHost.Window.Controls.Remove(Top)
            Dim Late As New Button() With {.Name = "btnLate"}
            TheHost.Window.Controls.Add(Late)
            ' The list still holds the removed button and returns it until LoadControls runs
            ' again.
            Assert.Same(Top, ActivityPrint.FindControl("btnTop"))
            ' A control added after LoadControls is not found yet.
            Assert.Null(ActivityPrint.FindControl("btnLate"))
            ActivityPrint.LoadControls()
            ' After the rebuild the removed button is gone and the new one is found.
            Assert.Null(ActivityPrint.FindControl("btnTop"))
            Assert.Same(Late, ActivityPrint.FindControl("btnLate"))
            ' One control was removed and one added, so the size is unchanged.
            Assert.Equal(Count, ActivityPrint.ControlArray.Count)
        End Using
    End Sub

    <Fact>
    Public Sub WatcherRaisesEachNewActiveWindowUntilStopped()
        Using TheHost As New Host()
            ' Under Xvfb no window manager makes a form active, so the watcher reads ACT!'s active MDI child.
            TheHost.Window.IsMdiContainer = True
            ' The window must be shown for its MDI children to become active.
            TheHost.Window.Show()
            Dim Seen As New List(Of Form)
            ' Reads the count under the same lock the handler takes, so a read never overlaps an
            ' add.
            Dim Count = Function()
                            SyncLock Seen
                                Return Seen.Count
                            End SyncLock
                        End Function
            Dim Watcher As New ACTWindowWatcher()
            ' The handler only records each window it is given; the order of Seen is the order of
            ' the events.
            AddHandler Watcher.ActiveWindowChanged, Sub(ByRef TheWindow As Form)
                                                        SyncLock Seen
                                                            Seen.Add(TheWindow)
                                                        End SyncLock
                                                    End Sub
            ' The names and captions are chosen so GetWhichWindow reads them as CreateNote and
            ' CreateHistory.
            Dim Note As New Form() With {.Name = "NuInsertNoteDialog", .Text = "Insert Note", .MdiParent = TheHost.Window}
            Dim History As New Form() With {.Name = "NuRecordHistoryDialog", .Text = "Record History", .MdiParent = TheHost.Window}
            ' The watcher starts polling; the first event is expected before any child is shown.
            Watcher.Start()
            Try
                ' The first pass finds no window yet and reports Nothing.
                Assert.True(PumpUntil(Function() Count() = 1))
                Assert.True(Watcher.IsRunning)
                ' Showing each child makes it the active MDI child, which should raise exactly one
                ' new event.
                Note.Show()
                Assert.True(PumpUntil(Function() Count() = 2))
                History.Show()
                Assert.True(PumpUntil(Function() Count() = 3))
                ' Pumps a while longer so any repeated event for the same window would show up in
                ' Seen.
                PumpUntil(Function() False, 100)
                Assert.Equal({Nothing, Note, History}, Seen)
                ' Maps the reported windows by name and caption: "Insert Note" gives CreateNote
                ' and "Record History" gives CreateHistory.
                Assert.Equal({ACTWindowWatcher.ACTWindow.CreateNote, ACTWindowWatcher.ACTWindow.CreateHistory}, {Watcher.GetWhichWindow(Seen(1)), Watcher.GetWhichWindow(Seen(2))})
            Finally
                ' Stop runs in Finally, so a failed assertion does not leave the watcher running
                ' after the test.
                Watcher.Stop()
                PumpUntil(Function() False, 100)
            End Try
            ' IsRunning turns False once stopped.
            Assert.False(Watcher.IsRunning)
            Seen.Clear()
            ' The active child changes after the stop, but no event may arrive.
            Note.Activate()
            PumpUntil(Function() False, 300)
            ' Confirms the change really happened, so the empty Seen below shows the watcher was
            ' stopped and not merely missed it.
            Assert.Same(Note, TheHost.Window.ActiveMdiChild)
            Assert.Empty(Seen)
        End Using
    End Sub

    <Fact>
    Public Sub WindowKindsByNameAndCaption()
        ' Each row is a form name and caption with the WindowType GetWindowType gives and the
        ' ACTWindow GetWhichWindow gives. CType(-1, WindowType) is what GetWindowType returns for
        ' names it does not map. For the note and history dialogs the caption decides the
        ' ACTWindow. A name in lower case matches nothing and falls back to MainWindow.
        For Each C In New(Name As String, Text As String, Type As WindowType, Which As ACTWindowWatcher.ACTWindow)() {
                ("AuthenticationForm", "", WindowType.LogIn, ACTWindowWatcher.ACTWindow.Login),
                ("NewDatabaseForm", "", WindowType.CreateDatabase, ACTWindowWatcher.ACTWindow.MainWindow),
                ("OpportunityDialog", "", WindowType.Opportunity, ACTWindowWatcher.ACTWindow.MainWindow),
                ("NuInsertNoteDialog", "Edit Note", WindowType.Note, ACTWindowWatcher.ACTWindow.EditNote),
                ("NuInsertNoteDialog", "Note", WindowType.Note, ACTWindowWatcher.ACTWindow.MainWindow),
                ("NuRecordHistoryDialog", "Record History", WindowType.History, ACTWindowWatcher.ACTWindow.CreateHistory),
                ("NuRecordHistoryDialog", "Edit History", WindowType.History, ACTWindowWatcher.ACTWindow.EditHistory),
                ("SchedDialogOwnerEdit", "", WindowType.Activity, ACTWindowWatcher.ACTWindow.ScheduleActivity),
                ("AlarmListNonModalDialog", "", CType(-1, WindowType), ACTWindowWatcher.ACTWindow.Alarms),
                ("ActApplication", "", CType(-1, WindowType), ACTWindowWatcher.ACTWindow.MainWindow),
                ("nuinsertnotedialog", "Insert Note", CType(-1, WindowType), ACTWindowWatcher.ACTWindow.MainWindow)}
            ' Each form is disposed after its row is checked.
            Using Window As New Form() With {.Name = C.Name, .Text = C.Text}
                Assert.Equal(C.Type, GetWindowType(Window))
                Assert.Equal(C.Which, New ACTWindowWatcher().GetWhichWindow(Window))
            End Using
        Next
    End Sub
End Class
