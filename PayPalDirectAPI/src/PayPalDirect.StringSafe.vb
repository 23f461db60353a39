' Encrypts and decrypts strings with DES: EncryptString and DecryptString pass the class's key
' field to private routines that cut it to eight characters and run the text through a
' CryptoStream over a MemoryStream with a fixed IV. Ciphertext travels as Base64, and Decrypt
' reverses Encrypt only with the same key and IV. Each caught failure returns the exception
' message in place of a result. Two small value structures are also added to the PayPalDirect
' form.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class PayPalDirect
    Inherits System.Windows.Forms.Form

    Structure BalancesStruct
        Public BCur As String
        Public BVal As Decimal
    End Structure

    Private Structure FxRates
        Public cur As String
        Public rate As Decimal
    End Structure

End Class

Public Class StringSafe
    Implements IDisposable

    ''' <summary>
    ''' Both public methods use this key, but only its first eight characters reach DES, so keys
    ''' sharing those characters encrypt identically.
    ''' </summary>
    Protected key As String = "KEY_HERE"

    Public Function EncryptString(strtext As String) As String
        Return Encrypt(strtext, key)
    End Function
    Public Function DecryptString(strtext As String) As String
        Return Decrypt(strtext, key)
    End Function

    Private Function Encrypt(strText As String, strEncrKey As String) As String

        Dim byKey() As Byte
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try
            ' DES needs an 8-byte key: eight ASCII characters give exactly 8 bytes, while a
            ' shorter key or multibyte characters give another length, and CreateEncryptor then
            ' throws an exception that a handler below catches.
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 8))

            Dim des As New DESCryptoServiceProvider()
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(strText)

            Dim ms As New System.IO.MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock pads the last block, so 5 input bytes become 8 bytes of ciphertext
            ' (12 Base64 characters), and an 8-byte input becomes 16 bytes.
            cs.FlushFinalBlock()

            Return Convert.ToBase64String(ms.ToArray())

        Catch e As System.ArgumentNullException

            ' The derived argument exceptions must be caught before ArgumentException, which would
            ' otherwise take them; each handler returns the message as if it were the result.
            Return e.Message


        Catch e As System.ArgumentOutOfRangeException

            Return e.Message


        Catch e As System.Text.EncoderFallbackException

            Return e.Message


        Catch e As System.ArgumentException

            Return e.Message


        Catch e As CryptographicException

            Return e.Message

        Catch e As NotSupportedException
            Return e.Message

        End Try

    End Function

    Private Function Decrypt(strText As String, sDecrKey As String) As String

        Dim byKey() As Byte
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))

            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()

            Dim inputByteArray As Byte()
            ' Input must be Base64 text such as EncryptString produces; malformed text raises
            ' FormatException, which none of these handlers catch.
            inputByteArray = Convert.FromBase64String(strText)

            Dim ms As New System.IO.MemoryStream()

            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(byKey, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()

            Return Encoding.UTF8.GetString(ms.ToArray())

        Catch e As System.ArgumentNullException

            Return e.Message


        Catch e As System.ArgumentOutOfRangeException

            Return e.Message


        Catch e As System.Text.EncoderFallbackException

            Return e.Message

        Catch e As System.ArgumentException

            Return e.Message

        Catch e As CryptographicException

            Return e.Message
        Catch e As NotSupportedException
            Return e.Message

        End Try

    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes a second Dispose call do nothing; no resources are held, so the disposing
        ' branch is empty.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
