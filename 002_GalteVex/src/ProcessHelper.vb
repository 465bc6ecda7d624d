Imports System.Management
Public Class ProcessHelper

    ' Get all processes for a specific user
    Public Shared Function GetProcessesByUser(username As String, Optional domain As String = "") As List(Of Process)
        Dim processesList As New List(Of Process)

        ' Get all running processes
        For Each proc In Process.GetProcesses()
            Try
                ' Check if this process belongs to the specified user
                Dim owner = GetProcessOwner(proc)
                ' With no domain given, only the user part of DOMAIN\Username is compared.
                If String.IsNullOrEmpty(domain) AndAlso owner IsNot Nothing Then owner = owner.Substring(owner.IndexOf("\"c) + 1)
                Dim fullUserName = If(String.IsNullOrEmpty(domain), username, $"{domain}\{username}")
                AppendDebugMessage("ProcessHelper: " & fullUserName)
                ' Compare with full username in DOMAIN\Username format
                If String.Equals(owner, fullUserName, StringComparison.OrdinalIgnoreCase) Then
                    processesList.Add(proc)
                End If
            Catch ex As Exception
                AppendDebugMessage("ProcessHelper: " & ex.Message)
            End Try
        Next

        Return processesList
    End Function

    ' Get the owner (username) of a process
    Private Shared Function GetProcessOwner(process As Process) As String
        Try
            ' Use WMI to fetch process owner information
            Dim query = $"SELECT * FROM Win32_Process WHERE ProcessId = {process.Id}"
            Using searcher As New ManagementObjectSearcher(query)
                For Each obj As ManagementObject In searcher.Get()
                    Dim owner(1) As Object
                    ' GetOwner puts the user in owner(0) and the domain in owner(1). A return
                    ' value of 0 means success.
                    If Convert.ToInt32(obj.InvokeMethod("GetOwner", owner)) = 0 Then
                        Dim domain = owner(1).ToString()
                        Dim username = owner(0).ToString()
                        Return $"{domain}\{username}" ' Full DOMAIN\Username format
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Ignore processes that cannot be queried
        End Try
        ' Reached when the process is gone, access is denied, or GetOwner fails.
        Return Nothing
    End Function

End Class
