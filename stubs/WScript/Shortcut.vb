' A stand-in for the shortcut object of Windows Script Host's WScript.Shell (CreateShortcut).
' Save writes a plain text file, not a real Windows .lnk.

Namespace WScript

    ''' <summary>A shortcut to TargetPath, saved at FullName.</summary>
    Public Class Shortcut

        Public ReadOnly FullName As String
        Public TargetPath As String = ""
        Public WorkingDirectory As String = ""
        ''' <summary>1 normal, 3 maximized, 7 minimized (4 as the plug-in sets it).</summary>
        Public WindowStyle As Integer = 1

        Friend Sub New(ByVal PathLink As String)
            FullName = PathLink
        End Sub

        ''' <summary>Writes the shortcut file as lines "Name=value".</summary>
        Public Sub Save()
            IO.File.WriteAllText(FullName, "[Shortcut]" & vbCrLf & "TargetPath=" & TargetPath & vbCrLf &
                                 "WorkingDirectory=" & WorkingDirectory & vbCrLf & "WindowStyle=" & WindowStyle & vbCrLf)
        End Sub

    End Class

End Namespace
