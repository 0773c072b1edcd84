Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' The library keeps the host's framework and window in module fields, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does ACT!'s part for a test, as the example host does: the ACT! stand-in window logged on to
''' a fresh copy of the sample database, and the plug-in loaded through OnLoad.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Window As Act.UI.ActApplication
    Private ReadOnly PlugIn As Act.UI.IAddIn = New ActivityPrint.AddIn()

    Public Sub New()
        Window = New Act.UI.ActApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleDatabase.xml"), "chris")
        PlugIn.OnLoad(Window)
    End Sub

    Public ReadOnly Property Framework As Act.Framework.ActFramework
        Get
            Return Window.ActFramework
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        PlugIn.OnUnLoad()
        Window.Dispose()
    End Sub

    ''' <summary>Runs the action, clicking away every message box it shows; returns their texts.</summary>
    Public Shared Function Dismissed(ByVal Action As Action) As List(Of String)
        Dim Texts As New List(Of String)
        Dim Clicker As New Timer() With {.Interval = 50}
        AddHandler Clicker.Tick, Sub()
                                     For Each Box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                         Texts.Add(CStr(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box)))
                                         Box.Close()
                                     Next
                                 End Sub
        Clicker.Start()
        Try
            Action()
        Finally
            Clicker.Stop()
            Clicker.Dispose()
        End Try
        Return Texts
    End Function
End Class
