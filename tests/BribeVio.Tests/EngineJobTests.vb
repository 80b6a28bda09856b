Imports GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow

''' <summary>
''' End-to-end tests that build the demo program, launch or break into it through a DebugSession,
''' and check stops, steps, exit code and console output.
''' </summary>
Public Class EngineJobTests
    ''' <summary>
    ''' Waits for the next stop and checks its location text. At(session, "square", 10) passes only
    ''' when the text starts with "square (" and ends with the Windows source folder plus
    ''' "\demo.c:10".
    ''' </summary>
    Private Shared Function At(ByVal session As DebugSession, ByVal func As String, ByVal line As Integer) As Boolean
        Dim where As String = WaitForStop(session)
        Return where.StartsWith(func & " (") AndAlso where.EndsWith(Remote.WindowsDir & "\demo.c:" & line)
    End Function

    <Fact>
    Public Sub BreakpointIsHitStepsLandAndTheProgramRunsToItsExit()
        Dim folder As String = BuildProgram()
        Dim session As New DebugSession()
        session.AddBreakpoint("z:\DEMO\demo.c", 29, Nothing)
        Launch(session, Target(folder, "demo"))
        Assert.True(At(session, "main", 29))
        Dim threadId As UInteger
        session.Thread.GetThreadId(threadId)
        Assert.Equal(1UI, threadId)

        session.Step(enum_STEPKIND.STEP_INTO, enum_STEPUNIT.STEP_LINE)
        Assert.True(At(session, "square", 10))
        session.Step(enum_STEPKIND.STEP_OVER, enum_STEPUNIT.STEP_LINE)
        Assert.True(At(session, "square", 11))
        session.Step(enum_STEPKIND.STEP_OUT, enum_STEPUNIT.STEP_LINE)
        Assert.True(At(session, "main", 29))
        session.Continue()
        Assert.True(At(session, "main", 29))

        ' Disabling breakpoint 1 lets the program run to its end. The test then waits up to 30 s
        ' for the stop and checks the exit code.
        session.Enable(1, False)
        session.Continue()
        Assert.True(session.Stopped.WaitOne(30000))
        Assert.Equal(252UI, session.ExitCode)
        Assert.Contains("IDebugBreakpointBoundEvent2", session.Events)
        ' Output can reach console window 7 after the session has stopped, so its text is polled
        ' for up to 10 s before the final check.
        Dim console = CType(DORRATECConsoleWindowProvider.Instance.getConsoleWindow(7), ConsoleWindowControl)
        Dim until As Date = Date.Now.AddSeconds(10)
        While Not console.OutputText.Contains("total 77 count 1") AndAlso Date.Now < until
            Thread.Sleep(100)
        End While
        Assert.Contains("total 77 count 1", console.OutputText)
    End Sub

    <Fact>
    Public Sub PauseBreaksIntoAProgramGivenArgumentsAndTerminateEndsIt()
        Dim folder As String = BuildProgram()
        Dim session As New DebugSession()
        Dim info As VsDebugTargetInfo = Target(folder, "demo")
        info.bstrArg = "ask extra"
        Launch(session, info)
        ' The fixed two-second wait lets the program get into its loop before the break is
        ' requested.
        Thread.Sleep(2000)
        Assert.Equal(VSConstants.S_OK, session.Program.CauseBreak())
        ' The loop spends its time in main, square and libc, so any of them may be on top.
        WaitForStop(session)
        Dim threadId As UInteger
        session.Thread.GetThreadId(threadId)
        Assert.Equal(1UI, threadId)
        ' The two launch arguments plus the program name make argc 3 in main's frame.
        Assert.Contains(session.Frames(), Function(f) DebugSession.Where(f).StartsWith("main (argc = 3"))
        ' Termination goes through IDebugEngineLaunch2, after which the session must have an exit
        ' code.
        Assert.Equal(VSConstants.S_OK, CType(session.Engine, IDebugEngineLaunch2).TerminateProcess(CType(session.Program, IDebugProcess2)))
        Assert.NotNull(session.ExitCode)
    End Sub
End Class
