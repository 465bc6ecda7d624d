Imports System.Reflection

<TestFixture>
Public Class InstallerTests
    Private Shared ReadOnly InstallerModule As Type = GetType(VelreRo.SplashForm).Assembly.GetType("VelreRo.Installer")

    Private Shared Function CallPrivate(name As String, ParamArray args As Object()) As Object
        Return InstallerModule.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    <Test>
    Public Sub SwitchesMatchAnyPrefixAndCaseButNotValues()
        Dim args = {"--QUIET", "-allusers", "/uninstall=now", "admin"}
        Assert.That(CallPrivate("HasSwitch", args, "quiet"), [Is].True)
        Assert.That(CallPrivate("HasSwitch", args, "AllUsers"), [Is].True)
        Assert.That(CallPrivate("HasSwitch", args, "uninstall"), [Is].False)
        Assert.That(CallPrivate("HasSwitch", args, "admin"), [Is].True)
        Assert.That(CallPrivate("HasSwitch", args, "silent"), [Is].False)
    End Sub
End Class
