''' <summary>
''' The class that ACT! calls when it loads and unloads the plug-in: it hands the host's window
''' and framework to the library.
''' </summary>
Public Class AddIn
    Implements Act.UI.IAddIn

    Public Sub OnLoad(ByVal Application As Act.UI.ActApplication) Implements Act.UI.IAddIn.OnLoad
        ACTAPP = Application
        ACTFM = Application.ActFramework
    End Sub

    Public Sub OnUnLoad() Implements Act.UI.IAddIn.OnUnLoad
        ACTAPP = Nothing
        ACTFM = Nothing
    End Sub
End Class
