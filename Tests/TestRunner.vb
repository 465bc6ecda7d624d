' Runs every NUnit test in this assembly and prints "N passed, N failed"; exit code 1 on any failure.
Imports NUnit.Framework.Api
Imports NUnit.Framework.Interfaces
Imports NUnit.Framework.Internal

Module TestRunner
    ' NUnit captures the console while a test runs, so the lines are printed after the run.
    Private ReadOnly Lines As New List(Of String)

    Private Class Listener
        Implements ITestListener
        Public Sub TestStarted(test As ITest) Implements ITestListener.TestStarted
        End Sub
        Public Sub TestFinished(result As ITestResult) Implements ITestListener.TestFinished
            If Not result.Test.IsSuite Then Lines.Add(result.ResultState.Status.ToString().ToUpper() & " " & result.FullName & If(result.Message Is Nothing, "", ": " & result.Message & result.StackTrace))
        End Sub
        Public Sub TestOutput(output As TestOutput) Implements ITestListener.TestOutput
        End Sub
        Public Sub SendMessage(message As TestMessage) Implements ITestListener.SendMessage
        End Sub
    End Class

    Function Main() As Integer
        Dim runner As New NUnitTestAssemblyRunner(New DefaultTestAssemblyBuilder())
        runner.Load(GetType(TestRunner).Assembly, New Dictionary(Of String, Object))
        Dim result = runner.Run(New Listener(), TestFilter.Empty)
        Lines.ForEach(AddressOf Console.WriteLine)
        Console.WriteLine($"{result.PassCount} passed, {result.FailCount} failed")
        Return If(result.FailCount > 0 OrElse result.PassCount = 0, 1, 0)
    End Function
End Module
