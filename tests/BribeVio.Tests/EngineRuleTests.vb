Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Unit tests that run one engine against a ScriptedShell instead of a live target. Tests enqueue
''' the shell's replies before a call, read the commands it was sent afterwards, and add
''' asynchronous records for the reader to consume.
''' </summary>
Public Class EngineRuleTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts with its own
    ''' shell, session and engine.
    ''' </summary>
    Private ReadOnly _shell As New ScriptedShell()
    Private ReadOnly _session As New DebugSession()
    Private ReadOnly _engine As New BribeVio()

    ''' <summary>An engine for the program /x/app of t@h whose GDB speaks through the scripted channel.</summary>
    Public Sub New()
        ' The session is the callback, so every event the engine sends ends up in _session.Events.
        ' The port "t@h" gives user "t" and host "h". The one scripted shell serves all three
        ' channels of the debugger.
        _engine.Callback = _session
        _engine.EngineCallback = New EngineCallbackHandler(_engine, _session)
        _engine.Process = New DebugProcess(New Port(New PortSupplier(), "t@h"), "/x/app", "/x", "", "", "t", "h")
        _engine.Process.Engine = _engine
        _engine._Debugger.Initialize(_engine.Process, "/x/app", "/x", "", "", _shell, _shell, _shell)
        ' These mappings are the baseline the path tests rely on: Windows paths under Z:\Src map
        ' to /home/u/src.
        ParseOptions("dospath=Z:\Src;unixpath=/home/u/src")
    End Sub

    Private Sub ParseOptions(ByVal options As String)
        ' ParseOptions is not public, so it is called by reflection. Renaming it, or changing its
        ' signature, breaks these tests at run time rather than at compile time.
        GetType(BribeVio).GetMethod("ParseOptions", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_engine, {options})
    End Sub

    Private Function Field(ByVal name As String) As Object
        ' Reads a private field by name. A misspelled or renamed field makes GetField return
        ' Nothing, so GetValue fails with a NullReferenceException.
        Return GetType(BribeVio).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_engine)
    End Function

    <Fact>
    Public Sub OptionsAreReadByKeyUnknownKeysIgnoredAndTheLastRepeatWins()
        ' Options are semicolon-separated key=value pairs. user appears twice and the later "c"
        ' wins. junk is ignored, and consoleid becomes the integer 3. dospath is replaced by
        ' "Y:\", while unixpath keeps "/home/u/src" from the constructor because this string does
        ' not name it.
        ParseOptions("user=a;host=b;junk=1;programname=app;consoleid=3;user=c;dospath=Y:\")
        Assert.Equal("c", Field("_user"))
        Assert.Equal("b", Field("_host"))
        Assert.Equal("app", Field("_programName"))
        Assert.Equal(3, Field("_consoleId"))
        Assert.Equal("Y:\", _engine._DosPath)
        Assert.Equal("/home/u/src", _engine._UnixPath)
    End Sub

    <Fact>
    Public Sub AnEngineIsMadeWhereTheProductKeyIsMissing()
        ' Deletes the product key under HKEY_LOCAL_MACHINE, so the test needs write rights there.
        ' The key's values are copied first and written back in the Finally block, even when the
        ' constructor throws.
        Dim saved As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Renlatix")
        Dim values = saved.GetValueNames().ToDictionary(Function(n) n, Function(n) saved.GetValue(n))
        saved.Close()
        Dim folder As String = Environment.CurrentDirectory
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Renlatix")
        Try
            ' The working folder is moved to the temp folder only while the engine is constructed,
            ' and restored in Finally.
            Environment.CurrentDirectory = IO.Path.GetTempPath()
            Assert.NotNull(New BribeVio())
        Finally
            Environment.CurrentDirectory = folder
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Renlatix")
            For Each pair In values
                key.SetValue(pair.Key, pair.Value)
            Next
            key.Close()
        End Try
    End Sub

    <Fact>
    Public Sub BreakpointPathsMapToUnixAndBoundBreakpointsEnableOnlyOnChange()
        ' The number "7" in this reply becomes the bound breakpoint's GDB number, which every
        ' later command uses.
        _shell.Replies.Enqueue("^done,bkpt={number=""7"",type=""breakpoint""}")
        Dim bound As BoundBreakpoint = Nothing
        ' The Windows path is matched against dospath without regard to case and rewritten under
        ' unixpath with forward slashes: "z:\SRC\lib\a.c" becomes "/home/u/src/lib/a.c".
        Assert.True(_engine._BreakpointManager.TryBind(Nothing, "z:\SRC\lib\a.c", 42, Nothing, 0, bound))
        Assert.Equal("-break-insert /home/u/src/lib/a.c:42", _shell.Sent.Last())
        Assert.Contains("IDebugBreakpointBoundEvent2", _session.Events)

        Dim state(0) As enum_BP_STATE
        ' Enable sends a command only when the state changes. Disabling the enabled breakpoint
        ' sends -break-disable 7. A second Enable(0) while already disabled returns E_FAIL, and
        ' Enable(1) then sends -break-enable 7.
        Assert.Equal(VSConstants.S_OK, bound.Enable(0))
        Assert.Equal("-break-disable 7", _shell.Sent.Last())
        bound.GetState(state)
        Assert.Equal(enum_BP_STATE.BPS_DISABLED, state(0))
        Assert.Equal(VSConstants.E_FAIL, bound.Enable(0))
        Assert.Equal(VSConstants.S_OK, bound.Enable(1))
        Assert.Equal("-break-enable 7", _shell.Sent.Last())
        ' Delete sends -break-delete 7 and leaves the bound breakpoint in the BPS_DELETED state.
        bound.Delete()
        Assert.Equal("-break-delete 7", _shell.Sent.Last())
        bound.GetState(state)
        Assert.Equal(enum_BP_STATE.BPS_DELETED, state(0))
    End Sub

    <Fact>
    Public Sub CreateBreakpointSendsConditionAndPassCount()
        _shell.Replies.Enqueue("^done,bkpt={number=""3"",type=""breakpoint""}")
        Dim number As Integer
        ' The condition "x > 5" goes out with its spaces removed as "-c x>5", and pass count 2 as
        ' "-i 2". The breakpoint number 3 is read back from the reply.
        Assert.True(_engine._Debugger.CreateBreakpoint("/a.c", 12, "x > 5", 2, number))
        Assert.Equal("-break-insert -c x>5 -i 2 /a.c:12", _shell.Sent.Last())
        Assert.Equal(3, number)
        _shell.Replies.Enqueue("^error,msg=""No source file named /b.c.""")
        ' An ^error reply makes CreateBreakpoint return False and set the number to -1.
        Assert.False(_engine._Debugger.CreateBreakpoint("/b.c", 1, Nothing, 0, number))
        Assert.Equal(-1, number)
    End Sub

    <Fact>
    Public Sub ReaderReportsAStopOnItsThread()
        ' The debugger is continued before the records arrive, so the reader sees them as the
        ' running program's output.
        _engine._Debugger.Continue()
        _shell.Records.Add("=thread-created,id=""1"",group-id=""i1""" & vbCrLf & "^running" & vbCrLf & "*running,thread-id=""all""" & vbCrLf & "(gdb) " & vbCrLf)
        _shell.Records.Add("*stopped,reason=""breakpoint-hit"",bkptno=""1"",thread-id=""1"",stopped-threads=""all""" & vbCrLf & "(gdb) " & vbCrLf)
        Assert.True(_session.Stopped.WaitOne(5000))
        Dim threadId As UInteger
        _session.Thread.GetThreadId(threadId)
        Assert.Equal(1UI, threadId)
        ' Only the thread-created and breakpoint-hit records raise events, in that order.
        ' ^running, *running and the prompt add none.
        Assert.Equal({"IDebugThreadCreateEvent2", "IDebugBreakEvent2"}, _session.Events)
    End Sub

    <Fact>
    Public Sub FramesAreReadWithTheirSourceOrTheirLibrary()
        Dim thread As New DebugThread(_engine.Process, 1, 1)
        ' The queue must hold one reply for each command GetStackFrame sends. Here two plain ^done
        ' replies come before the frame record, while the later level-2 and level-3 calls on the
        ' same thread are given only one.
        _shell.Replies.Enqueue("^done")
        _shell.Replies.Enqueue("^done")
        _shell.Replies.Enqueue("^done,frame={level=""1"",addr=""0x565562a0"",func=""main"",file=""a.c"",fullname=""/home/u/src/lib/a.c"",line=""33"",arch=""i386""}")
        Dim frame As DebugStackFrame = Nothing
        Assert.True(_engine._Debugger.GetStackFrame(thread, 1, frame))
        ' The name is built as "func ( ) at file:line Address = addr", and AddrMin is the hex
        ' address 0x565562a0. The full name /home/u/src/lib/a.c maps back to Z:\Src\lib\a.c, using
        ' dospath's spelling.
        Assert.Equal("main ( ) at a.c:33 Address = 0x565562a0", frame.FunctionName)
        Assert.Equal(&H565562A0UI, frame.AddrMin)
        Dim name As String = Nothing
        frame._DebugContext.GetName(enum_GETNAME_TYPE.GN_FILENAME, name)
        Assert.Equal("Z:\Src\lib\a.c", name)
        Dim frameProperty As IDebugProperty2 = Nothing
        Assert.Equal(VSConstants.S_OK, frame.GetDebugProperty(frameProperty))
        Assert.NotNull(frameProperty)

        _shell.Replies.Enqueue("^done")
        ' A frame with no source file names its library in place of file:line and has no document
        ' name.
        _shell.Replies.Enqueue("^done,frame={level=""2"",addr=""0xf7c21519"",func=""__libc_start_call_main"",from=""/lib32/libc.so.6"",arch=""i386""}")
        Assert.True(_engine._Debugger.GetStackFrame(thread, 2, frame))
        Assert.Equal("__libc_start_call_main ( ) at /lib32/libc.so.6 Address = 0xf7c21519", frame.FunctionName)
        Assert.Null(frame.DocumentName)

        _shell.Replies.Enqueue("^done")
        _shell.Replies.Enqueue("^error,msg=""No frame selected.""")
        ' An ^error reply to the frame query makes GetStackFrame return False.
        Assert.False(_engine._Debugger.GetStackFrame(thread, 3, frame))
    End Sub

    <Fact>
    Public Sub ChildrenAreListedThroughTheUnnamedLayersOfAnObject()
        ' Shape's first children are the unnamed public and private layers. Each layer is listed
        ' again, so the result holds only the real members, while their full names still include
        ' the layer: "s.public.sides". origin has no value field in its reply and comes out with
        ' an empty value.
        _shell.Replies.Enqueue("^done")
        _shell.Replies.Enqueue("^done,name=""var1"",numchild=""2"",value=""{...}"",type=""Shape"",thread-id=""1"",has_more=""0""")
        _shell.Replies.Enqueue("^done,numchild=""2"",children=[child={name=""var1.public"",exp=""public"",numchild=""1"",value="""",thread-id=""1""},child={name=""var1.private"",exp=""private"",numchild=""1"",value="""",thread-id=""1""}],has_more=""0""")
        _shell.Replies.Enqueue("^done")
        _shell.Replies.Enqueue("^done,numchild=""1"",children=[child={name=""var1.public.sides"",exp=""sides"",numchild=""0"",value=""4"",type=""int"",thread-id=""1""}],has_more=""0""")
        _shell.Replies.Enqueue("^done")
        _shell.Replies.Enqueue("^done,numchild=""1"",children=[child={name=""var1.private.origin"",exp=""origin"",numchild=""2"",type=""Point"",thread-id=""1""}],has_more=""0""")
        Dim children As List(Of DebugProperty) = Nothing
        _engine._Debugger.GetChildren(_engine, 1, 0, "s", Nothing, children)
        Assert.Equal({"s.public.sides=4:int", "s.private.origin=:Point"}, children.Select(Function(c) c._VariableInformation.FullName & "=" & c._VariableInformation.Value & ":" & c._VariableInformation.Type))
        Dim info(0) As DEBUG_PROPERTY_INFO
        children(0).GetPropertyInfo(enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_FULLNAME Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_NAME, 10, 0, Nothing, 0, info)
        Assert.Equal("s.public.sides", info(0).bstrFullName)
        Assert.Equal("sides", info(0).bstrName)
        ' The private layer is listed last, and the variable object var1 is deleted after all
        ' listing is done.
        Assert.Equal("-var-list-children --simple-values var1.private", _shell.Sent(_shell.Sent.Count - 2))
        Assert.Equal("-var-delete var1", _shell.Sent.Last())
    End Sub

    <Fact>
    Public Sub MemoryIsReadByteByByteAndTheRestCountsAsUnreadable()
        _shell.Replies.Enqueue("^done,addr=""0x56559020"",nr-bytes=""3"",memory=[{addr=""0x56559020"",data=[""0x29"",""0x00"",""0xff""]}]")
        Dim bytes(3) As Byte
        Dim read, unreadable As UInteger
        ' The address goes out in decimal: 0x56559020 is 1448448032. The request is for
        ' single-byte hex words, one row of 4. The reply holds only 3 bytes, so the fourth buffer
        ' byte stays 0, 3 bytes count as read, and 4 - 3 = 1 counts as unreadable.
        Assert.True(_engine._Debugger.ReadMemory(&H56559020UL, 4, bytes, read, unreadable))
        Assert.Equal("-data-read-memory 1448448032 x 1 1 4", _shell.Sent.Last())
        Assert.Equal({CByte(&H29), CByte(0), CByte(&HFF), CByte(0)}, bytes)
        Assert.Equal(3UI, read)
        Assert.Equal(1UI, unreadable)
    End Sub

    <Fact>
    Public Sub EnumeratorsHandOutAndSkipByCount()
        Dim infos(2) As DEBUG_PROPERTY_INFO
        infos(2).bstrName = "c"
        Dim properties As New EnumProperty(infos, 3)
        Dim fetched As UInteger
        Dim three(2) As DEBUG_PROPERTY_INFO
        ' After skipping one of the three entries, asking for 3 yields only 2, so Next returns
        ' S_FALSE. three(1) holds the former infos(2).
        Assert.Equal(VSConstants.S_OK, properties.Skip(1))
        Assert.Equal(VSConstants.S_FALSE, properties.Next(3, three, fetched))
        Assert.Equal(2UI, fetched)
        Assert.Equal("c", three(1).bstrName)

        Dim bounds As New List(Of BoundBreakpoint)
        For i As Integer = 1 To 3
            bounds.Add(New BoundBreakpoint(_engine, Nothing, Nothing))
        Next
        Dim boundEnum As New BoundBreakpointEnum(bounds)
        Dim one(0) As IDebugBoundBreakpoint2
        ' Two single skips reach the third breakpoint. Next then fills the one requested slot and
        ' returns 0, which is S_OK.
        boundEnum.Skip(1)
        boundEnum.Skip(1)
        Assert.Equal(0, boundEnum.Next(1, one, fetched))
        Assert.Same(bounds(2), one(0))

        Dim processes As New EnumProcess(New List(Of DebugProcess) From {_engine.Process, _engine.Process})
        Dim programs(2) As IDebugProcess2
        ' Asking for 3 of 2 processes fetches 2 and returns 1 (S_FALSE). A further Next at the end
        ' fetches 0 and again returns 1.
        Assert.Equal(1, processes.Next(3, programs, fetched))
        Assert.Equal(2UI, fetched)
        Assert.Equal(1, processes.Next(1, programs, fetched))
        Assert.Equal(0UI, fetched)
    End Sub

    <Fact>
    Public Sub PortsAreOnePerActiveTarget()
        Dim pool As TargetsPool = TargetsPool.GetInstance()
        ' This test uses the real shared pool and a real local target. It polls for up to 20 s
        ' until the target reports some availability.
        pool.AddTarget("LOCALHOST", "CYGWIN", "", 1)
        Dim until As Date = Date.Now.AddSeconds(20)
        While pool.GetAvalability("LOCALHOST", "CYGWIN") = 0 AndAlso Date.Now < until
            Thread.Sleep(50)
        End While
        Dim targets As List(Of String) = Nothing
        pool.GetActiveTargets(targets)
        Dim supplier As New PortSupplier()
        Dim count As UInteger
        ' Enumerating twice must give the same count, one port per active target, so a second
        ' enumeration does not add duplicate ports.
        For Each round As Integer In {1, 2}
            Dim ports As IEnumDebugPorts2 = Nothing
            supplier.EnumPorts(ports)
            ports.GetCount(count)
            Assert.Equal(CUInt(targets.Count), count)
        Next
        Dim all(CInt(count) - 1) As IDebugPort2
        Dim fetched As UInteger
        Dim ports2 As IEnumDebugPorts2 = Nothing
        supplier.EnumPorts(ports2)
        ports2.Next(count, all, fetched)
        Dim names = all.Select(Function(p) Name(p)).ToList()
        ' Ports are named user@host after their target, so the added target appears under that
        ' form.
        Assert.Contains("CYGWIN@LOCALHOST", names)
        pool.RemoveTarget("LOCALHOST", "CYGWIN")
    End Sub

    Private Shared Function Name(ByVal port As IDebugPort2) As String
        Dim text As String = Nothing
        port.GetPortName(text)
        Return text
    End Function

    <Theory>
    <InlineData("*stopped,reason=""exited-normally""", 252UI)>
    <InlineData("^error,msg=""The program is not being run.""", 253UI)>
    <InlineData("^exit", 254UI)>
    Public Sub ReaderReportsTheEndWithItsCode(ByVal record As String, ByVal code As UInteger)
        _engine._Debugger.Continue()
        ' Each record ends the run. The theory's data pairs each record with the exit code the
        ' session must report.
        _shell.Records.Add("^running" & vbCrLf & record & vbCrLf & "(gdb) " & vbCrLf)
        ' The reader shows an ^error record in a message box before it reports the end.
        While Not _session.Stopped.WaitOne(200)
            ' Every 200 ms, any open form whose type name contains "MessageBox" is closed.
            ' BeginInvoke closes it on the form's own thread, so the reader can go on and report
            ' the end.
            For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
                box.BeginInvoke(New Action(AddressOf box.Close))
            Next
        End While
        Assert.Equal(code, _session.ExitCode)
    End Sub
End Class
