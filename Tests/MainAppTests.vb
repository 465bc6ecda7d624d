Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

' The main app's jobs, run against the relay stand-in started inside this test process.
<TestFixture, Apartment(ApartmentState.STA)>
Public Class MainAppTests
    Private Const Port As Integer = 18088
    Private Shared relayStarted As Boolean
    Private Shared ReadOnly FormType As Type = GetType(GalteVex.Form1)
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static

    <OneTimeSetUp>
    Public Sub StartRelay()
        If Not relayStarted Then
            Dim t As New Thread(Sub() RelayServer.Program.Main({CStr(Port)})) With {.IsBackground = True}
            t.Start()
            relayStarted = True
            Thread.Sleep(500)
        End If
        FormType.GetField("URL_Config", Flags).SetValue(Nothing, $"http://127.0.0.1:{Port}")
    End Sub

    Friend Shared Function Field(target As Object, name As String) As Object
        Return FormType.GetField(name, Flags).GetValue(target)
    End Function

    Friend Shared Function CallMember(target As Object, name As String, ParamArray args As Object()) As Object
        Return FormType.GetMethods(Flags).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length).Invoke(target, args)
    End Function

    ' Pumps the form's messages until the condition holds or the time is up.
    Friend Shared Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    <Test>
    Public Sub StartShowsThisMachinesIdFromTheRelay()
        Using form As New GalteVex.Form1()
            form.Show()
            Assert.That(WaitFor(Function() form.uniqueIDLabel.Text <> "", 15), [Is].True)
            Assert.That(form.uniqueIDLabel.Text, Does.Match("^[1-9]{6}$"))
            Assert.That(form.UniqueID, [Is].EqualTo(form.uniqueIDLabel.Text))
        End Using
    End Sub
End Class
