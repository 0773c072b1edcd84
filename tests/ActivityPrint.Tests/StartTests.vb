Imports Xunit

''' <summary>ACT! loads the plug-in.</summary>
Public Class StartTests
    <Fact>
    Public Sub OnLoadHandsTheHostsFrameworkAndWindowToTheLibrary()
        ' Creating a contact through the library works only because constructing the Host handed
        ' its framework to the library.
        Using TheHost As New Host()
            Dim Data As New ActivityPrint.ACTContact() With {.FullName = "Ann Lee"}
            Dim Created = ActivityPrint.ACTCreateContact(Data)
            Assert.Same(TheHost.Framework, ActivityPrint.ACTFMFunctions.ACTFM)
            Assert.Contains(Created, TheHost.Framework.Store.RecordsOf("Contact"))
            ' With the "Contact Detail" view current, ACTGetCurrentObject returns the window's
            ' current contact.
            TheHost.Window.CurrentView = New Act.UI.ActView("Contact Detail")
            Assert.Same(TheHost.Window.ApplicationState.CurrentContact, ActivityPrint.ACTGetCurrentObject())
        End Using
        ' Once the Host is disposed, both shared references the library holds are back to Nothing.
        Assert.Null(ActivityPrint.ACTFMFunctions.ACTFM)
        Assert.Null(ActivityPrint.ACT_Application.ACTAPP)
    End Sub
End Class
