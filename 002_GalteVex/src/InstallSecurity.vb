' Decides whether the folder that holds the app is protected against changes by ordinary users.
' IsInstallFolderHardened first resolves a folder from a file or directory path. It rejects
' folders that IsUnderUserWritableLocation places inside the user profile, the app data folders or
' temp. Then it scans the folder's allow entries for write-like rights granted to broad local
' groups. Every failing path sets reason, logs it through DebugLogger with a "Harden:" prefix and
' returns False.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Module InstallSecurity

    ''' <summary>
    ''' Returns False when the install directory is writable by currently authenticated
    ''' local users. Standard users should not be able to alter an already installed app
    ''' before execution. Harden by moving the app out of user-writable space and
    ''' stripping broad write permissions from the folder.
    ''' </summary>
    Public Function IsInstallFolderHardened(appPath As String, ByRef reason As String) As Boolean
        ' Cleared first so that a True result leaves reason empty.
        reason = ""
        Dim installFolder As String

        Try
            If String.IsNullOrWhiteSpace(appPath) Then
                reason = "Path is empty."
                DebugLogger.AppendDebugMessage($"Harden: {reason}")
                Return False
            End If

            ' An existing directory is used as is, and an existing file gives its parent; for
            ' example C:\Program Files\App\app.exe resolves to C:\Program Files\App. A path that
            ' does not exist still counts if its parent folder exists.
            If Directory.Exists(appPath) Then
                installFolder = appPath
            ElseIf File.Exists(appPath) Then
                installFolder = Path.GetDirectoryName(appPath)
            Else
                installFolder = Path.GetDirectoryName(appPath)
                If String.IsNullOrWhiteSpace(installFolder) OrElse Not Directory.Exists(installFolder) Then
                    reason = "Install folder not found."
                    DebugLogger.AppendDebugMessage($"Harden: {reason}")
                    Return False
                End If
            End If

            If String.IsNullOrWhiteSpace(installFolder) OrElse Not Directory.Exists(installFolder) Then
                reason = "Install folder not found."
                DebugLogger.AppendDebugMessage($"Harden: {reason}")
                Return False
            End If
        Catch ex As Exception
            reason = "Failed to resolve install folder: " & ex.Message
            DebugLogger.AppendDebugMessage($"Harden: {reason}")
            Return False
        End Try

        ' Checked before the ACL, because the scan below looks only at three broad groups and
        ' would not see a folder writable through the user's own entry in their profile.
        If IsUnderUserWritableLocation(installFolder) Then
            reason = "Install folder is under a user-writable location: " & installFolder
            DebugLogger.AppendDebugMessage($"Harden: {reason}")
            Return False
        End If

        Try
            Dim dirInfo As New DirectoryInfo(installFolder)
            ' Explicit and inherited rules are both included, and identities come back as SIDs, so
            ' they can be compared with well-known SIDs regardless of localized account names.
            Dim acl As AuthorizationRuleCollection = dirInfo.GetAccessControl(AccessControlSections.Access) _
                .GetAccessRules(True, True, GetType(SecurityIdentifier))

            Dim builtinUsers As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
            Dim authenticatedUsers As New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing)
            Dim everyone As New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)

            ' Any of these bits lets a user add, change, delete or re-permission content. Modify
            ' and FullControl contain them, so such grants match too; WriteData shares the
            ' CreateFiles value.
            Dim dangerous As FileSystemRights =
                FileSystemRights.CreateFiles _
                Or FileSystemRights.CreateDirectories _
                Or FileSystemRights.AppendData _
                Or FileSystemRights.WriteExtendedAttributes _
                Or FileSystemRights.DeleteSubdirectoriesAndFiles _
                Or FileSystemRights.WriteAttributes _
                Or FileSystemRights.Delete _
                Or FileSystemRights.ChangePermissions _
                Or FileSystemRights.TakeOwnership

            For Each ruleBase As AuthorizationRule In acl
                Dim rule As FileSystemAccessRule = TryCast(ruleBase, FileSystemAccessRule)
                ' Deny entries are skipped and never offset an allow, so a single broad allow with
                ' a matching right fails the check.
                If rule Is Nothing OrElse rule.AccessControlType <> AccessControlType.Allow Then
                    Continue For
                End If

                Dim ruleSid As SecurityIdentifier = TryCast(rule.IdentityReference, SecurityIdentifier)
                If ruleSid Is Nothing Then
                    Continue For
                End If

                If Not (ruleSid.Equals(builtinUsers) OrElse ruleSid.Equals(authenticatedUsers) OrElse ruleSid.Equals(everyone)) Then
                    Continue For
                End If

                ' Example: Users granted ReadAndExecute shares no bit with the mask and passes.
                ' Users granted Modify matches CreateFiles, AppendData, Delete and others, so the
                ' result is False.
                Dim matchedRights As FileSystemRights = rule.FileSystemRights And dangerous
                If matchedRights <> 0 Then
                    ' The reason records the SID, the matched subset and the full rights of the
                    ' entry, for diagnosis.
                    reason = $"Install folder is writable by {ruleSid.Value}. Matched={matchedRights}. FullACE={rule.FileSystemRights}"
                    DebugLogger.AppendDebugMessage($"Harden: {reason}")
                    Return False
                End If
            Next

        Catch ex As Exception
            reason = "Failed to evaluate folder ACL: " & ex.Message
            DebugLogger.AppendDebugMessage($"Harden: {reason}")
            Return False
        End Try

        Return True
    End Function

    Private Function IsUnderUserWritableLocation(folderPath As String) As Boolean
        ' Each path is made absolute and stripped of its trailing separator, so C:\Temp\ and
        ' C:\Temp compare equal before the separator is added back below.
        Dim full As String = Path.GetFullPath(folderPath).TrimEnd(Path.DirectorySeparatorChar)

        Dim localAppData As String = Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)).TrimEnd(Path.DirectorySeparatorChar)
        Dim appData As String = Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)).TrimEnd(Path.DirectorySeparatorChar)
        Dim userProfile As String = Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)).TrimEnd(Path.DirectorySeparatorChar)
        Dim tempFolder As String = Path.GetFullPath(Path.GetTempPath()).TrimEnd(Path.DirectorySeparatorChar)

        ' The separator after each side keeps a sibling such as C:\Users\Ann2 from matching C:\Users\Ann.
        Dim sep As Char = Path.DirectorySeparatorChar
        Return (full & sep).StartsWith(localAppData & sep, StringComparison.OrdinalIgnoreCase) _
            OrElse (full & sep).StartsWith(appData & sep, StringComparison.OrdinalIgnoreCase) _
            OrElse (full & sep).StartsWith(userProfile & sep, StringComparison.OrdinalIgnoreCase) _
            OrElse (full & sep).StartsWith(tempFolder & sep, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
