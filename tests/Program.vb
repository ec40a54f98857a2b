' The test program's own start, in place of the one xunit writes: as its runner ends it hands the
' thread pool a timer for stray threads, and Mono 6.8 can abort when it shuts down while that
' timer is being made. A short wait lets the timer be made first.
Friend Module Program
    Function Main(args As String()) As Integer
        Dim result = Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult()
        Threading.Thread.Sleep(200)
        Return result
    End Function
End Module
