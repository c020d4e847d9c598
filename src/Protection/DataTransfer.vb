' Moves data between plain text and an encrypted form through the Crypto class, with files or
' Base64 strings on the other side, and also uploads files over HTTP and handles simple file-name
' chores. EncryptFile and EncryptStringToFile write raw encrypted bytes, which DecryptFile and
' DecryptFileReturnString read back. EncryptString and DecryptString form a matching pair for
' Base64 text. All text is handled as UTF-8 on both sides, so the same key round-trips the same
' characters. Every method except StripFileNameFromFolder rethrows exceptions after its Try, so
' the Boolean results report only the cases each method checks itself.
Imports System.IO
Imports System.Text
Imports System.Net

Namespace Protection
Public Class DataTransfer
    ''' <summary>
    ''' Reads Filename1 as text, encrypts its UTF-8 bytes with EncryptionKey and writes the result
    ''' to Filename2, which is created or overwritten.
    ''' </summary>
    Public Shared Function EncryptFile(ByVal Filename1 As String, ByVal Filename2 As String, ByVal EncryptionKey As String) As Boolean
        Dim Status As Boolean = False
        Dim myData As String = ""
        Dim myEncoding As New UTF8Encoding()
        Try
            ' A missing source file gives False rather than an exception.
            If File.Exists(Filename1) = False Then
                Return False
            End If
            Dim myReader As StreamReader = New StreamReader(Filename1)
            myData = myReader.ReadToEnd()
            myReader.Close()
            ' The text is re-encoded as UTF-8 before encryption, so DecryptFile and
            ' DecryptFileReturnString must decode the result as UTF-8.
            Dim myByte() As Byte = Crypto.Encrypt(EncryptionKey, myEncoding.GetBytes(myData))
            Dim myStream As FileStream = New FileStream(Filename2, FileMode.Create)
            Dim myWriter As BinaryWriter = New BinaryWriter(myStream)
            ' BinaryWriter.Write of a byte array writes the bytes with no length prefix, so the
            ' decrypt methods can treat the whole file as ciphertext.
            myWriter.Write(myByte)
            myWriter.Close()
            myStream.Close()
            Status = True
        Catch e As Exception
            Throw
        End Try
        Return Status
    End Function

    Public Shared Function EncryptStringToFile(ByVal Filename As String, ByVal FileContents As String, ByVal EncryptionKey As String) As Boolean
        Dim Status As Boolean = False
        Dim myEncoding As New UTF8Encoding()
        Try
            ' The old file is removed first, although FileMode.Create below would also truncate
            ' it.
            If File.Exists(Filename) = True Then
                File.Delete(Filename)
            End If
            Dim myByte() As Byte = Crypto.Encrypt(EncryptionKey, myEncoding.GetBytes(FileContents))
            Dim myStream As FileStream = New FileStream(Filename, FileMode.Create)
            Dim myWriter As BinaryWriter = New BinaryWriter(myStream)
            myWriter.Write(myByte)
            myWriter.Close()
            myStream.Close()
            Status = True
        Catch e As Exception
            Throw
        End Try
        Return Status
    End Function

    Public Shared Function EncryptString(ByVal InputString As String, ByVal EncryptionKey As String) As String
        Dim EncodedString As String
        Dim myEncoding As New UTF8Encoding()
        Try
            Dim myByte() As Byte = Crypto.Encrypt(EncryptionKey, myEncoding.GetBytes(InputString))
            ' Base64 keeps the encrypted bytes safe to store or send as text. DecryptString
            ' reverses these steps in the opposite order.
            EncodedString = Convert.ToBase64String(myByte)
        Catch e As Exception
            Throw
        End Try
        Return EncodedString
    End Function

    Public Shared Function DecryptString(ByVal InputString As String, ByVal EncryptionKey As String) As String
        Dim DecodedString As String
        Dim myEncoding As New UTF8Encoding()
        Try
            ' Input that is not valid Base64 throws a FormatException here, and the Catch rethrows
            ' it to the caller.
            Dim myByte() As Byte = Crypto.Decrypt(EncryptionKey, Convert.FromBase64String(InputString))
            DecodedString = myEncoding.GetString(myByte, 0, myByte.Length)
        Catch e As Exception
            Throw
        End Try
        Return DecodedString
    End Function

    Public Shared Function DecryptFile(ByVal Filename1 As String, ByVal Filename2 As String, ByVal EncryptionKey As String) As Boolean
        Dim Status As Boolean = False
        Dim myEncoding As New UTF8Encoding()
        Try
            If File.Exists(Filename1) = False Then
                Return False
            End If
            Dim myData() As Byte
            Using myStream As FileStream = New FileStream(Filename1, FileMode.Open)
                Dim myReader As BinaryReader = New BinaryReader(myStream)
                ' The whole file is read in one call, so the ciphertext must match exactly what
                ' the encrypt methods wrote.
                myData = Crypto.Decrypt(EncryptionKey, myReader.ReadBytes(myStream.Length))
                myReader.Close()
            End Using
            ' The StreamWriter overwrites Filename2 and writes the decoded text.
            Dim mywriter As StreamWriter = New StreamWriter(Filename2)
            mywriter.Write(myEncoding.GetString(myData, 0, myData.Length))
            mywriter.Close()
            Status = True
        Catch e As Exception
            Throw
        End Try
        Return Status
    End Function

    Public Shared Function DecryptFileReturnString(ByVal Filename1 As String, ByVal EncryptionKey As String) As String
        Dim DecodedFile As String = ""
        Dim myEncoding As New UTF8Encoding()
        Try
            If File.Exists(Filename1) = False Then
                ' A missing file returns an empty string, which callers cannot tell apart from a
                ' file whose decrypted content is empty.
                Return DecodedFile
            End If
            Dim myData() As Byte
            Using myStream As FileStream = New FileStream(Filename1, FileMode.Open)
                Dim myReader As BinaryReader = New BinaryReader(myStream)
                myData = Crypto.Decrypt(EncryptionKey, myReader.ReadBytes(myStream.Length))
                myReader.Close()
            End Using
            DecodedFile = myEncoding.GetString(myData, 0, myData.Length)
        Catch e As Exception
            Throw
        End Try
        Return DecodedFile
    End Function

    Public Shared Function Upload(ByVal FilePath As String, ByVal FileName As String, ByVal Url As String) As Boolean
        Dim AppServerResponse As String = ""
        Dim FileInfoSize As Int32 = 0
        Dim Status As Boolean = False
        Dim myEncoding As New ASCIIEncoding()
        Try
            ' FilePath and FileName are joined directly, so FilePath must end with a path
            ' separator. A missing file counts as success.
            If File.Exists(FilePath & FileName) = False Then
                Return True
            End If
            Dim FileInfo As New FileInfo(FilePath & FileName)
            ' Files larger than Int32.MaxValue bytes throw an OverflowException here.
            FileInfoSize = Convert.ToInt32(FileInfo.Length)
            ' The trimmed file name is escaped and sent as the myfile query parameter. The body
            ' carries only the raw file bytes.
            Url = Url & "?myfile=" & Uri.EscapeDataString(FileName.Trim())
            Dim myFileStream As FileStream = New FileStream(FilePath & FileName, FileMode.Open)
            Dim mybinaryReader As BinaryReader = New BinaryReader(myFileStream)
            Dim myFileData() As Byte = mybinaryReader.ReadBytes(myFileStream.Length)
            mybinaryReader.Close()
            myFileStream.Close()
            Dim myWebRequest As WebRequest = WebRequest.Create(Url)
            myWebRequest.Method = "POST"
            ' The timeout is in milliseconds, so this allows 15 seconds.
            myWebRequest.Timeout = 15000
            myWebRequest.ContentLength = myFileData.Length
            Dim myRequestStream As Stream = myWebRequest.GetRequestStream()
            Dim myBWRequestStream As BinaryWriter = New BinaryWriter(myRequestStream)
            myBWRequestStream.Write(myFileData)
            myBWRequestStream.Close()
            myRequestStream.Close()
            Dim myWebResponse As WebResponse = myWebRequest.GetResponse()
            Dim myStreamReader As StreamReader = New StreamReader(myWebResponse.GetResponseStream(), System.Text.Encoding.Default)
            AppServerResponse = myStreamReader.ReadToEnd()
            myWebResponse.Close()
            ' The server is expected to echo the byte count it received. For a 2048-byte file, a
            ' reply of "2048" with surrounding whitespace gives True, and any other reply gives
            ' False.
            If FileInfoSize.ToString = AppServerResponse.Trim() Then
                Status = True
            End If
        Catch e As Exception
            Throw
        End Try
        Return Status
    End Function

    Public Shared Function RemoveFile(ByVal FileName As String) As Boolean
        Dim Status As Boolean = False
        Try
            ' Deleting a file that is already gone counts as success, so repeated calls are
            ' harmless.
            If (File.Exists(FileName) = False) Then
                Return True
            End If
            File.Delete(FileName)
            Status = True
        Catch e As Exception
            Throw
        End Try
        Return Status
    End Function

    Public Shared Function StripFileNameFromFolder(ByVal FullFileName As String) As String
        Dim Counter As Int32 = 0
        Dim outputstring As String = ""
        Try
            FullFileName = FullFileName.Trim()
            If FullFileName.Length < 1 Then
                Return FullFileName
            End If
            ' Only backslash counts as a separator. For "C:\data\a.txt", LastIndexOf gives 7,
            ' Counter becomes 8, and the result is "a.txt".
            Counter = FullFileName.LastIndexOf("\") + 1
            ' When there is no backslash, LastIndexOf gives -1 and Counter gives 0, so the trimmed
            ' input comes back unchanged.
            If Counter < 1 Then
                Return FullFileName
            End If
            ' A trailing backslash makes Counter equal the length, so the result is an empty
            ' string.
            outputstring = FullFileName.Substring(Counter, FullFileName.Length - Counter)
        Catch e As Exception
            ' Unlike the other methods, this one returns the exception message as its result
            ' instead of rethrowing.
            outputstring = e.Message
        End Try
        Return outputstring
    End Function
End Class
End Namespace
