' The tests share Err.log, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test program's start, in place of the one xunit generates: after the run, xunit's check for
''' threads left running starts the process's first timer while Mono shuts down, and Mono aborts.
''' A timer started here first lets the program end cleanly.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Threading.Tasks.Task.Delay(1).Wait()
        Return Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult()
    End Function
End Module
