Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Keeps a remote password protected for the current user with DPAPI, so the saved file holds
''' no plain text.
''' </summary>
Public Module Misc

    Public Function Encrypt(ByVal pwd As SecureString) As String
        Dim plain() As Byte = Encoding.UTF8.GetBytes(New NetworkCredential(String.Empty, pwd).Password)
        Return Convert.ToBase64String(ProtectedData.Protect(plain, Nothing, DataProtectionScope.CurrentUser))
    End Function

    Public Function Decrypt(ByVal text As String) As SecureString
        Dim plain() As Byte = ProtectedData.Unprotect(Convert.FromBase64String(text), Nothing, DataProtectionScope.CurrentUser)
        Return New NetworkCredential(String.Empty, Encoding.UTF8.GetString(plain)).SecurePassword
    End Function

End Module
