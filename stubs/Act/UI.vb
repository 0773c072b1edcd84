' Stand-in for ACT!'s main window and add-in contract (the ACT! program cannot be had here): a plain
' window logged on to a database, with the current records and view that the host or a test sets.
Option Strict Off
Imports System.Windows.Forms
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups

Namespace Act.UI

    ''' <summary>What ACT! calls on a plug-in when it loads and unloads it.</summary>
    Public Interface IAddIn
        Sub OnLoad(application As ActApplication)
        Sub OnUnLoad()
    End Interface

    ''' <summary>A view that has selected contacts.</summary>
    Public Interface IProvideSelectedContacts
        Function GetSelectedContacts() As ContactList
    End Interface

    ''' <summary>A view that has a selected activity.</summary>
    Public Interface ISelectableActivityView
        ReadOnly Property SelectedActivity As Global.Act.Framework.Activities.Activity
    End Interface

    ''' <summary>A view of the window, named by its display name ("Contact Detail", "Task List", ...).</summary>
    Public Class ActView
        Private ReadOnly DisplayName As String

        Public Sub New(interfaceDisplayName As String)
            DisplayName = interfaceDisplayName
        End Sub

        Public Overridable Function InterfaceDisplayName() As String
            Return DisplayName
        End Function
    End Class

    ''' <summary>The current records and lists of the window.</summary>
    Public Class ApplicationState
        Public Property CurrentContact As Contact
        Public Property CurrentCompany As Company
        Public Property CurrentGroup As Group
        Public Property CurrentContactList As ContactList
        Public Property CurrentCompanyList As CompanyList
        Public Property CurrentGroupList As GroupList
    End Class

    ''' <summary>ACT!'s main window: logged on to the database, showing the user's own contact.</summary>
    Public Class ActApplication
        Inherits Form

        Public ReadOnly Property ActFramework As Global.Act.Framework.ActFramework
        Public ReadOnly Property ApplicationState As New ApplicationState
        ''' <summary>The view shown (Nothing until the host sets one).</summary>
        Public Property CurrentView As ActView

        Public Sub New(databaseFile As String, userLogOn As String)
            Name = "ActApplication"
            Text = "ACT!"
            ActFramework = New Global.Act.Framework.ActFramework()
            ActFramework.LogOn(databaseFile, userLogOn)
            ApplicationState.CurrentContact = ActFramework.Contacts.GetContactsByID(Nothing, {ActFramework.CurrentUser.MyRecord})(0)
        End Sub
    End Class

End Namespace
