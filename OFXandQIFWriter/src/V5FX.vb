Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text

Namespace V5FX

    ''' <summary>
    ''' The machine value and the keys derived from it for the licence and trial check.
    ''' </summary>
    Public Class V5IP

        ''' <summary>
        ''' The mainboard serial number from WMI. Where WMI is missing (Mono on Linux throws here) the
        ''' machine-id is used, and failing that the machine name.
        ''' </summary>
        Public Function GetMB() As String
            Try
                For Each board As ManagementObject In New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard").Get()
                    If Not String.IsNullOrEmpty(CStr(board("SerialNumber"))?.Trim) Then Return CStr(board("SerialNumber")).Trim
                Next
            Catch ex As Exception
            End Try
            Try
                Dim machineId As String = File.ReadAllText("/etc/machine-id").Trim
                If machineId.Length > 0 Then Return machineId
            Catch ex As Exception
            End Try
            Return Environment.MachineName
        End Function

        ''' <summary>
        ''' A 40-character hex value derived from the name and the machine value.
        ''' </summary>
        Public Function PKFunction(ByVal name As String, ByVal mb As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(name & "|" & mb))).Replace("-", String.Empty).Substring(0, 40)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' AES-256 keyed by the SHA-256 of a PKFunction result. The random IV goes before the cipher
    ''' text and the whole is Base64, so it can be kept in files and settings.
    ''' </summary>
    Public Class OFXIP
        Private ReadOnly _key As Byte()

        Public Sub New(ByVal key As String)
            Using sha As SHA256 = SHA256.Create()
                _key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
            End Using
        End Sub

        Public Function EncryptData(ByVal plainText As String) As String
            Using cipher As Aes = Aes.Create()
                cipher.Key = _key
                cipher.GenerateIV()
                Using enc As ICryptoTransform = cipher.CreateEncryptor()
                    Dim data As Byte() = Encoding.UTF8.GetBytes(plainText)
                    Return Convert.ToBase64String(cipher.IV.Concat(enc.TransformFinalBlock(data, 0, data.Length)).ToArray)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Text that was not made by EncryptData with the same key throws.
        ''' </summary>
        Public Function DecryptData(ByVal encryptedText As String) As String
            Dim data As Byte() = Convert.FromBase64String(encryptedText.Trim)
            Using cipher As Aes = Aes.Create()
                cipher.Key = _key
                cipher.IV = data.Take(16).ToArray
                Using dec As ICryptoTransform = cipher.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        End Function
    End Class
End Namespace
