Imports System.Reflection
Imports System.Windows.Forms

Public Class EngineRuleTests
    Private ReadOnly _shell As New ScriptedShell()
    Private ReadOnly _session As New DebugSession()
    Private ReadOnly _engine As New BribeVio()

    ''' <summary>An engine for the program /x/app of t@h whose GDB speaks through the scripted channel.</summary>
    Public Sub New()
        _engine.Callback = _session
        _engine.EngineCallback = New EngineCallbackHandler(_engine, _session)
        _engine.Process = New DebugProcess(New Port(New PortSupplier(), "t@h"), "/x/app", "/x", "", "", "t", "h")
        _engine.Process.Engine = _engine
        _engine._Debugger.Initialize(_engine.Process, "/x/app", "/x", "", "", _shell, _shell, _shell)
        ParseOptions("dospath=Z:\Src;unixpath=/home/u/src")
    End Sub

    Private Sub ParseOptions(ByVal options As String)
        GetType(BribeVio).GetMethod("ParseOptions", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_engine, {options})
    End Sub

    Private Function Field(ByVal name As String) As Object
        Return GetType(BribeVio).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_engine)
    End Function

    <Fact>
    Public Sub OptionsAreReadByKeyUnknownKeysIgnoredAndTheLastRepeatWins()
        ParseOptions("user=a;host=b;junk=1;programname=app;consoleid=3;user=c;dospath=Y:\")
        Assert.Equal("c", Field("_user"))
        Assert.Equal("b", Field("_host"))
        Assert.Equal("app", Field("_programName"))
        Assert.Equal(3, Field("_consoleId"))
        Assert.Equal("Y:\", _engine._DosPath)
        Assert.Equal("/home/u/src", _engine._UnixPath)
    End Sub

    <Fact>
    Public Sub BreakpointPathsMapToUnixAndBoundBreakpointsEnableOnlyOnChange()
        _shell.Replies.Enqueue("^done,bkpt={number=""7"",type=""breakpoint""}")
        Dim bound As BoundBreakpoint = Nothing
        Assert.True(_engine._BreakpointManager.TryBind(Nothing, "z:\SRC\lib\a.c", 42, Nothing, 0, bound))
        Assert.Equal("-break-insert /home/u/src/lib/a.c:42", _shell.Sent.Last())
        Assert.Contains("IDebugBreakpointBoundEvent2", _session.Events)

        Dim state(0) As enum_BP_STATE
        Assert.Equal(VSConstants.S_OK, bound.Enable(0))
        Assert.Equal("-break-disable 7", _shell.Sent.Last())
        bound.GetState(state)
        Assert.Equal(enum_BP_STATE.BPS_DISABLED, state(0))
        Assert.Equal(VSConstants.E_FAIL, bound.Enable(0))
        Assert.Equal(VSConstants.S_OK, bound.Enable(1))
        Assert.Equal("-break-enable 7", _shell.Sent.Last())
        bound.Delete()
        Assert.Equal("-break-delete 7", _shell.Sent.Last())
        bound.GetState(state)
        Assert.Equal(enum_BP_STATE.BPS_DELETED, state(0))
    End Sub

    <Fact>
    Public Sub CreateBreakpointSendsConditionAndPassCount()
        _shell.Replies.Enqueue("^done,bkpt={number=""3"",type=""breakpoint""}")
        Dim number As Integer
        Assert.True(_engine._Debugger.CreateBreakpoint("/a.c", 12, "x > 5", 2, number))
        Assert.Equal("-break-insert -c x>5 -i 2 /a.c:12", _shell.Sent.Last())
        Assert.Equal(3, number)
        _shell.Replies.Enqueue("^error,msg=""No source file named /b.c.""")
        Assert.False(_engine._Debugger.CreateBreakpoint("/b.c", 1, Nothing, 0, number))
        Assert.Equal(-1, number)
    End Sub

    <Fact>
    Public Sub ReaderReportsAStopOnItsThread()
        _engine._Debugger.Continue()
        _shell.Records.Add("=thread-created,id=""1"",group-id=""i1""" & vbCrLf & "^running" & vbCrLf & "*running,thread-id=""all""" & vbCrLf & "(gdb) " & vbCrLf)
        _shell.Records.Add("*stopped,reason=""breakpoint-hit"",bkptno=""1"",thread-id=""1"",stopped-threads=""all""" & vbCrLf & "(gdb) " & vbCrLf)
        Assert.True(_session.Stopped.WaitOne(5000))
        Dim threadId As UInteger
        _session.Thread.GetThreadId(threadId)
        Assert.Equal(1UI, threadId)
        Assert.Equal({"IDebugThreadCreateEvent2", "IDebugBreakEvent2"}, _session.Events)
    End Sub

    <Theory>
    <InlineData("*stopped,reason=""exited-normally""", 252UI)>
    <InlineData("^error,msg=""The program is not being run.""", 253UI)>
    <InlineData("^exit", 254UI)>
    Public Sub ReaderReportsTheEndWithItsCode(ByVal record As String, ByVal code As UInteger)
        _engine._Debugger.Continue()
        _shell.Records.Add("^running" & vbCrLf & record & vbCrLf & "(gdb) " & vbCrLf)
        ' The reader shows an ^error record in a message box before it reports the end.
        While Not _session.Stopped.WaitOne(200)
            For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
                box.BeginInvoke(New Action(AddressOf box.Close))
            Next
        End While
        Assert.Equal(code, _session.ExitCode)
    End Sub
End Class
