Imports System
Imports System.Runtime.InteropServices
Imports System.Text
Namespace Protection
''' <summary>
''' Only shared members are exposed; the private constructor stops instances from being created.
''' </summary>
Public Class Crypto
    Private Sub New()
    End Sub

    ''' <summary>
    ''' P/Invoke declarations for the CryptoAPI in Advapi32 plus two Kernel32 helpers.
    ''' </summary>
    Private Class WinApi
        'Algorithm classes and types
        Private Const ALG_CLASS_HASH As UInteger = 32768
        ''' <summary>
        ''' Algorithm identifiers are formed by OR-ing a class, a type and a sub-ID; see the CALG
        ''' fields at the end of this class.
        ''' </summary>
        Private Const ALG_TYPE_ANY As UInteger = 0
        Private Const ALG_CLASS_DATA_ENCRYPT As UInteger = 24576
        Private Const ALG_TYPE_STREAM As UInteger = 2048
        Private Const ALG_TYPE_BLOCK As UInteger = 1536
        'Sub-IDs for static DES and RC2 key types
        Private Const ALG_SID_DES As UInteger = 1
        Private Const ALG_SID_RC4 As UInteger = 1
        Private Const ALG_SID_RC2 As UInteger = 2
        Private Const ALG_SID_MD5 As UInteger = 3
        'Microsoft Base Cryptographic Provider, Version 1.0
        Public Const MS_DEF_PROV As String = "Microsoft Base Cryptographic Provider v1.0"
        Public Const PROV_RSA_FULL As UInteger = 1
        ''' <summary>
        ''' Passed to CryptAcquireContext so no persisted key container is needed; keys made under
        ''' this context exist only for the session.
        ''' </summary>
        Public Const CRYPT_VERIFYCONTEXT As UInteger = 4026531840UI
        Public Const CRYPT_EXPORTABLE As UInteger = 1
        Private Const CryptDll As String = "Advapi32.dll"
        Private Const KernelDll As String = "Kernel32.dll"
        Public Const FORMAT_MESSAGE_FROM_SYSTEM As UInteger = 4096
        ''' <summary>
        ''' SetLastError:=True lets Marshal.GetLastWin32Error in Failed read this call's error code.
        ''' The release and destroy declarations lack it and are only called during cleanup, where
        ''' their results are ignored.
        ''' </summary>
        <DllImport(CryptDll, EntryPoint:="CryptAcquireContext", SetLastError:=True)> _
        Public Shared Function CryptAcquireContext(ByRef phProv As IntPtr, pszContainer As String, pszProvider As String, dwProvType As UInteger, dwFlags As UInteger) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptReleaseContext")> _
        Public Shared Function CryptReleaseContext(hProv As IntPtr, dwFlags As UInteger) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptDeriveKey", SetLastError:=True)> _
        Public Shared Function CryptDeriveKey(hProv As IntPtr, Algid As UInteger, hBaseData As IntPtr, dwFlags As UInteger, ByRef phKey As IntPtr) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptCreateHash", SetLastError:=True)> _
        Public Shared Function CryptCreateHash(hProv As IntPtr, Algid As UInteger, hKey As IntPtr, dwFlags As UInteger, ByRef phHash As IntPtr) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptHashData", SetLastError:=True)> _
        Public Shared Function CryptHashData(hHash As IntPtr, pbData As Byte(), dwDataLen As UInteger, dwFlags As UInteger) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptEncrypt", SetLastError:=True)> _
        Public Shared Function CryptEncrypt(hKey As IntPtr, hHash As IntPtr, [Final] As Boolean, dwFlags As UInteger, pbData As Byte(), ByRef pdwDataLen As UInteger, dwBufLen As UInteger) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptDecrypt", SetLastError:=True)> _
        Public Shared Function CryptDecrypt(hKey As IntPtr, hHash As IntPtr, [Final] As Boolean, dwFlags As UInteger, pbData As Byte(), ByRef pdwDataLen As UInteger) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptDestroyHash")> _
        Public Shared Function CryptDestroyHash(hHash As IntPtr) As Boolean
        End Function
        <DllImport(CryptDll, EntryPoint:="CryptDestroyKey")> _
        Public Shared Function CryptDestroyKey(hKey As IntPtr) As Boolean
        End Function
        <DllImport(KernelDll, EntryPoint:="GetLastError")> _
        Public Shared Function GetLastError() As UInteger
        End Function
        <DllImport(KernelDll, EntryPoint:="FormatMessage")> _
        Public Shared Function FormatMessage(dwFlags As UInteger, lpSource As String, dwMessageId As UInteger, dwLanguageId As UInteger, lpBuffer As StringBuilder, _
            nSize As UInteger, Arguments As String()) As UInteger
        End Function
        'Algorithm identifiers
        Public Shared ReadOnly CALG_MD5 As UInteger = ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5
        ''' <summary>
        ''' CALG_RC2 is the cipher GetCryptoKey derives, and CALG_MD5 is the hash applied to the
        ''' passphrase.
        ''' </summary>
        Public Shared ReadOnly CALG_DES As UInteger = ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_BLOCK Or ALG_SID_DES
        Public Shared ReadOnly CALG_RC2 As UInteger = ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_BLOCK Or ALG_SID_RC2
        Public Shared ReadOnly CALG_RC4 As UInteger = ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4
    End Class
    ''' <summary>
    ''' Encrypts with a passphrase-derived RC2 key in two CryptEncrypt passes. The first, with no
    ''' buffer, only reports the padded output size in dataLen; the second encrypts into a buffer of
    ''' that size. With RC2's 8-byte blocks and Final set, a 13-byte input comes back as 16 bytes.
    ''' Handles are released in Finally even when Failed throws.
    ''' </summary>
    Public Shared Function Encrypt(passphrase As String, data As Byte()) As Byte()
        Dim result As Byte() = Nothing
        Dim hProv As IntPtr = IntPtr.Zero
        Dim hKey As IntPtr = IntPtr.Zero
        Try
            ' Get the handle to the default provider. 
            If Not WinApi.CryptAcquireContext(hProv, Nothing, WinApi.MS_DEF_PROV, WinApi.PROV_RSA_FULL, WinApi.CRYPT_VERIFYCONTEXT) Then
                Failed("CryptAcquireContext")
            End If
            ' Create a session key based on the passphrase.
            hKey = GetCryptoKey(hProv, passphrase)
            Dim dataLen As UInteger = CType(data.Length, UInteger)
            Dim bufferLen As UInteger = CType(data.Length, UInteger)
            ' Encrypt the data.
            If Not WinApi.CryptEncrypt(hKey, IntPtr.Zero, True, 0, Nothing, dataLen, bufferLen) Then
                Failed("CryptEncrypt")
            End If
            ' Sized from the length the first call reported, which can exceed data.Length because
            ' of block padding.
            result = New Byte(CType(dataLen, Integer) - 1) {}
            ' Copy the data to the buffer and call CryptEncrypt again.
            Buffer.BlockCopy(data, 0, result, 0, data.Length)
            ' Reset because the first call overwrote dataLen with the required size, while
            ' CryptEncrypt reads it as the number of plaintext bytes present.
            dataLen = CType(data.Length, UInteger)
            bufferLen = CType(result.Length, UInteger)
            If Not WinApi.CryptEncrypt(hKey, IntPtr.Zero, True, 0, result, dataLen, bufferLen) Then
                Failed("CryptEncrypt")
            End If
        Finally
            If hKey <> IntPtr.Zero Then
                WinApi.CryptDestroyKey(hKey)
            End If
            If hProv <> IntPtr.Zero Then
                WinApi.CryptReleaseContext(hProv, 0)
            End If
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Reverses Encrypt using the same passphrase-derived key. CryptDecrypt works in place, strips
    ''' padding and reports the plaintext length in dataLen, so only that prefix of the buffer is
    ''' returned.
    ''' </summary>
    Public Shared Function Decrypt(passphrase As String, data As Byte()) As Byte()
        Dim result As Byte() = Nothing
        ' Works on a copy so the in-place decryption does not overwrite the caller's array.
        Dim workData As Byte() = TryCast(data.Clone(), Byte())
        Dim hProv As IntPtr = IntPtr.Zero
        Dim hKey As IntPtr = IntPtr.Zero
        Try
            If Not WinApi.CryptAcquireContext(hProv, Nothing, WinApi.MS_DEF_PROV, WinApi.PROV_RSA_FULL, WinApi.CRYPT_VERIFYCONTEXT) Then
                Failed("CryptAcquireContext")
            End If
            ' Create a session key based on the passphrase. 
            hKey = GetCryptoKey(hProv, passphrase)
            Dim dataLen As UInteger = CType(workData.Length, UInteger)
            ' Input or a passphrase that fails the padding check makes this return False, and
            ' Failed then throws.
            If Not WinApi.CryptDecrypt(hKey, IntPtr.Zero, True, 0, workData, dataLen) Then
                Failed("CryptDecrypt")
            End If
            ' For example, 16 encrypted bytes from a 13-byte input come back with dataLen 13, so
            ' result holds 13 bytes.
            result = New Byte(CType(dataLen, Integer) - 1) {}
            Buffer.BlockCopy(workData, 0, result, 0, CType(dataLen, Integer))
        Finally
            If hKey <> IntPtr.Zero Then
                WinApi.CryptDestroyKey(hKey)
            End If
            If hProv <> IntPtr.Zero Then
                WinApi.CryptReleaseContext(hProv, 0)
            End If
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Hashes the passphrase with MD5 and derives an RC2 key from the hash, so the same passphrase
    ''' yields the same key in Encrypt and Decrypt. Encoding.ASCII turns each non-ASCII character
    ''' into '?', so passphrases differing only in such characters give the same key. The caller
    ''' owns and must destroy the returned key.
    ''' </summary>
    Private Shared Function GetCryptoKey(hProv As IntPtr, passphrase As String) As IntPtr
        Dim hBaseData As IntPtr = IntPtr.Zero
        Dim hKey As IntPtr = IntPtr.Zero
        Try
            If Not WinApi.CryptCreateHash(hProv, WinApi.CALG_MD5, IntPtr.Zero, 0, hBaseData) Then
                Failed("CryptCreateHash")
            End If
            ' Passphrase to byte array with ASCII encoding - may vary for others.
            Dim phBuffer As Byte() = Encoding.ASCII.GetBytes(passphrase)
            ' Add data to the hash object. 
            If Not WinApi.CryptHashData(hBaseData, phBuffer, CType(phBuffer.Length, UInteger), 0) Then
                Failed("CryptHashData")
            End If
            ' On failure Failed throws before hKey is returned, so the caller's handle stays
            ' IntPtr.Zero and its cleanup skips it.
            If Not WinApi.CryptDeriveKey(hProv, WinApi.CALG_RC2, hBaseData, WinApi.CRYPT_EXPORTABLE, hKey) Then
                Failed("CryptDeriveKey")
            End If
        Finally
            If hBaseData <> IntPtr.Zero Then
                WinApi.CryptDestroyHash(hBaseData)
            End If
        End Try
        Return hKey
    End Function
    ''' <summary>
    ''' Always throws, so callers can write If Not call Then Failed and rely on the remaining steps
    ''' being skipped. The message holds the command name, the last Win32 error in lowercase hex and
    ''' the system text.
    ''' </summary>
    Private Shared Sub Failed(command As String)
        ' Widening the signed Integer to Long and masking avoids an overflow in CUInt for negative
        ' codes, so -1 becomes &HFFFFFFFF.
        Dim lastError As UInteger = CUInt(Marshal.GetLastWin32Error() And &HFFFFFFFFL)
        Dim buf As New StringBuilder(500)
        Try
            ' If FormatMessage finds no text it returns 0 and the buffer stays empty; the Catch
            ' only covers the call itself throwing.
            WinApi.FormatMessage(WinApi.FORMAT_MESSAGE_FROM_SYSTEM, Nothing, lastError, 0, buf, CType(buf.Capacity, UInteger), Nothing)
        Catch
            buf.Append("N/A.")
        End Try
        Throw New SystemException(String.Format("{0} failed." & vbCrLf & "Last error - 0x{1:x}." & vbCrLf & "Error message - {2}", command, lastError, buf.ToString()))
    End Sub
End Class
End Namespace
