Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
'This file contains methods that are general enough that any app launching the core DLL should have access to them without the reference

Partial Public Module General

#Region "Native Methods"
    <DllImport("wininet.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function InternetGetConnectedState(ByRef lpdwFlags As Integer, _
     ByVal dwReserved As Integer) As Boolean
    End Function

    <DllImport("Wininet.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function InternetDial(ByVal hwndParent As IntPtr, _
     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszConnectoid As String, _
     ByVal dwFlags As Integer, ByRef lpdwConnection As Integer, ByVal dwReserved As Integer) As Integer
    End Function

    <DllImport("Wininet.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function InternetHangUp(ByVal lpdwConnection As Integer, ByVal dwReserved As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("uxtheme", _
    CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetCurrentThemeName(ByVal stringThemeName As System.Text.StringBuilder, _
    ByVal lengthThemeName As Integer, ByVal stringColorName As System.Text.StringBuilder, _
    ByVal lengthColorName As Integer, ByVal stringSizeName As System.Text.StringBuilder, _
    ByVal lengthSizeName As Integer) As Integer
    End Function

    <DllImport("user32", EntryPoint:="GetWindowTextA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetWindowText(ByVal hwnd As Int32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, ByVal cch As Int32) As Int32
    End Function

    <DllImport("user32", EntryPoint:="GetWindowTextLengthA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetWindowTextLength(ByVal hwnd As Int32) As Int32
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function EnumWindows(ByVal x As MyDelegateCallBack, ByVal y As Int32) As Int32
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function EnumChildWindows(ByVal hWndParent As IntPtr, ByVal lpEnumFunc As MyDelegateCallBack, ByVal lParam As Int64) As Int64
    End Function


    Private Delegate Function MyDelegateCallBack(hwnd As Int32, y As Int32) As Int32

    <DllImport("user32", CharSet:=CharSet.Auto, ExactSpelling:=False, SetLastError:=True)> _
    Private Function FindWindow(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpClassName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpWindowName As String) As Int64
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessId As Int32) As Int32
    End Function

    <DllImport("kernel32", EntryPoint:="GetDiskFreeSpaceExA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetDiskFreeSpaceEx(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Int64, ByRef lpTotalNumberOfBytes As Int64, ByRef lpTotalNumberOfFreeBytes As Int64) As Int64
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Sub mouse_event(ByVal dwFlags As Int32, ByVal dx As Int32, ByVal dy As Int32, ByVal cButtons As Int32, ByVal dwExtraInfo As Int32)
    End Sub

    Private Const SM_REMOTESESSION As Long = &H1000&
    Private Const MOUSEEVENTF_ABSOLUTE As Long = &H8000
    Private Const MOUSEEVENTF_LEFTDOWN As Long = &H2
    Private Const MOUSEEVENTF_LEFTUP As Long = &H4
    Private Const MOUSEEVENTF_MOVE As Long = &H1
    Private Const MOUSEEVENTF_MIDDLEDOWN As Long = &H20
    Private Const MOUSEEVENTF_MIDDLEUP As Long = &H40
    Private Const MOUSEEVENTF_RIGHTDOWN As Long = &H8
    Private Const MOUSEEVENTF_RIGHTUP As Long = &H10

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetKeyboardState(ByVal pbKeyState() As Byte) As Int64
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function GetSystemMetrics(ByVal smIndex As Integer) As Integer
    End Function

    <DllImport("gdi32", EntryPoint:="CreateDCA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function CreateDC(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDriverName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDeviceName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpOutput As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpInitData As String) As Int32
    End Function

    <DllImport("GDI32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function CreateCompatibleDC(ByVal hDC As Int32) As Int32
    End Function

    <DllImport("GDI32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function CreateCompatibleBitmap(ByVal hDC As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32) As Int32
    End Function

    <DllImport("GDI32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function SelectObject(ByVal hDC As Int32, ByVal hObject As Int32) As Int32
    End Function

    <DllImport("GDI32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function BitBlt(ByVal hDestDC As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hSrcDC As Int32, ByVal SrcX As Int32, ByVal SrcY As Int32, ByVal Rop As Int32) As Int32
    End Function

    <DllImport("GDI32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function DeleteObject(ByVal hObj As Int32) As Int32
    End Function

    <DllImport("GDI32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function DeleteDC(ByVal hDC As Int32) As Int32
    End Function

    Private Const SRCCOPY As Integer = &HCC0020

    <DllImport("advapi32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function RegCloseKey(ByVal hKey As Long) As Long
    End Function

    <DllImport("advapi32.dll", EntryPoint:="RegOpenKeyA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function RegOpenKey(ByVal hKey As Long, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSubKey As String, _
    ByVal phkResult As Long) As Long
    End Function

    <DllImport("advapi32.dll", EntryPoint:="RegOpenKeyExA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
   Private Function RegOpenKeyEx(ByVal hKey As IntPtr, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSubKey As String, _
    ByVal ulOptions As Integer, _
    ByVal samDesired As Integer, _
    ByRef phkResult As Integer) As Integer
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function RegCloseKey(ByVal hKey As IntPtr) As Integer
    End Function

    <DllImport("advapi32.dll", EntryPoint:="RegOpenKeyA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function RegOpenKey(ByVal hKey As Integer, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSubKey As String, _
    ByRef phkResult As IntPtr) As Integer
    End Function

    ' Declare WNetGetUniversalName() using  
    ' Ansi or Unicode as default. 
    <DllImport("mpr.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function WNetGetUniversalName( _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal lpLocalPath As String, _
                ByVal dwInfoLevel As INFO_LEVEL, _
                ByVal lpBuffer As IntPtr, _
                ByRef lpBufferSize As Integer _
                ) As Integer
    End Function
    Private Enum INFO_LEVEL
        Universal = 1
        Connection = 2
    End Enum
    Private Const REG_BINARY As Integer = 3
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const ERROR_SUCCESS As Integer = 0&
    Private Const ERROR_INVALID_PARAMETER As Integer = 135

    Private mlConnection As Integer

    Private Const REG_SZ As Integer = 1
    Private Const DELETE As Integer = &H10000
    Private Const READ_CONTROL As Integer = &H20000
    Private Const SYNCHRONIZE As Integer = &H100000
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    Private Const STANDARD_RIGHTS_READ As Integer = &H20000
    Private Const KEY_READ As Integer = &H20019
    Private Const KEY_QUERY_VALUE As Integer = &H1
    Private Const KEY_SET_VALUE As Integer = &H2
    Private Const KEY_CREATE_SUB_KEY As Integer = &H4
    Private Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
    Private Const KEY_NOTIFY As Integer = &H10
    Private Const KEY_CREATE_LINK As Integer = &H20
    Private Const KEY_WOW64_32KEY As Integer = &H200
    Private Const KEY_WOW64_64KEY As Integer = &H100
    Private Const NO_ERROR As Integer = 0
    Private Const ERROR_MORE_DATA As Integer = 234
    Private Const ERROR_NOT_CONNECTED As Integer = 2250
    Private Const UNIVERSAL_NAME_INFO_LEVEL As Integer = 1

    <DllImport("kernel32.dll", EntryPoint:="GetShortPathNameW", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True, ExactSpelling:=True)> _
    Private Function GetShortPathName(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef longPath As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal ShortPath As StringBuilder, <MarshalAs(UnmanagedType.U4)> ByVal bufferSize As Integer) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function GetAsyncKeyState(ByVal key As Windows.Forms.Keys) As Integer
    End Function

    Private Enum GetWindow_Cmd
        GW_HWNDFIRST = (0)
        GW_HWNDLAST = (1)
        GW_HWNDNEXT = (2)
        GW_HWNDPREV = (3)
        GW_OWNER = (4)
        GW_CHILD = (5)
    End Enum
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
   Private Function GetWindow(ByVal hWnd As IntPtr, _
    ByVal uCmd As GetWindow_Cmd) As IntPtr
    End Function
    Private Structure DLLVERSIONINFO
        Dim cbSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformID As Integer
    End Structure

    <DllImport("comctl32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function DllGetVersion(ByRef version As DLLVERSIONINFO) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="LoadLibraryA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function LoadLibrary(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef path As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetProcAddress(ByVal library As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef procName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function FreeLibrary(ByVal library As IntPtr) As Boolean
    End Function

    <DllImport("uxtheme.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function IsThemeActive() As Boolean
    End Function

    <DllImport("uxtheme.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function IsAppThemed() As Boolean
    End Function

    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True, SetLastError:=True)> _
    Friend Function SetWindowTheme(ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszSubAppName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszSubIdList As String) As Integer
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)> _
    Private Function RegQueryValueEx(ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData() As Byte, ByRef lpcbData As Integer) As Integer
    End Function

    <DllImport("kernel32", EntryPoint:="GetCommandLineA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetCommandLine() As String
    End Function

    <DllImport("user32", EntryPoint:="FindWindowA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function MyFindWindow(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpClassName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpWindowName As String) As Int32
    End Function

    <DllImport("kernel32", EntryPoint:="GetLongPathNameA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Function GetLongPathName(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszShortPath As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszLongPath As String, ByVal cchBuffer As Int64) As Int64
    End Function
#End Region

    Private LastWindow As String
    Private LastWindowHandle As IntPtr
    Friend ActiveWorkers As Integer 'count
    Friend HostResults As ArrayList
    Friend WindowNames As ArrayList
    Friend ChildWindows As ArrayList
    Friend ControlArray As New ArrayList
    Private NumberRegex As New System.Text.RegularExpressions.Regex("[^\d]")
    Private Code As String
    Friend MyRTB As New System.Windows.Forms.RichTextBox
    Private MyGR As System.Drawing.Graphics = Nothing
    Private ExistingRequests As New Dictionary(Of String, WebRequest)
    Private MyNumbersRegex As New System.Text.RegularExpressions.Regex("\d+", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)
    Private WithEvents wc As WebClient = Nothing

    Friend Function GetOldPass(ByVal MyDateInLocalTime As DateTime) As String
        Dim LeadingW() As String = {"Speedy", "Funny", "Laughing", "Happy", "Silly", "Foolish", "Elegant", "Strong", "Pretty", "Dangerous", "Fancy", "Handsome", "Goofy"}
        Dim TrailingW() As String = {"Mouse", "Kitten", "Puppy", "Elephant", "Lion", "Tiger", "Monkey", "Horse", "Pig", "Cow", "Butterfly", "Eagle", "Robin", "Bear", "Moose", "Deer", "Gorilla"}
        Dim CurDate As DateTime = CDate(MyDateInLocalTime.ToUniversalTime().ToShortDateString)
        Dim CurDateTicks As String = CurDate.Ticks
        Dim Sel As Integer = 0
        Dim Sel2 As Integer = 0
        Sel = Mid(CurDate.Ticks.ToString, Len(CurDateTicks) - 12, 3)
        Sel2 = Mid(CurDate.Ticks.ToString, Len(CurDateTicks) - 13, 3)
        Dim FirstWord As String = LeadingW(Sel Mod LeadingW.Length())
        Dim SecondWord As String = TrailingW(Sel2 Mod TrailingW.Length())
        Dim RetVal As String = FirstWord & " " & SecondWord
        Return RetVal
    End Function

    Friend Function GetCurrentPass() As String
        Dim LeadingW() As String = {"Speedy", "Funny", "Laughing", "Happy", "Silly", "Foolish", "Elegant", "Strong", "Pretty", "Dangerous", "Fancy", "Handsome", "Goofy"}
        Dim TrailingW() As String = {"Mouse", "Kitten", "Puppy", "Elephant", "Lion", "Tiger", "Monkey", "Horse", "Pig", "Cow", "Butterfly", "Eagle", "Robin", "Bear", "Moose", "Deer", "Gorilla"}
        Dim d1 As Date = Now.ToUniversalTime().ToShortDateString & " " & Now.ToUniversalTime().ToString("h:00 tt")  'Changing the hour component of the generated password ens up allowing the user to continue for one hour beyond the server password change to sync
        Dim d1Ticks As String = d1.Ticks
        Dim Sel As String = "0"
        Dim Sel2 As String = "0"
        Dim SelI As Integer = 0
        Dim SelI2 As Integer = 0
        SelI = Mid(d1.Ticks.ToString, Len(d1Ticks) - 11, 3)
        SelI2 = Mid(d1.Ticks.ToString, Len(d1Ticks) - 12, 3)
        Sel = JustNumbers(MD5(CStr(SelI)), False, False, False)
        Sel2 = JustNumbers(MD5(CStr(SelI2)), False, False, False)
        If Sel.Length > 8 Then Sel = Mid(Sel, Len(Sel) - 8, 8)
        If Sel2.Length > 8 Then Sel2 = Mid(Sel2, Len(Sel2) - 8, 8)
        SelI = GVal(Sel)
        SelI2 = GVal(Sel2)
        Dim FirstWord As String = LeadingW(SelI Mod LeadingW.Length())
        Dim SecondWord As String = TrailingW(SelI2 Mod TrailingW.Length())
        Dim RetVal As String = FirstWord & " " & SecondWord
        Return RetVal
    End Function

    Friend Function GetPassForDate(ByVal MyDateInLocalTime As DateTime) As String
        Dim LeadingW() As String = {"Speedy", "Funny", "Laughing", "Happy", "Silly", "Foolish", "Elegant", "Strong", "Pretty", "Dangerous", "Fancy", "Handsome", "Goofy"}
        Dim TrailingW() As String = {"Mouse", "Kitten", "Puppy", "Elephant", "Lion", "Tiger", "Monkey", "Horse", "Pig", "Cow", "Butterfly", "Eagle", "Robin", "Bear", "Moose", "Deer", "Gorilla"}
        Dim d1 As Date = MyDateInLocalTime.ToUniversalTime().ToShortDateString & " " & MyDateInLocalTime.ToUniversalTime().ToString("h:00 tt")  'Changing the hour component of the generated password ens up allowing the user to continue for one hour beyond the server password change to sync
        Dim d1Ticks As String = d1.Ticks
        Dim Sel As String = "0"
        Dim Sel2 As String = "0"
        Dim SelI As Integer = 0
        Dim SelI2 As Integer = 0
        SelI = Mid(d1.Ticks.ToString, Len(d1Ticks) - 11, 3)
        SelI2 = Mid(d1.Ticks.ToString, Len(d1Ticks) - 12, 3)
        Sel = JustNumbers(MD5(CStr(SelI)), False, False, False)
        Sel2 = JustNumbers(MD5(CStr(SelI2)), False, False, False)
        If Sel.Length > 8 Then Sel = Mid(Sel, Len(Sel) - 8, 8)
        If Sel2.Length > 8 Then Sel2 = Mid(Sel2, Len(Sel2) - 8, 8)
        SelI = GVal(Sel)
        SelI2 = GVal(Sel2)
        Dim FirstWord As String = LeadingW(SelI Mod LeadingW.Length())
        Dim SecondWord As String = TrailingW(SelI2 Mod TrailingW.Length())
        Dim RetVal As String = FirstWord & " " & SecondWord
        Return RetVal
    End Function
    Friend Function EnumOutput(ByVal hwnd As Int32, ByVal lParam As Int32) As Boolean
        Dim WindowTitle As String
        WindowTitle = Space(GetWindowTextLength(hwnd) + 1)
        GetWindowText(hwnd, WindowTitle, GetWindowTextLength(hwnd) + 1)
        WindowNames.Add(New ActivityPrint.General.Window(hwnd, Trim(WindowTitle)))
        Return True
    End Function

    Friend Function EnumChildProc(ByVal hwnd As Int64, ByVal lParam As Int64) As Int64
        Dim sChild As String = Space(GetWindowTextLength(hwnd) + 1)
        GetWindowText(hwnd, sChild, Len(sChild))
        sChild = Left(sChild, (Len(sChild) - 1))
        If sChild <> "" Then
            ChildWindows.Add(New ActivityPrint.General.Window(hwnd, sChild))
        End If
        Return 1
    End Function

    Private Function ValidCertificateCallback(ByVal sender As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, _
     ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
     ByVal errors As System.Net.Security.SslPolicyErrors) As Boolean
        Return errors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>Concatenates the values of a particular column from a data table</summary>
    Friend Function ConcatDTCol(ByRef Table As DataTable, ByVal ColName As String, Optional ByVal ForSQL As Boolean = False, Optional ByVal Separator As String = "; ") As String
        Dim RetVal As New Text.StringBuilder
        Dim i As Integer
        If ForSQL = False Then
            If Table.Rows.Count > 0 Then
                RetVal.Append(Table.Rows(0).Item(ColName))
                For i = 1 To Table.Rows.Count - 1
                    RetVal.Append(Separator & GStr(Table.Rows(i).Item(ColName)))
                Next
            End If
        Else
            RetVal.Append("(")
            If Table.Rows.Count > 0 Then
                RetVal.Append("'")
                RetVal.Append(Convert.ToString(Table.Rows(0).Item(ColName)).Replace("'", "''"))
                RetVal.Append("'")
                For i = 1 To Table.Rows.Count - 1
                    RetVal.Append(", '")
                    RetVal.Append(Convert.ToString(Table.Rows(i).Item(ColName)).Replace("'", "''"))
                    RetVal.Append("'")
                Next
            End If
            RetVal.Append(")")
        End If
        Return RetVal.ToString
    End Function

    Friend Function GetObjectXML(ByRef [Object] As Object, Optional ByVal NameMap As List(Of String()) = Nothing) As String
        Dim MySer As New Xml.Serialization.XmlSerializer([Object].GetType())
        Dim MyMS As New MemoryStream
        MySer.Serialize(MyMS, [Object])
        Dim RetVal As String = StreamToString(MyMS)
        If NameMap IsNot Nothing Then
            For x As Integer = 0 To NameMap.Count - 1
                Dim MyRegex As New System.Text.RegularExpressions.Regex("(?<=\<\/?)" & NameMap(x)(0) & "(?=[\>\s]{1})", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                RetVal = MyRegex.Replace(RetVal, NameMap(x)(1))
            Next
        End If
        Return RetVal
    End Function
End Module
