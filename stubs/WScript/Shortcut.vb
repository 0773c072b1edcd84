' A stand-in for the shortcut object of Windows Script Host's WScript.Shell (CreateShortcut).
' Save writes a plain text file, not a real Windows .lnk.

Namespace WScript

    ''' <summary>A shortcut to TargetPath, saved at the path given to CreateShortcut.</summary>
    Public Class Shortcut

        Private ReadOnly PathLink As String
        Public TargetPath As String = ""
        Public WorkingDirectory As String = ""
        ''' <summary>The window style number the target opens with; only written down here.</summary>
        Public WindowStyle As Integer = 1

        Friend Sub New(ByVal PathLink As String)
            Me.PathLink = PathLink
        End Sub

        ''' <summary>Writes the shortcut file as lines "Name=value".</summary>
        Public Sub Save()
            IO.File.WriteAllText(PathLink, "[Shortcut]" & vbCrLf & "TargetPath=" & TargetPath & vbCrLf &
                                 "WorkingDirectory=" & WorkingDirectory & vbCrLf & "WindowStyle=" & WindowStyle & vbCrLf)
        End Sub

    End Class

End Namespace
