Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.IO

''' <summary>
''' Encrypts and decrypts strings and whole files with one shared RijndaelManaged instance, keyed
''' from the module-level IV and Key arrays. Each method reassigns IV and Key to that instance
''' before creating a transform, so edits to the arrays take effect on the next call. Strings become
''' bytes through the system default encoding, while cipher bytes travel as code page 1252 text,
''' optionally wrapped as hex through General. ReadEncryptedFile accepts both the raw and hex forms
''' that WriteEncryptedFile can produce. Decrypt and ReadEncryptedFile turn decryption failures into
''' empty results instead of exceptions.
''' </summary>
Module Encryption
    ''' <summary>
    ''' Sixteen bytes, matching the 128-bit block size RijndaelManaged uses by default; Key's 32
    ''' bytes select a 256-bit key.
    ''' </summary>
    Friend IV As Byte() = {&H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0}
    Friend Key As Byte() = {&H0, &H0, &H0, &H0, _
                            &H0, &H0, &H0, &H0, _
                            &H0, &H0, &H0, &H0, _
                            &H0, &H0, &H0, &H0, _
                            &H0, &H0, &H0, &H0, _
                            &H0, &H0, &H0, &H0, _
                            &H0, &H0, &H0, &H0, _
                            &H0, &H0, &H0, &H0}
    ''' <summary>
    ''' Shared by every method; no settings carry meaning between calls because each call resets IV
    ''' and Key first.
    ''' </summary>
    Dim RManaged As New RijndaelManaged

    ''' <summary>
    ''' Encrypt a string
    ''' </summary>
    ''' <param name="Input">The string to encrypt</param>
    ''' <param name="ASCIISafe">True or false to make the string ASCII safe (terminal escape)</param>
    ''' <returns>Encrypted string </returns>
    Friend Function Encrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String
        ' Decrypt reverses this with ByteArrayToString, which uses the same default encoding, so
        ' text round-trips on one machine.
        Dim ByteContents As Byte() = StringToByteArray(Input)
        RManaged.IV = IV
        RManaged.Key = Key
        Dim EncryptorTransform As ICryptoTransform = RManaged.CreateEncryptor
        Dim ByteReturn() As Byte
        ' Default PKCS7 padding rounds the output up to the next multiple of 16 bytes: 5 input
        ' bytes give 16, and 16 give 32.
        ByteReturn = EncryptorTransform.TransformFinalBlock(ByteContents, 0, ByteContents.Length)
        ' Code page 1252 gives every cipher byte its own character, so Decrypt gets the same bytes back.
        Dim ReturnVal As String = System.Text.Encoding.GetEncoding(1252).GetString(ByteReturn)
        ' Text produced with ASCIISafe must be passed to Decrypt with ASCIISafe set too.
        If ASCIISafe Then
            Return General.EncodeHex(ReturnVal)
        Else
            Return ReturnVal
        End If
    End Function

    ''' <summary>
    ''' Decrypt a string
    ''' </summary>
    ''' <param name="Input">A string to decrypt</param>
    ''' <param name="ASCIISafe">Is the string encoded ascii safe</param>
    ''' <returns>A decrypted string or "" if failed</returns>
    Friend Function Decrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String
        Try
            If ASCIISafe Then
                ' Hex is undone before the 1252 conversion, the reverse of Encrypt's order.
                Input = General.DecodeHex(Input)
            End If
            Dim ByteContents As Byte() = System.Text.Encoding.GetEncoding(1252).GetBytes(Input)
            RManaged.IV = IV
            RManaged.Key = Key
            Dim DecryptorTransform As ICryptoTransform = RManaged.CreateDecryptor
            Dim ByteReturn() As Byte
            ' Bad padding, such as truncated or altered cipher text, throws here and lands in the
            ' Catch below.
            ByteReturn = DecryptorTransform.TransformFinalBlock(ByteContents, 0, ByteContents.Length)
            Return ByteArrayToString(ByteReturn)
        Catch ex As Exception
            ' Encrypting an empty string also decrypts to "", so callers cannot tell that case
            ' from a failure.
            Return ""
        End Try
    End Function
    Private Function StrRev(ByVal Input As String) As String
        Dim Counter As Integer
        Dim ReturnVal As String = ""
        For Counter = Len(Input) To 1 Step -1
            ReturnVal = ReturnVal + Mid(Input, Counter, 1)
        Next
        Return ReturnVal
    End Function
    Private Function ByteArrayToString(ByVal arrInput() As Byte) As String
        Return System.Text.Encoding.Default.GetString(arrInput)
    End Function
    Private Function StringToByteArray(ByVal Input As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(Input)
    End Function
    Friend Function ReadEncryptedFile(ByVal Path As String) As Byte()
        ' This sits outside the Try, so a missing or unreadable file throws to the caller rather
        ' than returning an empty array.
        Dim arrBytes As Byte() = File.ReadAllBytes(Path)
        Try
            Dim ByteContents As Byte() = arrBytes
            Dim DecryptorTransform As ICryptoTransform
            Dim ByteReturn() As Byte = Nothing
            RManaged.IV = IV
            RManaged.Key = Key
            DecryptorTransform = RManaged.CreateDecryptor
            Try
                ByteReturn = DecryptorTransform.TransformFinalBlock(ByteContents, 0, ByteContents.Length)
            Catch ex As Exception
                Try
                    ' A file written ASCII-safe holds the cipher bytes as hex text.
                    ByteContents = System.Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary.Parse(ByteArrayToString(arrBytes)).Value
                    ' A fresh decryptor: the failed attempt above leaves the first one mid-stream.
                    DecryptorTransform = RManaged.CreateDecryptor
                    ByteReturn = DecryptorTransform.TransformFinalBlock(ByteContents, 0, ByteContents.Length)
                Catch exx As Exception
                    ' The rethrow reaches the outer Catch, so a file that fails both as raw bytes
                    ' and as hex yields an empty array.
                    Throw
                End Try
            End Try
            Return ByteReturn
        Catch ex As Exception
            Return New Byte() {}
        End Try
    End Function

    Friend Function WriteEncryptedFile(ByVal Path As String, ByVal Contents As Byte(), ByVal ASCIISafe As Boolean) As Boolean
        RManaged.IV = IV
        RManaged.Key = Key
        Dim EncryptorTransform As ICryptoTransform = RManaged.CreateEncryptor
        Dim ByteReturn() As Byte
        ByteReturn = EncryptorTransform.TransformFinalBlock(Contents, 0, Contents.Length)
        If ASCIISafe Then
            ' The hex text is stored as bytes in the default encoding, which ReadEncryptedFile's
            ' fallback reads back.
            ByteReturn = StringToByteArray(General.ByteArrayToHexString(ByteReturn))
        End If
        Dim Written As Boolean = False
        ' Only the in-use branch swallows write errors; a failing delete or write in the first
        ' branch throws to the caller.
        If Not General.IsFileInUse(Path) Then
            File.Delete(Path)
            File.WriteAllBytes(Path, ByteReturn)
            Written = True
        Else
            Try
                File.WriteAllBytes(Path, ByteReturn)
                Written = True
            Catch ex As Exception

            End Try
        End If
        Return Written
    End Function
End Module
