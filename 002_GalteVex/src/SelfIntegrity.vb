' Records a fingerprint of a file and later checks that the file still matches it. The fingerprint
' holds the full path, the length, the SHA-256 as uppercase hex and, optionally, the Authenticode
' signer thumbprint. CaptureSelfSnapshot fingerprints the executing assembly's file, and IsSameAs
' recaptures that same path and compares it field by field.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Module SelfIntegrity

    Public Structure IntegritySnapshot
        Dim FullPath As String
        Dim Length As Long
        Dim Sha256Hex As String
        Dim SignerThumbprint As String
    End Structure

    Public Function CaptureSelfSnapshot(Optional verifySignature As Boolean = True) As IntegritySnapshot
        Return CaptureSnapshotForPath(System.Reflection.Assembly.GetExecutingAssembly().Location, verifySignature)
    End Function

    Public Function IsSameAs(snapshot As IntegritySnapshot, Optional verifySignature As Boolean = True) As Boolean
        ' A default snapshot has no path and never matches.
        If String.IsNullOrWhiteSpace(snapshot.FullPath) Then Return False
        If Not File.Exists(snapshot.FullPath) Then Return False

        Dim current As IntegritySnapshot = CaptureSnapshotForPath(snapshot.FullPath, verifySignature)

        If current.Length <> snapshot.Length Then Return False
        If Not String.Equals(current.Sha256Hex, snapshot.Sha256Hex, StringComparison.OrdinalIgnoreCase) Then Return False
        ' Unsigned files keep an empty thumbprint, and two empty values match. A snapshot taken
        ' without signatures fails here if the file is signed, so capture and compare with the
        ' same verifySignature value.
        If verifySignature AndAlso
           Not String.Equals(current.SignerThumbprint, snapshot.SignerThumbprint, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    Private Function CaptureSnapshotForPath(path As String, verifySignature As Boolean) As IntegritySnapshot
        Dim fi As New FileInfo(path)

        Dim s As New IntegritySnapshot()
        s.FullPath = fi.FullName
        s.Length = fi.Length
        s.Sha256Hex = ComputeSha256Hex(fi.FullName)
        s.SignerThumbprint = ""

        If verifySignature Then
            s.SignerThumbprint = GetSignerThumbprintOrEmpty(fi.FullName)
        End If

        Return s
    End Function

    Private Function ComputeSha256Hex(path As String) As String
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using sha As SHA256 = SHA256.Create()
                Dim hash As Byte() = sha.ComputeHash(stream)
                Return BytesToHex(hash)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes uppercase hex, two characters per byte; for example 0x3C gives hi 3 → '3' and lo 12 →
    ''' 'A'+2 = 'C'.
    ''' </summary>
    Private Function BytesToHex(bytes As Byte()) As String
        Dim c(bytes.Length * 2 - 1) As Char
        Dim i As Integer
        For i = 0 To bytes.Length - 1
            Dim value As Byte = bytes(i)
            Dim hi As Integer = (CInt(value >> 4) And &HF)
            Dim lo As Integer = (CInt(value) And &HF)
            c(i * 2) = ChrW(If(hi < 10, Asc("0"c) + hi, Asc("A"c) + hi - 10))
            c(i * 2 + 1) = ChrW(If(lo < 10, Asc("0"c) + lo, Asc("A"c) + lo - 10))
        Next
        Return New String(c)
    End Function

    Private Function GetSignerThumbprintOrEmpty(path As String) As String
        Try
            ' Reads the signer certificate embedded in the file's Authenticode signature. Any
            ' failure, including an unsigned file, yields an empty string.
            Using signer As New X509Certificate2(X509Certificate.CreateFromSignedFile(path))
                Return signer.Thumbprint
            End Using
        Catch
            Return ""
        End Try
    End Function

End Module
