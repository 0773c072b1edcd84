' A stand-in for Windows Script Host's WScript.Shell, for machines without COM. Mono's
' CreateObject("WScript.Shell") finds this class by its ProgId in the folder of the calling
' assembly or the application; on Windows, CreateObject still gets the real COM object.

Imports System.Runtime.InteropServices

Namespace WScript

    ''' <summary>The members of WScript.Shell that the plug-in calls.</summary>
    <ProgId("WScript.Shell")>
    Public Class Shell

        ''' <summary>Returns the text with each %NAME% of a set environment variable replaced by its value.</summary>
        Public Function ExpandEnvironmentStrings(ByVal Text As String) As String
            Return Environment.ExpandEnvironmentVariables(Text)
        End Function

        ''' <summary>Builds a shortcut object for PathLink; nothing is written until its Save.</summary>
        Public Function CreateShortcut(ByVal PathLink As String) As Shortcut
            Return New Shortcut(PathLink)
        End Function

    End Class

End Namespace
