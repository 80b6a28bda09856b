Imports System.IO
Imports System.Runtime.InteropServices
Imports GalveVio.VSBridgePackage

''' <summary>
''' End-to-end tests that stop the built demo program, or attach to it over SSH, and read its
''' frames, variables, memory and code through a DebugSession.
''' </summary>
Public Class InspectionJobTests
    ''' <summary>
    ''' Turns each property into "name=value" so whole lists can be compared as string arrays.
    ''' </summary>
    Private Shared Function Names(ByVal properties As List(Of DEBUG_PROPERTY_INFO)) As String()
        Return properties.Select(Function(p) p.bstrName & "=" & p.bstrValue).ToArray()
    End Function

    <Fact>
    Public Sub AtABreakpointTheStackVariablesMemoryAndCodeAreRead()
        Dim folder As String = BuildProgram()
        Dim session As New DebugSession()
        ' The condition n>4 keeps the breakpoint in square silent until n exceeds 4. The asserts
        ' expect the first stop with n = 5.
        session.AddBreakpoint(Remote.WindowsDir & "\demo.c", 10, "n>4")
        Launch(session, Target(folder, "demo"))
        WaitForStop(session)

        Dim frames = session.Frames()
        Assert.Equal(2, frames.Count)
        Assert.StartsWith("square (n = 5 ) at ", DebugSession.Where(frames(0)))
        Assert.EndsWith("in Z:\demo\demo.c:10", DebugSession.Where(frames(0)))
        Assert.EndsWith("in Z:\demo\demo.c:29", DebugSession.Where(frames(1)))
        Assert.Contains("n=5", Names(session.Locals(0)))
        Dim main = session.Locals(1)
        ' argv and the thread-prefixed entries are filtered out. The remaining locals must come in
        ' exactly this order and with these values.
        Assert.Equal({"argc=1", "s={...}", "count=1", "i=1"}, Names(main).Where(Function(n) Not n.StartsWith("argv") AndAlso Not n.StartsWith("thread")).ToArray())
        ' The struct s lists origin, which has an empty value because it has members of its own,
        ' and sides=4. origin in turn lists x=1 and y=2.
        Dim s = DebugSession.Children(main.First(Function(p) p.bstrName = "s").pProperty)
        Assert.Equal({"origin=", "sides=4"}, Names(s))
        Assert.Equal({"x=1", "y=2"}, Names(DebugSession.Children(s(0).pProperty)))

        ' With n = 5, "n * n" evaluates to 25. n is then set to 9 through the same evaluation
        ' path.
        Assert.Equal("25", DebugSession.Info(session.Evaluate("n * n")).bstrValue)
        Assert.Equal(VSConstants.S_OK, session.Evaluate("n").SetValueAsString("9", 10, 0))
        ' Four bytes of total are read. On a little-endian target, 10 00 00 00 is the value 16.
        Assert.Equal({CByte(&H10), CByte(0), CByte(0), CByte(0)}, session.Memory("&total", 4))
        ' Asks for 3 instructions starting at square and expects the first to be a push.
        Dim code = session.Disassemble("&square", 3)
        Assert.Equal(3, code.Length)
        Assert.StartsWith("push", code(0).bstrOpcode)

        ' Once the breakpoint is disabled, the program runs to its end. Its printed total is
        ' expected to be 133, which differs from the 77 printed in the run where n is not changed.
        session.Enable(1, False)
        session.Continue()
        Assert.True(session.Stopped.WaitOne(30000))
        Dim console = CType(GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow.DORRATECConsoleWindowProvider.Instance.getConsoleWindow(7), GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow.ConsoleWindowControl)
        Dim until As Date = Date.Now.AddSeconds(10)
        While Not console.OutputText.Contains("total 133 count 1") AndAlso Date.Now < until
            Thread.Sleep(100)
        End While
        Assert.Contains("total 133 count 1", console.OutputText)
    End Sub

    <Fact>
    Public Sub AttachBreaksIntoAProgramStartedOverSsh()
        Dim folder As String = BuildProgram()
        Dim shell As New DORRATECSshShell(Remote.Host, Remote.User, Remote.Password)
        Assert.True(shell.Connect())
        Dim response As String = Nothing
        ' The program is started with the argument "loop" under nohup in a detached subshell. It
        ' keeps running after this command returns, and stays in place for the attach.
        Assert.True(BashShellUtill.SendCommand(shell, "(nohup " & folder & "/demo loop > /dev/null 2>&1 &)", response))
        ' The package loaded and the program's project opened, as Visual Studio does it; no debug before the attach.
        Dim services As New Services()
        Dim projectTypes As New ProjectTypes()
        services.Add(New Solution(), GetType(SVsSolution))
        services.Add(projectTypes, GetType(SVsRegisterProjectTypes))
        CType(New GlueProjectPackage(), IVsPackage).SetSite(services)
        Dim file As String = Path.Combine(Path.GetTempPath(), "attach-" & Guid.NewGuid().ToString("N") & ".vsbproj")
        ' The project file carries the target as user@host, its password, the program path and the
        ' Windows and Unix source folders.
        IO.File.WriteAllText(file, String.Format("<Project><PropertyGroup><RemoteTarget>{0}@{1}</RemoteTarget><TargetPassword>{2}</TargetPassword>" &
            "<Command>{3}/demo</Command><WindowsSrcDir>{4}</WindowsSrcDir><UnixSrcDir>{3}</UnixSrcDir></PropertyGroup></Project>", Remote.User, Remote.Host, Remote.Password, folder, Remote.WindowsDir))
        Dim pointer As IntPtr
        Assert.Equal(VSConstants.S_OK, projectTypes.Factories(New Guid(GuidList.guidGlueProjectFactoryGuid)).CreateProject(file, Path.GetTempPath(), "attach",
            CUInt(__VSCREATEPROJFLAGS.CPF_OPENFILE), VSConstants.IID_IUnknown, pointer, 0))
        Dim project = CType(Marshal.GetObjectForIUnknown(pointer), GlueProjectNode)
        ' One deadline, 30 s, covers both waits: the pool availability reaching 3 for this host
        ' and user, and the demo program appearing in the port's process list.
        Dim until As Date = Date.Now.AddSeconds(30)
        While TargetsPool.GetInstance().GetAvalability(Remote.Host, Remote.User) < 3 AndAlso Date.Now < until
            Thread.Sleep(50)
        End While
        Dim session As New DebugSession()
        Dim port As String = Remote.User & "@" & Remote.Host
        Dim pid As UInteger = 0
        While pid = 0 AndAlso Date.Now < until
            For Each process In session.Processes(port)
                Dim name As String = Nothing
                process.GetName(enum_GETNAME_TYPE.GN_FILENAME, name)
                Dim id(0) As AD_PROCESS_ID
                process.GetPhysicalProcessId(id)
                ' The process is picked by its full path, folder plus "/demo". The loop continues
                ' until that path shows up or the deadline passes.
                If name = folder & "/demo" Then pid = id(0).dwProcessId
            Next
        End While
        Assert.NotEqual(0UI, pid)

        Assert.Equal(VSConstants.S_OK, session.Attach(port, pid))
        Thread.Sleep(1000)
        Assert.Equal(VSConstants.S_OK, session.Program.CauseBreak())
        WaitForStop(session)
        Assert.Contains(session.Frames(), Function(f) DebugSession.Where(f).StartsWith("main (argc = 2") AndAlso DebugSession.Where(f).EndsWith("in Z:\demo\demo.c:27"))
        CType(session.Engine, IDebugEngineLaunch2).TerminateProcess(CType(session.Program, IDebugProcess2))
        ' After the engine terminates the process, the pid is also killed over the test's own
        ' shell; the shell and the project are then closed.
        BashShellUtill.SendCommand(shell, "kill -9 " & pid, response)
        shell.Close()
        project.Close()
    End Sub
End Class
