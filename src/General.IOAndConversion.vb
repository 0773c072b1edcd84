Imports System.IO
Imports Act.Shared.Collections
Imports Act.Framework
Imports Act.Core
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Module General

#Region "IO"

    ''' <summary>
    ''' The name is the first 12 characters of MD5 of the current tick count, so two calls within
    ''' the same tick get the same name.
    ''' </summary>
    Friend Function GetTempFileName( _
      ByVal Extension As String) As String
        'Create a file name
        Dim Path As String = System.IO.Path.GetTempPath
        ' Adds a backslash only when the temp path lacks one, so there is never a doubled
        ' separator.
        If Mid(Path, Len(Path), 1) = "\" Then
            Path = Path & Mid(MD5(Now.Ticks.ToString), 1, 12)
        Else
            Path = Path & "\" & Mid(MD5(Now.Ticks.ToString), 1, 12)
        End If
        ' Accepts the extension with or without a leading dot: "pdf" and ".pdf" both end the name
        ' in ".pdf".
        If Mid(Extension, 1, 1) = "." Then
            Path = Path & Extension
        Else
            Path = Path & "." & Extension
        End If
        Return Path

    End Function

    ''' <summary>
    ''' Never throws. Any failure, including in SourceExists, is swallowed and the message is lost.
    ''' </summary>
    Friend Sub CreateEventLog( _
      ByVal AppName As String, _
      ByVal Message As String, _
      ByVal Type As EventLogEntryType)
        'Try to split the eventlog creation and logging 
        'process up in such a way that this is less likely 
        'to cause an additional error...

        Try
            'Create a log entry
            Dim Exists As Boolean = False

            If Not EventLog.SourceExists(AppName) Then
                Try
                    ' If the source cannot be created, the entry goes to the "WMI" source instead.
                    EventLog.CreateEventSource(AppName, "Application")
                    Exists = True
                Catch ex As Exception
                    'Catch an error in its own right but do nothing...
                End Try
                'Just write to the WMI eventlog if we are unsure.
                'This still means that we can recover the message 
                'later using a tool like Client Spy.
                If Not Exists Then
                    AppName = "WMI"
                    Exists = True
                End If
            Else
                Exists = True
            End If

            If Exists Then
                EventLog.WriteEntry(AppName, Message, Type)
            End If
            Exit Sub

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Type Conversion"

    Friend Function GType(ByVal Input As Object, ByVal Type As Type) As Object

        If Input Is Nothing Then Return Nothing
        If Input Is DBNull.Value Then Return Nothing
        ' The narrower integer widths are returned as an Integer through CInt, Int64 as a Long.
        If Type.Name = "Integer" Or Type.Name = "Int16" Or Type.Name = "Int32" Then
            Return CInt(GVal(Input))
        ElseIf Type.Name = "Int64" Then
            Return CLng(GVal(Input))
        ElseIf Type.Name = "String" Then
            Return GStr(Input)
        ElseIf Type.Name = "Single" Or Type.Name = "Double" Or Type.Name = "Decimal" Then
            Return GVal(Input)
        ElseIf Type.Name = "Date" Or Type.Name = "DateTime" Then
            Dim InputText As String = GStr(Input)
            ' Empty text or a bare midnight time counts as no date and returns Nothing.
            If InputText = "" Or InputText = "12:00:00 AM" Then
                Return Nothing
            Else
                Return GDate(Input)
            End If
        Else
            Return GStr(Input)
        End If

    End Function

    Friend Function GBool(ByVal Input As Object) As Boolean
        If TypeOf Input Is DBNull Then Return False
        If TypeOf Input Is Boolean Then Return CBool(Input)
        If Input Is Nothing Then Return False
        ' Zero and negative numbers of any numeric type are False.
        If TypeOf Input Is Integer Or TypeOf Input Is Long Or TypeOf Input Is Short Or TypeOf Input Is Byte Or _
            TypeOf Input Is Decimal Or TypeOf Input Is Double Or TypeOf Input Is Single Then
            If CDbl(Input) <= 0 Then
                Return False
            Else
                Return True
            End If
        End If

        ' Other values with no Trim member throw here and return False.
        Try
            If Input.Trim.ToString = "1" Then Return True
            ' These are prefix matches, so "yes please" and "TRUE-ish" count as True.
            If UCase(Mid(Input.Trim.ToString, 1, 3)) = "YES" Then Return True
            If UCase(Mid(Input.Trim.ToString, 1, 4)) = "TRUE" Then Return True
            If UCase(Mid(Input.Trim.ToString, 1, 8)) = "VERIFIED" Then Return True
            If Len(Input.Trim.ToString) = 1 And UCase(Input.Trim.ToString) = "Y" Then Return True
            If Len(Input.Trim.ToString) = 1 And UCase(Input.Trim.ToString) = "T" Then Return True
            If Len(Input.Trim.ToString) = 1 And UCase(Input.Trim.ToString) = "X" Then Return True
            If Len(Input.Trim.ToString) = 2 And UCase(Input.Trim.ToString) = "ON" Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Module
