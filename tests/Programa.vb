Imports Xunit.Runners

''' <summary>
''' Runs this assembly's tests one after another and prints "N passed, N failed" last; the exit
''' code is 1 when a test failed.
''' </summary>
Module Programa
    Function Main(ByVal args() As String) As Integer
        Dim pasados As Integer = 0, fallidos As Integer = 0
        Dim fin As New Threading.ManualResetEvent(False)
        Using runner As AssemblyRunner = AssemblyRunner.WithoutAppDomain(GetType(Programa).Assembly.Location)
            runner.OnTestPassed = Sub(i)
                                      pasados += 1
                                      Console.WriteLine("OK    " & i.TestDisplayName)
                                  End Sub
            runner.OnTestFailed = Sub(i)
                                      fallidos += 1
                                      Console.WriteLine("FALLA " & i.TestDisplayName & vbLf & i.ExceptionMessage & vbLf & i.ExceptionStackTrace)
                                  End Sub
            runner.OnExecutionComplete = Sub(i) fin.Set()
            ' An argument runs only the tests whose name contains it.
            If args.Length > 0 Then runner.TestCaseFilter = Function(t) t.DisplayName.Contains(args(0))
            runner.Start(parallel:=False)
            fin.WaitOne()
            While runner.Status <> AssemblyRunnerStatus.Idle
                Threading.Thread.Sleep(100)
            End While
        End Using
        Console.WriteLine(pasados & " passed, " & fallidos & " failed")
        Dim codigo As Integer = If(fallidos > 0 OrElse pasados = 0, 1, 0)
        ' Exit, not only Return: a test body that never ended would keep the process alive.
        Environment.Exit(codigo)
        Return codigo
    End Function
End Module
