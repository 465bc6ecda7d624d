Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The identity this installation registers under: a SHA-256 (hex) of the machine name, the
''' signed-in account and the lowest physical network address, which stay the same from run to run.
''' </summary>
Module UniqueIDGenerator
    Public Function GetUniqueHardwareHash() As String
        Dim macs As New List(Of String)
        Try
            For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                Dim mac = nic.GetPhysicalAddress().ToString()
                If mac.Trim("0"c) <> "" Then macs.Add(mac)
            Next
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("GetUniqueHardwareHash: " & ex.Message)
        End Try
        macs.Sort(StringComparer.Ordinal)
        Dim identity = Environment.MachineName & "|" & Environment.UserName & "|" & macs.FirstOrDefault()
        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(identity))
            Return BitConverter.ToString(hash).Replace("-", "")
        End Using
    End Function
End Module
