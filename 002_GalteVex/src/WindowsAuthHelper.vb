''' <summary>
''' Logs a user on with a name, domain and password through LogonUser, then runs a caller-supplied
''' action under that user's identity with WindowsIdentity.RunImpersonated. Each stage is reported
''' in a message box. Failures are shown, then rethrown to the caller. The token is disposed whether
''' the call succeeds or fails.
''' </summary>
Public Class WindowsAuthHelper

    <System.Runtime.InteropServices.DllImport("advapi32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Public Shared Function LogonUser(ByVal username As String, ByVal domain As String, ByVal password As String, ByVal logonType As Integer, ByVal logonProvider As Integer, <System.Runtime.InteropServices.Out()> ByRef tokenHandle As Microsoft.Win32.SafeHandles.SafeAccessTokenHandle) As Boolean
    End Function

    Private Const LOGON32_LOGON_INTERACTIVE As Integer = 2
    Private Const LOGON32_PROVIDER_DEFAULT As Integer = 0
    Private Const LOGON32_LOGON_BATCH As Integer = 4

    Public Shared Sub RunAsUser(username As String, domain As String, password As String, action As Action)
        Dim tokenHandle As Microsoft.Win32.SafeHandles.SafeAccessTokenHandle = Nothing
        Try
            ' Uses the interactive logon type (2) with the default provider (0).
            If Not LogonUser(username, domain, password, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, tokenHandle) Then
                ' This is read right after the failed call because SetLastError on the import
                ' keeps the code for GetLastWin32Error. Later calls, including MsgBox, could
                ' overwrite it.
                Dim errorCode = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
                MsgBox(String.Format("LogonUser failed. Error code: {0}", errorCode))
                Throw New System.ComponentModel.Win32Exception(errorCode, "LogonUser failed.")
            End If
            MsgBox("LogonUser succeeded.")
            If tokenHandle Is Nothing OrElse tokenHandle.IsInvalid Then
                MsgBox("Token handle is invalid or null.")
                Throw New InvalidOperationException("The token handle is invalid or null.")
            End If
            ' This still shows the caller's own identity, because impersonation has not started
            ' yet.
            MsgBox(String.Format("Impersonating user: {0}", System.Security.Principal.WindowsIdentity.GetCurrent().Name))
            ' Impersonate the user and run the action
            System.Security.Principal.WindowsIdentity.RunImpersonated(tokenHandle, Sub()
                                                                                       ' Inside this lambda the current identity is the
                                                                                       ' logged-on user. Impersonation ends when the action
                                                                                       ' returns or throws.
                                                                                       DebugLogger.AppendDebugMessage(String.Format("Impersonated User Inside: {0}", System.Security.Principal.WindowsIdentity.GetCurrent().Name))
                                                                                       action() ' Execute the provided action
                                                                                   End Sub)
        Catch ex As Exception
            MsgBox(String.Format("RunAsUser exception: {0}", ex.Message))
            ' A bare Throw rethrows the exception with its original stack trace.
            Throw
        Finally
            ' The null-conditional call covers the case where LogonUser never set the token.
            tokenHandle?.Dispose()
        End Try
    End Sub


End Class
