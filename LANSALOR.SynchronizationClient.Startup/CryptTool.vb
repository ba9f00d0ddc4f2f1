Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypt and Decrypt protect the sync settings file with the current user's data protection key,
''' so the file reads back only for the user and machine that wrote it. Encryptpwd derives the sa
''' password from a passphrase: the same passphrase always gives the same password.
''' </summary>
Public Class CryptTool

    Public Function Encrypt(ByVal plainText As String) As String
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(plainText), Nothing, DataProtectionScope.CurrentUser))
    End Function

    Public Function Decrypt(ByVal cipherText As String) As String
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(cipherText), Nothing, DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' "Wic" followed by the SHA-256 of the passphrase in hex: letters and digits only, so it fits
    ''' a connection string and a quoted SQL literal as it is.
    ''' </summary>
    Public Function Encryptpwd(ByVal passphrase As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return "Wic" & BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(passphrase))).Replace("-", "")
        End Using
    End Function

End Class
