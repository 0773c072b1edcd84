Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Does ACT!'s part and no more: opens the ACT! stand-in window logged on to the sample database,
''' loads the plug-in, shows the window and unloads the plug-in when the window closes.
''' </summary>
Module Program
    Sub Main()
        Dim database As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleDatabase.xml")
        Dim window As New Act.UI.ActApplication(database, "chris")
        Dim plugIn As Act.UI.IAddIn = New ActivityPrint.AddIn()
        plugIn.OnLoad(window)
        Application.Run(window)
        plugIn.OnUnLoad()
    End Sub
End Module
