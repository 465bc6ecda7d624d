' Tests for the installer's private static routines, reached through reflection on the Installer
' type in the application assembly. One test checks how command-line switches match. The other
' builds an install folder from the payload, damages it, and repairs it.
Imports System.Reflection

<TestFixture>
Public Class InstallerTests
    ''' <summary>
    ''' Looked up by name. The tests fail if the type is renamed or moved to another namespace.
    ''' </summary>
    Private Shared ReadOnly InstallerModule As Type = GetType(VelreRo.SplashForm).Assembly.GetType("VelreRo.Installer")

    Private Shared Function CallPrivate(name As String, ParamArray args As Object()) As Object
        ' Only NonPublic Static methods are searched, and the first argument of Invoke is Nothing
        ' because these methods are not instance methods.
        Return InstallerModule.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    <Test>
    Public Sub SwitchesMatchAnyPrefixAndCaseButNotValues()
        Dim args = {"--QUIET", "-allusers", "/uninstall=now", "admin"}
        Assert.That(CallPrivate("HasSwitch", args, "quiet"), [Is].True)
        Assert.That(CallPrivate("HasSwitch", args, "AllUsers"), [Is].True)
        ' "/uninstall=now" carries a value, so it must not count as the bare uninstall switch.
        Assert.That(CallPrivate("HasSwitch", args, "uninstall"), [Is].False)
        ' "admin" has no prefix character and still counts as the switch.
        Assert.That(CallPrivate("HasSwitch", args, "admin"), [Is].True)
        Assert.That(CallPrivate("HasSwitch", args, "silent"), [Is].False)
    End Sub
    ' Repair restores a deleted file and rewrites an always-replaced one and any other changed one.
    <Test>
    Public Sub RepairRestoresMissingAlwaysReplacedAndChangedFiles()
        ' A fresh folder named with a GUID, so earlier runs cannot leave files that affect this
        ' one.
        Dim dir = Path.Combine(Path.GetTempPath(), "repair-" & Guid.NewGuid().ToString("N"))
        Try
            ' The first call into a missing folder lays down the whole payload.
            CallPrivate("RepairFromPayload", dir, Nothing, False)
            Dim exe = Path.Combine(dir, "Wellenia Assist.exe")
            Dim other = Path.Combine(dir, "Emgu.CV.dll")
            Dim versionFile = Path.Combine(dir, "version.txt")
            Assert.That(File.Exists(exe) AndAlso File.Exists(other) AndAlso File.Exists(versionFile), [Is].True)
            ' The freshly installed bytes are kept to compare with after the repair.
            Dim exeBytes = File.ReadAllBytes(exe), otherBytes = File.ReadAllBytes(other)
            File.WriteAllText(exe, "changed")
            File.WriteAllText(other, "changed")
            File.Delete(versionFile)
            CallPrivate("RepairFromPayload", dir, Nothing, False)
            Assert.That(File.ReadAllBytes(exe), [Is].EqualTo(exeBytes))
            Assert.That(File.ReadAllBytes(other), [Is].EqualTo(otherBytes))
            ' The version file is rewritten with the version packaged in the installer.
            Assert.That(File.ReadAllText(versionFile).Trim(), [Is].EqualTo(CallPrivate("GetPackagedVersion")))
        Finally
            ' Removed even when an assertion fails.
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub
End Class
