Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Protects values that are kept on this machine with the machine-scope data protection key, so
''' a value encrypted here can be read back by any account on this machine and on no other.
''' Both functions return "" when the value cannot be processed, and log why.
''' </summary>
Module EncryptionHelper
    Public Function EncryptStringLOCAL(plainText As String) As String
        Try
            If String.IsNullOrEmpty(plainText) Then Return ""
            Dim data = ProtectedData.Protect(Encoding.UTF8.GetBytes(plainText), Nothing, DataProtectionScope.LocalMachine)
            Return Convert.ToBase64String(data)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("EncryptStringLOCAL: " & ex.Message)
            Return ""
        End Try
    End Function

    Public Function DecryptStringLOCAL(cipherText As String) As String
        Try
            If String.IsNullOrEmpty(cipherText) Then Return ""
            Dim data = ProtectedData.Unprotect(Convert.FromBase64String(cipherText), Nothing, DataProtectionScope.LocalMachine)
            Return Encoding.UTF8.GetString(data)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("DecryptStringLOCAL: " & ex.Message)
            Return ""
        End Try
    End Function
End Module
