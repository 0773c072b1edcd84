Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Module General

#Region "Text"

    ''' <summary>
    ''' The text of Input; "" for Nothing and DBNull.
    ''' </summary>
    Friend Function GStr(ByVal Input As Object) As String
        If Input Is Nothing OrElse TypeOf Input Is DBNull Then Return ""
        Return Input.ToString
    End Function

    ''' <summary>
    ''' The number at the start of Input's text, like Val: "12.5 kg" gives 12.5, "2020-01-02" gives
    ''' 2020. 0 when the text does not start with a number (or it is too big for a Decimal).
    ''' </summary>
    Friend Function GVal(ByVal Input As Object) As Decimal
        Dim Result As Decimal
        Dim Number As Match = Regex.Match(Convert.ToString(Input, CultureInfo.InvariantCulture), "^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?")
        If Number.Success Then Decimal.TryParse(Number.Value, NumberStyles.Float, CultureInfo.InvariantCulture, Result)
        Return Result
    End Function

    ''' <summary>
    ''' True when Find occurs in Text, ignoring case.
    ''' </summary>
    Friend Function IsInStr(ByVal Text As String, ByVal Find As String) As Boolean
        Return InStr(1, Text, Find, CompareMethod.Text) > 0
    End Function

    ''' <summary>
    ''' Only the digits of Input, plus the decimal point, minus sign or comma when the matching flag
    ''' is set: JustNumbers("-1,234.5 kg", True, False, False) gives "1234.5".
    ''' </summary>
    Friend Function JustNumbers(ByVal Input As String, ByVal KeepDecimalPoint As Boolean, ByVal KeepMinusSign As Boolean, ByVal KeepComma As Boolean) As String
        If Input Is Nothing Then Return ""
        If Not (KeepDecimalPoint Or KeepMinusSign Or KeepComma) Then Return NumberRegex.Replace(Input, "")
        Return Regex.Replace(Input, "[^\d" & If(KeepDecimalPoint, ".", "") & If(KeepComma, ",", "") & If(KeepMinusSign, "-", "") & "]", "")
    End Function

    ''' <summary>
    ''' The MD5 digest of Input's UTF-8 bytes as 32 lower-case hex digits.
    ''' </summary>
    Friend Function MD5(ByVal Input As String) As String
        Using Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return ByteArrayToHexString(Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Input)))
        End Using
    End Function

    ''' <summary>
    ''' Bytes as lower-case hex text, two digits a byte.
    ''' </summary>
    Friend Function ByteArrayToHexString(ByVal Bytes As Byte()) As String
        Return BitConverter.ToString(Bytes).Replace("-", "").ToLowerInvariant
    End Function

    ''' <summary>
    ''' Input as ASCII-safe text: the hex digits of its UTF-8 bytes. DecodeHex reverses it.
    ''' </summary>
    Friend Function EncodeHex(ByVal Input As String) As String
        Return ByteArrayToHexString(System.Text.Encoding.UTF8.GetBytes(Input))
    End Function

    ''' <summary>
    ''' The text that EncodeHex turned into Input.
    ''' </summary>
    Friend Function DecodeHex(ByVal Input As String) As String
        Dim Bytes(Input.Length \ 2 - 1) As Byte
        For i As Integer = 0 To Bytes.Length - 1
            Bytes(i) = Convert.ToByte(Input.Substring(i * 2, 2), 16)
        Next
        Return System.Text.Encoding.UTF8.GetString(Bytes)
    End Function

    ''' <summary>
    ''' The length of time that Input gives, as an ISO 8601 duration ("P1DT2H30M", "PT15M") or as
    ''' [d.]hh:mm[:ss] ("1.02:30:00", "00:15").
    ''' </summary>
    Friend Function ParseDuration(ByVal Input As String) As TimeSpan
        Input = Input.Trim
        If Input.StartsWith("P") Then Return Xml.XmlConvert.ToTimeSpan(Input)
        Return TimeSpan.Parse(Input, CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "Streams and files"

    ''' <summary>
    ''' A stream, positioned at its start, that holds Input as UTF-8 (the encoding XML readers
    ''' assume when the text declares none).
    ''' </summary>
    Friend Function StringToStream(ByVal Input As String) As Stream
        Return New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Input))
    End Function

    ''' <summary>
    ''' All the text of Stream, read from its start whatever its position.
    ''' </summary>
    Friend Function StreamToString(ByVal Stream As Stream) As String
        Stream.Position = 0
        Return New StreamReader(Stream).ReadToEnd
    End Function

    ''' <summary>
    ''' True when another process holds the file so that it cannot be opened alone; False for a
    ''' file that does not exist.
    ''' </summary>
    Friend Function IsFileInUse(ByVal FilePath As String) As Boolean
        If Not File.Exists(FilePath) Then Return False
        Try
            Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The file name with its extension: "C:\Docs\a.txt" gives "a.txt".
    ''' </summary>
    Friend Function JustTheFilename(ByVal FilePath As String) As String
        Return FilePath.Substring(FilePath.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    ''' <summary>
    ''' The extension without its dot: "C:\Docs\a.txt" gives "txt"; "" when there is none.
    ''' </summary>
    Friend Function JustTheExtension(ByVal FilePath As String) As String
        Dim Name As String = JustTheFilename(FilePath)
        If Not Name.Contains(".") Then Return ""
        Return Name.Substring(Name.LastIndexOf("."c) + 1)
    End Function

    ''' <summary>
    ''' The folder that holds the file: "C:\Docs\a.txt" gives "C:\Docs"; "" for a bare name.
    ''' </summary>
    Friend Function JustTheFolder(ByVal FilePath As String) As String
        Return FilePath.Substring(0, Math.Max(FilePath.LastIndexOfAny({"\"c, "/"c}), 0))
    End Function

#End Region

    ''' <summary>
    ''' A window's handle and caption.
    ''' </summary>
    Friend Class Window
        Friend Handle As Long
        Friend Title As String

        Friend Sub New(ByVal hwnd As Long, ByVal Title As String)
            Handle = hwnd
            Me.Title = Title
        End Sub
    End Class

End Module
