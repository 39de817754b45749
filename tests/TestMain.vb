''' <summary>
''' Runs the tests in this process. After the run the xunit runner starts a watchdog on the thread
''' pool; Mono aborts when that watchdog creates its timer while the runtime shuts down, so the
''' program waits a moment before it ends.
''' </summary>
Friend Module TestMain
    Function Main(ByVal args As String()) As Integer
        Dim iResult As Integer = Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult()
        Threading.Thread.Sleep(500)
        Return iResult
    End Function
End Module
