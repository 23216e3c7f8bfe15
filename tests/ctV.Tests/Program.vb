Imports System.Threading
Imports Xunit.Runners

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs this assembly's tests in-process, so that the process's command line (M) is what
''' ctV's Command() reads; prints "N passed, N failed" last and exits non-zero on a failure.
''' </summary>
Module Program
    Private ReadOnly Finished As New ManualResetEvent(False)
    Private Passed As Integer
    Private Failed As Integer

    Function Main(ByVal args As String()) As Integer
        Using runner As AssemblyRunner = AssemblyRunner.WithoutAppDomain(GetType(Program).Assembly.Location)
            runner.OnTestPassed = Sub(info) Interlocked.Increment(Passed)
            runner.OnTestFailed =
                Sub(info)
                    Interlocked.Increment(Failed)
                    Console.WriteLine("FAILED " & info.TestDisplayName & ": " & info.ExceptionMessage & vbLf & info.ExceptionStackTrace)
                End Sub
            runner.OnExecutionComplete = Sub(info) Finished.Set()
            runner.Start(parallel:=False)
            Finished.WaitOne()
            Do While runner.Status <> AssemblyRunnerStatus.Idle
                Thread.Sleep(50)
            Loop
        End Using
        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        Return If(Failed = 0 AndAlso Passed > 0, 0, 1)
    End Function
End Module
