' Drives a GDB process through three shell channels for the debug engine. Requests that need an
' answer are sent on the command channel and read back up to the prompt, while run, step and
' continue requests are sent without waiting and their output is consumed by a background reader
' thread. The two threads coordinate through _State and two reset events: SendAsyncCommand sets
' ASYNC_CMD and wakes the reader, which watches for running, stop, exit and error records and
' signals _CommandFinished once a prompt follows a stop. Work that must reach GDB while the target
' runs is wrapped in Breaks and Go. Variable data comes from temporary GDB variable objects, and
' frames are cached until the next asynchronous command.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.Debugger.Interop
Imports GalveVio.CommunicationCenter

''' <summary>
''' Holds one GDB session for one DebugProcess; Initialize must run before any other member, since
''' it sets the channels and starts the reader thread that asynchronous commands rely on.
''' </summary>
Friend Class GdbSession
   Inherits EngineBase


   ''' <summary>
   ''' Where the session stands for the reader thread and Breaks: PROMPT means GDB awaits input,
   ''' ASYNC_CMD is set when an asynchronous command is sent and lasts until ^running is read,
   ''' RUNNING follows ^running, INTERNAL_BREAK marks an interrupt made by Breaks whose stop is not
   ''' reported to the IDE, and EXITED and TERMINATED follow program exit and GDB exit or a read
   ''' timeout.
   ''' </summary>
   Private Enum GdbState As Integer
      PROMPT = 0
      RUNNING = 1
      ASYNC_CMD = 2
      INTERNAL_BREAK = 3
      EXITED = 4
      TERMINATED = 5
   End Enum


   ''' <summary>
   ''' _CommandChannel carries every GDB command and its output; _ControlChannel runs shell commands
   ''' that list processes and send interrupt signals; _OutputChannel is used here only to fill the
   ''' value ConfigureSession appends to the GDB start command.
   ''' </summary>
   Private _CommandChannel As IDorratecShell
   Private _ControlChannel As IDorratecShell
   Private _OutputChannel As IDorratecShell

   'gdb tasks
   Private _GDBExec As String
   Private _GDBWdir As String
   Private _GDBArgs As String
   Private _GDBEnv As String

   Private _AsyncReader As Thread
   ''' <summary>
   ''' Written by both the reader thread and the calling thread; the handshake between
   ''' SendAsyncCommand, ReadOutputLoop and Breaks depends on the order in which they write it.
   ''' </summary>
   Private _State As GdbState
   ''' <summary>
   ''' State seen by the latest Breaks, read by the next Go to decide whether to resume.
   ''' </summary>
   Private _SaveState As GdbState

   Private thisProcess As DebugProcess

   ''' <summary>
   ''' The exact command line used to launch GDB; Interrupt compares it with a process listing to
   ''' find the pid to signal when _ctrcPid is 0.
   ''' </summary>
   Private _StartCmdline As String

   ''' <summary>
   ''' Last thread and frame selected in GDB, so SelectThread and SelectFrame skip commands that
   ''' would change nothing; the reader sets the thread and resets the frame to 0 when the target
   ''' stops.
   ''' </summary>
   Private _ActiveThread As Integer
   Private _ActiveFrame As Integer

   ''' <summary>
   ''' Pid to signal on Interrupt; Attach sets it and Run resets it to 0, after which Interrupt
   ''' looks the process up by command line.
   ''' </summary>
   Private _ctrcPid As UInt32


   ''' <summary>
   ''' The reader thread starts here but blocks at once on _StartCommand, so no output is read until
   ''' the first asynchronous command.
   ''' </summary>
   Friend Overrides Sub Initialize(ByVal process As DebugProcess, ByVal exec As String, ByVal dir As String, ByVal args As String, ByVal env As String, ByVal mainShell As IDorratecShell, ByVal controlShell As IDorratecShell, ByVal consoleShell As IDorratecShell)
      thisProcess = process

      _CommandChannel = mainShell
      _ControlChannel = controlShell
      _OutputChannel = consoleShell

      _GDBExec = exec
      _GDBWdir = dir
      _GDBArgs = args
      _GDBEnv = env

      _AsyncReader = New Thread(AddressOf ReadOutputLoop)
      _AsyncReader.Name = ConfigKeys.GDBAsyncReader
      _AsyncReader.Start()
   End Sub


   ''' <summary>
   ''' ConfigureSession launches GDB and must succeed before SetEnvironment runs; the first failure
   ''' is logged and returned.
   ''' </summary>
   Friend Overrides Function Start() As Boolean

      Dim rc As Boolean = ConfigureSession()
      If rc = False Then
         Logger.Info("StartGdb failed")
         Return rc
      End If

      rc = SetEnvironment()
      If rc = False Then
         Logger.Info("SetEnvironment failed")
         Return rc
      End If

      Return rc

   End Function

   ''' <summary>
   ''' Loads the executable, passes the program arguments with a synchronous command when any are
   ''' set, then starts the program asynchronously so the reader thread tracks it. pid is returned
   ''' as 0 on every path, and _ctrcPid is cleared so Interrupt finds the process through the
   ''' listing.
   ''' </summary>
   Friend Overrides Function Run(ByRef pid As UInt32) As Boolean
      Dim rc As Boolean = False

      pid = 0

      rc = LoadExecutable()
      If rc = False Then
         Logger.Info(ConfigKeys.LoadImageFailed)
         Return rc
      End If


      Dim cmd As String
      Dim response As String
      If Not String.IsNullOrEmpty(_GDBArgs) Then
         cmd = ConfigKeys.ExecArguments & _GDBArgs
         SendSyncCommand(cmd, response)
      End If

      cmd = ConfigKeys.RunCommand
      rc = SendAsyncCommand(cmd)
      If rc = False Then
         MessageBox.Show("Run Failed: Send information to support")
      End If
      _ctrcPid = 0
      Return rc
   End Function

   ''' <summary>
   ''' Thread.Abort raises ThreadAbortException in the reader and Join waits for it to end, so the
   ''' reader is finished with the channels and state once this returns.
   ''' </summary>
   Friend Overrides Sub Shutdown()
      Utils.Message(ConfigKeys.AbortMessage)
      _AsyncReader.Abort()
      _AsyncReader.Join()
      Utils.Message(ConfigKeys.AbortOk)
   End Sub


   ''' <summary>
   ''' GDB must be back at its prompt before it will read the exit command, so a running target is
   ''' interrupted first, as an internal break that the IDE does not see, and its stop is awaited.
   ''' </summary>
   Friend Overrides Function Terminate() As Boolean
      Breaks()

      Dim cmd As String = ConfigKeys.ExitCommand
      SendAsyncCommand(cmd)
      ' The exit command is sent without waiting for its result, and Shutdown then aborts the
      ' reader whether or not ^exit has been read.
      TargetsPool.GetInstance().RemoveUsedTarget()

      Shutdown()

      Return True
   End Function

   Friend Overrides Function Interrupt() As Boolean
      Dim cmd As String
      Dim response As String = Nothing
      If _ctrcPid = 0 Then
         'When no PID known, break execution in using GDB client
         cmd = ConfigKeys.ListAllProcesses
         BashShellUtill.SendCommand(_ControlChannel, cmd, response)

         ' Each listing line is matched with ProcessLineRegEx, where group 1 is a pid and group 2
         ' a command line; the first line whose command line equals _StartCmdline is the one
         ' signalled. If no line matches, no signal is sent.
         Dim responseLines As String() = response.Split(ControlChars.Lf)
         For Each control As String In responseLines
            Dim lineRegEx As String = ConfigKeys.ProcessLineRegEx
            Dim match As Match = System.Text.RegularExpressions.Regex.Match(control, lineRegEx)

            If match.Success Then
               Dim commandLine As String = match.Groups(2).Value.ToString()

               If commandLine = _StartCmdline Then
                  Dim targetPID As String = match.Groups(1).Value.ToString()
                  Dim convTargetPID As Integer = Convert.ToInt32(targetPID)
                  ' SendInterrupt is followed by the pid parsed from that matching line. Only the first
                  ' match is signalled.
                  cmd = ConfigKeys.SendInterrupt & convTargetPID
                  BashShellUtill.SendCommand(_ControlChannel, cmd, response)
                  Exit For
               End If
            End If
         Next
      Else
         'When PID known, break execution by sending -INT signal from Linux
         cmd = ConfigKeys.SendInterrupt & _ctrcPid
         BashShellUtill.SendCommand(_ControlChannel, cmd, response)
      End If

      ' True is returned on every path; Breaks then waits on _CommandFinished for the stop that
      ' the signal causes.
      Return True
   End Function

   ''' <summary>
   ''' Selects the thread, runs a backtrace and reads group 1 of FoundBackTraceRegEx from each
   ''' matching line; since each match overwrites depth, the last matching line wins. depth stays 0
   ''' and False is returned when the thread cannot be selected or no line matches.
   ''' </summary>
   Friend Overrides Function GetStackDepth(ByVal threadNum As Integer, ByRef depth As UInteger) As Boolean
      Dim rc As Boolean = False
      depth = 0

      If SelectThread(threadNum) Then

         Dim cmd As String = ConfigKeys.BackTrace
         Dim response As String
         SendSyncCommand(cmd, response)
         Dim regEx As String = ConfigKeys.FoundBackTraceRegEx
         Dim found As List(Of Match) = New List(Of Match)
         If FindMatches(response, regEx, found) Then
            For Each v As Match In found
               Dim v1 As String = v.Groups(1).Value
               depth = Convert.ToUInt32(v1)
            Next
            rc = True
         Else
            MessageBox.Show(ConfigKeys.GetBackTraceFailed)
            Utils.Message(ConfigKeys.BackTraceResponse)
         End If
      End If
      Return rc
   End Function

   ''' <summary>
   ''' Returns a cached frame when one exists for this thread and frame number; otherwise selects
   ''' the frame, parses the GetFrame reply, builds a DebugStackFrame with its locals, parameters
   ''' and a display name, and caches it. The reader clears the cache at each asynchronous command,
   ''' so cached frames last only while the target stays stopped.
   ''' </summary>
   Friend Overrides Function GetStackFrame(ByVal thread As DebugThread, ByVal frameNum As Integer, ByRef frame As DebugStackFrame) As Boolean
      Dim rc As Boolean = False
      Dim threadNum As Integer = thread.ThreadNumber

      rc = _frameCache.TryGetFrame(threadNum, frameNum, frame)

      If rc = False AndAlso SelectFrame(threadNum, frameNum) Then
         Dim cmd As String = ConfigKeys.GetFrame
         Dim response As String
         SendSyncCommand(cmd, response)

         Dim regEx As String = ConfigKeys.FoundFrameLineRegEx
         Dim match As Match = System.Text.RegularExpressions.Regex.Match(response, regEx)

         If match.Success Then
            frame = New DebugStackFrame(thisProcess.Engine, thread, frameNum)

            'get the stack frame address
            frame.AddrMax = UInt32.Parse(match.Groups(1).Value, System.Globalization.NumberStyles.AllowHexSpecifier)
            frame.AddrMin = frame.AddrMax

            'get the stack frame function name
            frame.FunctionName = match.Groups(2).Value

            'get the stack frame file full path name, only if the file is available
            If match.Groups(3).Success Then
               frame.DocumentName = match.Groups(3).Value
            End If

            If match.Groups(4).Success Then
               frame.FullPathDocumentName = match.Groups(4).Value
            End If

            'get the stack frame line number
            If match.Groups(5).Success Then
               frame.LineNumber = Convert.ToUInt32(match.Groups(5).Value)
            End If

            'create a DebugDocumentContext object.
            frame.CreateDebugContext()


            'Local var list. The strings are not used to display the data. Allow retrieving the underlying
            'variable from the enum value 
            LoadLocals(threadNum, frameNum, frame._Locals)

            '---- the function name including the param list

            'construct the parameters list
            LoadParameters(threadNum, frameNum, frame._Parameters)

            'construct the function full name
            Dim first As Boolean = True

            ' Builds the display name: function main with parameters argc = 1 and argv = 0x7ffc
            ' becomes "main (argc = 1, argv = 0x7ffc )", then gains " at main.c:12" when groups 3
            ' and 5 matched or group 7 otherwise, and finally " Address = 0x" plus the hex digits
            ' of group 1.
            frame.FunctionName &= " ("

            Dim p As VariableInfo
            For Each p In frame._Parameters
               If first = True Then
                  first = False
               Else
                  frame.FunctionName &= ", "
               End If

               frame.FunctionName &= p.FullName & " = " & p.Value
            Next

            frame.FunctionName &= " )"

            'function name and line num
            If match.Groups(3).Success AndAlso match.Groups(5).Success Then
               frame.FunctionName &= " at " & match.Groups(3).Value & ":" & match.Groups(5).Value
            ElseIf match.Groups(7).Success Then
               frame.FunctionName &= " at " & match.Groups(7).Value
            End If

            'function address
            If match.Groups(1).Success Then
               frame.FunctionName &= " Address = 0x" & match.Groups(1).Value
            End If

            'Unique the data 
            _frameCache.AddFrame(threadNum, frameNum, frame)
            rc = True
         End If

      End If

      Return rc
   End Function


   ''' <summary>
   ''' Turns the IDE's full name into a dotted path by replacing each ReplaceFullNameRegEx match
   ''' with a dot, creates a variable object for it, assigns val through that object's name and
   ''' deletes the object whether or not the assignment succeeded. False is returned when the object
   ''' cannot be created or the reply is not a success.
   ''' </summary>
   Friend Overrides Function SetVariable(ByVal variable As String, ByVal val As String) As Boolean
      Dim rc As Boolean = False

      Dim varToEval As String = System.Text.RegularExpressions.Regex.Replace(variable, ConfigKeys.ReplaceFullNameRegEx, ".")

      Dim evalName As String
      Dim evalNumOfChildren As Integer
      Dim evalVal As String
      Dim evalType As String

      If EvalVariable(varToEval, evalName, evalNumOfChildren, evalVal, evalType) Then
         Dim setCommand As String = ConfigKeys.SetValue
         setCommand &= evalName & " "
         setCommand &= val

         Dim response As String
         SendSyncCommand(setCommand, response)
         If IsSuccessResponse(response) Then
            rc = True
         End If

         DeleteVariable(evalName)
      End If

      Return rc
   End Function

   ''' <summary>
   ''' Returns a new, possibly empty list. A variable object is created for the root name, the part
   ''' of fullName before the first dot, GetChildrenByEval walks from it down the rest of the path,
   ''' and the root object is deleted afterwards.
   ''' </summary>
   Friend Overrides Sub GetChildren(ByVal engine As BribeVio, ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal fullName As String, ByVal parent As DebugProperty, ByRef tmpChildrenList As List(Of DebugProperty))
      tmpChildrenList = New List(Of DebugProperty)

      If SelectFrame(threadNum, frameNum) = False Then
         Return
      End If

      Dim names As String() = fullName.Split("."c)
      Dim evalName As String
      Dim evalNumOfChildren As Integer
      Dim evalVal As String
      Dim evalType As String
      If EvalVariable(names(0), evalName, evalNumOfChildren, evalVal, evalType) Then
         GetChildrenByEval(engine, threadNum, frameNum, parent, evalName, fullName, tmpChildrenList, DebugFlags.IsDocumentation Or DebugFlags.IsGeneric Or DebugFlags.IsEvent Or DebugFlags.HasValueOverride)
         DeleteVariable(evalName)
      End If
   End Sub


   Private Sub GetChildrenByEval(ByVal _engine As BribeVio, ByVal _threadNum As Integer, ByVal _frameNum As Integer, ByVal _parent As DebugProperty, ByVal _evalName As String, ByVal _name As String, ByRef _varList As List(Of DebugProperty), ByVal _evalFlags As UInt64)
      Dim varCommand As String

      Dim evalName As String = _evalName
      ' Maps the IDE path onto the variable object name: with _evalName var3 and _name dir.d_name,
      ' evalName becomes var3.d_name.
      Dim index As Integer = _name.IndexOf("."c)
      If index <> -1 Then
         evalName &= _name.Substring(index, _name.Length - index)
      End If

      Dim response As String = ""
      index = 0

      Dim names As String() = evalName.Split("."c)

      varCommand = ConfigKeys.GetVarCommand
      ' GetVarCommand is sent for each prefix in turn, var3 and then var3.d_name, and only the
      ' reply to the last one is kept for parsing.
      For Each name As String In names
         varCommand &= name
         response = ""
         SendSyncCommand(varCommand, response)
         varCommand &= "."c
      Next

      'response should be now similar to:
      '--------
      'var3 = (DIRENT *) 0x8b945c0
      '{
      '  d_ino = 383652,
      '  d_off = 200,
      '  d_reclen = 16,
      '  d_type = 4 '\004',
      '  d_name = "HelloWorld.cpp"
      '}
      '------------------
      Dim basicInfoRegEx As String = ConfigKeys.BasicInfoRegEx
      Dim match As Match = System.Text.RegularExpressions.Regex.Match(response, basicInfoRegEx)
      Dim par As Integer = 0
      Dim br As Integer = 0
      ' Each segment from an OpenBracket or Comma marker up to the next closing brace is handed to
      ' GetChildrenSingleLayer as one child.
      par = response.IndexOf(ConfigKeys.OpenBracket, 0)
      br = response.IndexOf("}"c, par + 1)

      Dim saveRespose As String
      ' The loop ends when no further Comma marker follows the previous closing brace; if no
      ' OpenBracket marker is found, no child is read.
      While (par <> -1) AndAlso par < response.Length
         saveRespose = response.Substring(par, br - par)
         GetChildrenSingleLayer(_engine, _threadNum, _frameNum, _parent, _evalName, _name, saveRespose, _varList, _evalFlags)
         par = response.IndexOf(ConfigKeys.Comma, br)
         br = response.IndexOf("}"c, par + 1)
      End While


   End Sub

   ''' <summary>
   ''' Reads one child from a reply segment with ChildInfoRegEx, whose groups give path, name, child
   ''' count, type and value, and adds it as a VariableContainerProperty named _name, a dot and the
   ''' child name. A segment that does not match, or whose first group did not take part, adds
   ''' nothing.
   ''' </summary>
   Private Sub GetChildrenSingleLayer(ByVal _engine As BribeVio, ByVal _threadNum As Integer, ByVal _frameNum As Integer, ByVal _parent As DebugProperty, ByVal _evalName As String, ByVal _name As String, ByVal _response As String, ByRef _varsList As List(Of DebugProperty), ByVal _evalFlags As UInt64)
      Dim childInfoRegEx As String = ConfigKeys.ChildInfoRegEx
      Dim match As Match = System.Text.RegularExpressions.Regex.Match(_response, childInfoRegEx)

      If match.Success = False OrElse match.Groups(1).Success = False Then
         Return
      End If

      Dim fullPath As String = match.Groups(1).Value
      Dim varName As String = match.Groups(2).Value
      Dim numOfChildren As Integer = Convert.ToInt32(match.Groups(3).Value)
      Dim varType As String = match.Groups(4).Value
      Dim varValue As String = match.Groups(5).Value

      ' An entry named public, private or protected is an unnamed layer rather than a member. It
      ' is expanded recursively with its name added to the path instead of being listed.
      If varName = ConfigKeys.PublicLayer OrElse varName = ConfigKeys.PrivateLayer OrElse varName = ConfigKeys.ProtectedLayer Then
         Dim complexTypeEvalFlags As UInt64
         complexTypeEvalFlags = DebugFlags.IsLocalVariable Or DebugFlags.IsGeneric Or DebugFlags.HasValueOverride

         If varName = ConfigKeys.FieldMemberName Then
            complexTypeEvalFlags = complexTypeEvalFlags Or DebugFlags.IsField
         End If

         If varName = ConfigKeys.PropertyMemberName Then
            complexTypeEvalFlags = complexTypeEvalFlags Or DebugFlags.IsProperty
         End If

         If varName = ConfigKeys.NestedMemberName Then
            complexTypeEvalFlags = complexTypeEvalFlags Or DebugFlags.IsNested
         End If


         ' For example, a public layer under obj is expanded as obj.public, so its members are
         ' listed as obj.public.x and so on while the layer itself is not listed; the recursion
         ' restarts from the root variable object and resends the prefix commands for the longer
         ' path.
         Dim _fullName As String = _name & "." & varName

         GetChildrenByEval(_engine, _threadNum, _frameNum, _parent, _evalName, _fullName, _varsList, complexTypeEvalFlags)
         Return
      End If

      Dim dbgProperty As New VariableContainerProperty(_engine, _threadNum, _frameNum, _name & "." & varName, varName, varValue, varType, _evalFlags, False, _parent, numOfChildren)
      _varsList.Add(dbgProperty)

   End Sub

   'this method makes a single step over the current line
   Friend Overrides Sub StepOver()

      ' Like the other step and continue commands this returns at once; the stop that follows is
      ' found and reported by ReadOutputLoop.
      Dim cmd As String = ConfigKeys.StepOverCommand
      SendAsyncCommand(cmd)

   End Sub

   'this method makes a single step into the current line
   Friend Overrides Sub StepIn()

      Dim cmd As String = ConfigKeys.StepInCommand
      SendAsyncCommand(cmd)

   End Sub

   'this method steps out of the current function
   Friend Overrides Sub StepOut()

      'Initialiaze the active frame
      SelectFrame(_ActiveThread, 0)
      ' SelectFrame sends nothing when _ActiveFrame is already 0, so a frame command goes out only
      ' if stack inspection moved GDB's selection.
      Dim cmd As String = ConfigKeys.StepOutCommand

      SendAsyncCommand(cmd)

   End Sub

   'this method steps one machine instruction
   Friend Overrides Sub StepInstruction()

      Dim cmd As String = ConfigKeys.StepInstructionCommand
      SendAsyncCommand(cmd)

   End Sub

   Friend Overrides Sub [Continue]()

      Dim cmd As String = ConfigKeys.ContinueCommand
      SendAsyncCommand(cmd)

   End Sub

   ''' <summary>
   ''' Used by Go to restart a target that Breaks interrupted.
   ''' </summary>
   Friend Overrides Sub [Resume]()

      Dim cmd As String = ConfigKeys.ResumeCommand
      SendAsyncCommand(cmd)

   End Sub

   ''' <summary>
   ''' Skipped once the reader has marked GDB terminated. Unlike the enable, disable and create
   ''' paths, the command is sent without first interrupting a running target.
   ''' </summary>
   Friend Overrides Sub DeleteBreakpoint(ByVal breakpointNumber As Integer)

      If _State = GdbState.TERMINATED Then
         Return
      End If

      Dim cmd As String = ConfigKeys.DeleteBreakpoint
      cmd &= breakpointNumber

      Dim response As String
      SendSyncCommand(cmd, response)

      If IsSuccessResponse(response) = False Then
         MessageBox.Show(ConfigKeys.DeleteBreakpointFailed)
      End If

   End Sub

   'GDB specific method
   Friend Overrides Sub EnableBreakpoint(ByVal breakpointNumber As Integer)

      ' Breaks brings GDB back to its prompt if the target is running so the synchronous command
      ' gets an answer, and Go resumes the target afterwards only if Breaks found it running or
      ' starting.
      Breaks()

      Dim cmd As String = ConfigKeys.EnableBreakpoint
      cmd &= breakpointNumber

      Dim response As String
      SendSyncCommand(cmd, response)

      If IsSuccessResponse(response) = False Then
         MessageBox.Show(ConfigKeys.EnableBreakpointFailed & breakpointNumber)
      End If


      Go()

   End Sub

   'GDB specific method
   Friend Overrides Sub DisableBreakpoint(ByVal breakpointNumber As Integer)

      ' Same interrupt, command and resume order as EnableBreakpoint.
      Breaks()

      Dim cmd As String = ConfigKeys.DisableBreakpoint
      cmd &= breakpointNumber

      Dim response As String
      SendSyncCommand(cmd, response)

      If IsSuccessResponse(response) = False Then
         MessageBox.Show(ConfigKeys.DisableBreakpointFailed & breakpointNumber)
      End If

      Go()

   End Sub

   Friend Overrides Sub GetHitCount(ByVal breakpointNumber As Integer, ByRef pdwHitCount As UInteger)
      pdwHitCount = 0
   End Sub


   Friend Overrides Sub SetCondition(ByVal breakpointNumber As Integer, ByVal bpCondition As BP_CONDITION)
      Breaks()

      bpCondition.bstrCondition.Replace(" ", "")
      ' The command is CondBreakpoint, the number, a space and the condition: breakpoint 3 with
      ' condition x>5 gives CondBreakpoint followed by "3 x>5".
      Dim cmd As String = ConfigKeys.CondBreakpoint & breakpointNumber & " " & bpCondition.bstrCondition
      Dim response As String
      SendSyncCommand(cmd, response)

      If IsSuccessResponse(response) = False Then
         MessageBox.Show(ConfigKeys.SetBreakpointCondition & breakpointNumber)
      End If

      Go()
   End Sub

   Friend Overrides Sub SetHitCount(ByVal breakpointNumber As Integer, ByVal dwHitCount As UInteger)
   End Sub

   Friend Overrides Sub SetPassCount(ByVal breakpointNumber As Integer, ByVal bpPassCount As BP_PASSCOUNT)
   End Sub


   Friend Overrides Function CreateBreakpoint(ByVal fileName As String, ByVal lineNumber As UInteger, ByVal condition As String, ByVal passCount As UInteger, ByRef breakpointNumber As Integer) As Boolean
      Dim rc As Boolean = False
      breakpointNumber = -1

      Breaks()

      Dim cmd As String = ConfigKeys.CreateBreakpoint
      Dim con As String

      If (condition IsNot Nothing) Then
         con = condition.Replace(" ", "")
         cmd &= ConfigKeys.ConditionPrefix & con
      End If

      If passCount <> 0 Then
         cmd &= ConfigKeys.IgnoreCountPrefix & passCount
      End If

      Dim response As String
      cmd &= " " & fileName & ":" & lineNumber
      SendSyncCommand(cmd, response)

      Dim regEx As String = ConfigKeys.InsertedBreakpointRegEx
      Dim match As Match = System.Text.RegularExpressions.Regex.Match(response, regEx)
      If match.Success Then
         Dim num As String = match.Groups(1).Value
         breakpointNumber = Convert.ToInt32(num)
         rc = True
      End If

      Go()

      Return rc
   End Function

   ''' <summary>
   ''' Tries a variable object first, which yields type and child count; if GDB cannot create one,
   ''' the expression is printed instead and only its value is read, with type set to
   ''' CheckTypeString. In that fallback numOfChildren keeps the -1 EvalVariable writes on failure.
   ''' errorMessage is preset and not cleared on success, so the return value is what tells success.
   ''' </summary>
   Friend Overrides Function EvaluateExpression(ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal expression As String, ByRef name As String, ByRef value As String, ByRef type As String, ByRef numOfChildren As Integer, ByRef errorMessage As String) As Boolean

      Dim rc As Boolean = False
      name = Nothing
      value = Nothing
      type = Nothing
      numOfChildren = 0
      errorMessage = ConfigKeys.EvaluateFailed

      If SelectFrame(threadNum, frameNum) = False Then
         Return False
      End If

      Dim evalName As String
      If EvalVariable(expression, evalName, numOfChildren, value, type) Then
         name = expression
         rc = True
         DeleteVariable(evalName)
      Else
         Dim cmd As String = ConfigKeys.Print
         ' In this path name returns the expression with its spaces removed, whereas the first
         ' path returns it as given.
         expression = expression.Replace(" ", "")
         cmd &= expression

         Dim response As String
         SendSyncCommand(cmd, response)

         Dim regEx As String = ConfigKeys.FoundExpressionRegEx
         Dim match As Match = System.Text.RegularExpressions.Regex.Match(response, regEx)

         If match.Success Then
            name = expression
            type = ConfigKeys.CheckTypeString
            value = match.Groups(1).Value
            rc = True
         End If
      End If

      Return rc

   End Function

   ''' <summary>
   ''' Sends a request built from addr, MemoryReadFormat and dwCount, takes group 2 of
   ''' GetMemoryRegEx as the dump and parses each MemoryRegEx match as a hex byte into rgbMemory in
   ''' order. At most dwCount bytes are stored and the rest are counted unreadable: with dwCount 16
   ''' and 10 parsed bytes, pdwRead is 10 and pdwUnreadable 6. If the reply does not match, False is
   ''' returned with pdwRead 0 and pdwUnreadable unchanged.
   ''' </summary>
   Friend Overrides Function ReadMemory(ByVal addr As UInt64, ByVal dwCount As UInteger, ByVal rgbMemory As Byte(), ByRef pdwRead As UInteger, ByRef pdwUnreadable As UInteger) As Boolean

      Dim rc As Boolean = False
      pdwRead = 0
      Dim response As String
      pdwRead = 0

      Dim cmd As String = ConfigKeys.GetMemoryStr & addr & ConfigKeys.MemoryReadFormat & dwCount

      SendSyncCommand(cmd, response)

      Dim regEx As String = ConfigKeys.GetMemoryRegEx
      Dim match As Match = System.Text.RegularExpressions.Regex.Match(response, regEx)


      If match.Success Then

         Dim content As String = match.Groups(2).Value


         Dim memory As MatchCollection = System.Text.RegularExpressions.Regex.Matches(content, ConfigKeys.MemoryRegEx)

         Dim i As UInteger = 0

         'Fill dwCount bytes in rgbMemory
         For Each m As Match In memory
            If i >= dwCount Then
               Exit For
            End If

            Dim value As Integer = Integer.Parse(m.Groups(1).Value, System.Globalization.NumberStyles.AllowHexSpecifier)
            rgbMemory(i) = CByte(value)

            i += 1UI
         Next

         pdwRead = i
         pdwUnreadable = dwCount - i

         rc = True
      End If


      Return rc

   End Function


   ''' <summary>
   ''' Reads instructions in spans of 50 addresses until dwInstructions entries are filled or a span
   ''' yields no match. Each entry moves current to its own address, so the next span starts at the
   ''' last instruction read, and skipFirst drops that instruction when it reappears as the first
   ''' match: a span from 0x1000 to 0x1032 ending at 0x102E is followed by one from 0x102E to 0x1060
   ''' whose first match is skipped. True means at least one instruction was read.
   ''' </summary>
   Friend Overrides Function Disassemble(ByVal address As UInteger, ByVal dwInstructions As UInteger, ByVal prgDisassembly As DisassemblyData(), ByRef pdwInstructionsRead As UInteger) As Boolean

      Dim rc As Boolean = False

      pdwInstructionsRead = 0

      Dim i As UInteger = 0
      Dim [next] As UInteger = address + 50UI
      Dim current As UInteger = address
      Dim skipFirst As Boolean = False

      Do
         Dim cmd As String = ConfigKeys.GetDisassembly & current & ConfigKeys.EndAddressPrefix & [next] & ConfigKeys.DisassemblyMode
         Dim response As String
         SendSyncCommand(cmd, response)

         Dim regEx As String = ConfigKeys.FrameRegEx & "|" & ConfigKeys.FoundAtRegEx

         Dim match As MatchCollection = System.Text.RegularExpressions.Regex.Matches(response, regEx)

         If match.Count > 0 Then
            For Each m As Match In match
               If skipFirst Then
                  skipFirst = False
                  Continue For
               End If

               If i >= dwInstructions Then
                  Exit For
               End If

               ' Each field filled is flagged in dwFields with its DSF value so the consumer knows
               ' which strings are set; the offset is flagged only when group 3 matched.
               prgDisassembly(i).bstrAddress = m.Groups(1).Value
               prgDisassembly(i).dwFields = prgDisassembly(i).dwFields Or enum_DISASSEMBLY_STREAM_FIELDS.DSF_ADDRESS

               ' The CapitalHex text is removed before the address is parsed as hex to place the
               ' next span.
               Dim addr As String = m.Groups(1).Value.Replace(ConfigKeys.CapitalHex, "")
               current = UInteger.Parse(addr, System.Globalization.NumberStyles.HexNumber)
               [next] = current + 50UI


               If m.Groups(3).Success Then
                  prgDisassembly(i).bstrAddressOffset = m.Groups(3).Value
                  prgDisassembly(i).dwFields = prgDisassembly(i).dwFields Or enum_DISASSEMBLY_STREAM_FIELDS.DSF_ADDRESSOFFSET
               End If

               prgDisassembly(i).bstrOpcode = m.Groups(4).Value
               prgDisassembly(i).dwFields = prgDisassembly(i).dwFields Or enum_DISASSEMBLY_STREAM_FIELDS.DSF_OPCODE
               i += 1UI

            Next

            skipFirst = True
         Else
            Exit Do
         End If
      Loop While i < dwInstructions 'end of do while


      pdwInstructionsRead = i

      If pdwInstructionsRead > 0 Then
         rc = True
      End If

      Return rc

   End Function

   ''' <summary>
   ''' SendSyncCommand returns True on every path, so the outcome rests on IsSuccessResponse. On
   ''' success the existing threads are registered from info threads and pid becomes the target of
   ''' interrupt signals.
   ''' </summary>
   Friend Overrides Function Attach(ByVal pid As UInteger) As Boolean
      Dim startAttach As Boolean = False
      Dim cmd As String = "attach " & pid

      Dim response As String
      startAttach = SendSyncCommand(cmd, response)

      If startAttach AndAlso IsSuccessResponse(response) = False Then
         MessageBox.Show("Run Failed: Send information to support")
         MessageBox.Show(response)

         startAttach = False
      Else
         AddThreads()
         _ctrcPid = pid
      End If

      Return startAttach
   End Function


   ''this method startup a gdb process
   Friend Overridable Function ConfigureSession() As Boolean
      Dim result As Boolean = False

      Dim realDirectory As String
      BashShellUtill.GetTTY(_OutputChannel, realDirectory)
      Dim consolePrompt As String = _CommandChannel.GetPrompt()
      Dim switchPrompt As String = String.Format(ConfigKeys.PromptFormat, consolePrompt)
      _CommandChannel.SetPrompt(switchPrompt)


      _StartCmdline = ConfigKeys.Gdbbrag & realDirectory
      Dim response As String

      result = SendSyncCommand(_StartCmdline, response)

      If result = False Then
         MessageBox.Show(ConfigKeys.GdbBragFailed)
      End If

      'need to set the height output to to big so the gdb will not page the response and will
      'send "press any key to see more" message which will interfere with our response
      Dim setHeight As String = "set height 0"
      ' The returned result reflects this step; a failed launch above is reported by a message but
      ' does not change it.
      result = SendSyncCommand(setHeight, response)
      If result = False OrElse IsSuccessResponse(response) = False Then
         MessageBox.Show("Set Hight Failed")
      End If

      Return result
   End Function

   ''' <summary>
   ''' Changes GDB's working directory when one is set and stops there if that fails; otherwise
   ''' loads the executable. The result is whether the last command sent got a success reply.
   ''' </summary>
   Friend Overridable Function LoadExecutable() As Boolean
      Dim result As Boolean = False
      Dim cmd As String
      Dim response As String

      If Nothing IsNot _GDBWdir Then
         cmd = ConfigKeys.CD & _GDBWdir
         SendSyncCommand(cmd, response)
         result = IsSuccessResponse(response)
         If result = False Then
            MessageBox.Show(ConfigKeys.CDFailed)
            Return result
         End If
      End If

      cmd = ConfigKeys.FileGDBExec & _GDBExec
      SendSyncCommand(cmd, response)
      result = IsSuccessResponse(response)
      If result = False Then
         MessageBox.Show(ConfigKeys.SetExecutableFailed)
      End If

      Return result

   End Function

   Friend Overridable Function SetEnvironment() As Boolean
      Return True
   End Function

   ''' <summary>
   ''' Ends the read loop in SendSyncCommand: the accumulated reply counts as complete once
   ''' PromptRegEx matches it.
   ''' </summary>
   Friend Overridable Function IsPromptResponse(ByVal response As String) As Boolean
      Dim found As Boolean = False

      If System.Text.RegularExpressions.Regex.IsMatch(response, ConfigKeys.PromptRegEx) Then
         found = True
      End If

      Return found

   End Function

   ''' <summary>
   ''' A reply counts as successful when DataInfoSimpleResponse matches anywhere in it.
   ''' </summary>
   Friend Overridable Function IsSuccessResponse(ByVal response As String) As Boolean
      Dim found As Boolean = False

      Dim regEx As String = ConfigKeys.DataInfoSimpleResponse
      If System.Text.RegularExpressions.Regex.IsMatch(response, regEx) Then
         found = True
      End If

      Return found

   End Function

   'Collects every line of the response that matches the regEx
   Friend Overridable Function FindMatches(ByVal response As String, ByVal regEx As String, ByRef found As List(Of Match)) As Boolean

      ' Matches are appended to the caller's list, which must already exist; lines are split on
      ' Lf, so each keeps any trailing Cr.
      Dim rc As Boolean = False

      Dim resArr As String() = response.Split(ControlChars.Lf)
      For Each s As String In resArr
         Dim match As Match = System.Text.RegularExpressions.Regex.Match(s, regEx)
         If match.Success Then
            found.Add(match)
            rc = True
         End If
      Next

      Return rc

   End Function


   ''this method is for setting active thread number for gdb
   Friend Overridable Function SelectThread(ByVal threadNum As Integer) As Boolean
      ' Returns True without a command when threadNum is already active; on failure the cached
      ' thread is left as it was and the reply is logged.
      Dim rc As Boolean = True
      If _ActiveThread <> threadNum Then
         Dim cmd As String = ConfigKeys.ActivateThread & threadNum

         Dim response As String
         SendSyncCommand(cmd, response)

         If IsSuccessResponse(response) Then
            _ActiveThread = threadNum
         Else
            Utils.Message(ConfigKeys.ActivateThreadFailed & response)
            rc = False
         End If
      End If

      Return rc
   End Function

   'this logic is used for setting active frame for gdb
   Friend Overridable Function SelectFrame(ByVal threadNum As Integer, ByVal frame As Integer) As Boolean

      ' The thread is selected first because a frame number only has meaning within a thread; a
      ' failed thread selection stops before any frame command.
      Dim rc As Boolean = SelectThread(threadNum)

      If rc AndAlso _ActiveFrame <> frame Then
         Dim cmd As String = ConfigKeys.SelectFrame & frame

         Dim response As String
         SendSyncCommand(cmd, response)

         rc = IsSuccessResponse(response)
         If rc Then
            _ActiveFrame = frame
         End If
      End If

      Return rc

   End Function

   'get thread frame local variables list
   Friend Overridable Sub LoadLocals(ByVal threadNum As Integer, ByVal frameNum As Integer, ByRef vars As List(Of VariableInfo))

      ' Lists local names with LocalsCommand and group 1 of LocalVarRegEx, then evaluates each
      ' through a temporary variable object for value, type and child count; names that cannot be
      ' evaluated are left out of vars.
      If SelectFrame(threadNum, frameNum) = False Then
         Return
      End If

      Dim cmd As String = ConfigKeys.LocalsCommand
      Dim response As String
      SendSyncCommand(cmd, response)

      Dim localVarRegEx As String = ConfigKeys.LocalVarRegEx
      Dim localVarMatchCollection As MatchCollection = System.Text.RegularExpressions.Regex.Matches(response, localVarRegEx)
      'Scan for "symbolName" Match
      For i As Integer = 0 To localVarMatchCollection.Count - 1 Step 1
         Dim variableName As String = localVarMatchCollection.Item(i).Groups(1).Value
         Dim evalName As String
         Dim evalNumOfChildren As Integer
         Dim evalValue As String
         Dim evalType As String
         If EvalVariable(variableName, evalName, evalNumOfChildren, evalValue, evalType) Then
            Dim var As New VariableInfo()
            var.FullName = variableName
            var.Name = variableName
            var.Value = evalValue
            var.Type = evalType
            var.ChildCount = evalNumOfChildren
            vars.Add(var)
            DeleteVariable(evalName)
         End If
      Next

   End Sub


   'get thread frame full parameters list
   Friend Overridable Sub LoadParameters(ByVal threadNum As Integer, ByVal frameNum As Integer, ByRef paramList As List(Of VariableInfo))

      If SelectFrame(threadNum, frameNum) = False Then
         Return
      End If

      ' Same pattern as LoadLocals for the arguments of frameNum, which is appended twice to
      ' ParametersCommand; parameters are added in the order GDB lists them, and GetStackFrame
      ' shows them in that order.
      Dim cmd As String = ConfigKeys.ParametersCommand & frameNum & " " & frameNum
      Dim response As String
      SendSyncCommand(cmd, response)

      Dim regExStr As String = ConfigKeys.GetParamListRegEx
      'get the first parameter
      'str = "symbol = (IFC &) @0x8069f88, *_Parent = "
      Dim localVarMatchCollection As MatchCollection = System.Text.RegularExpressions.Regex.Matches(response, regExStr)

      For i As Integer = 0 To localVarMatchCollection.Count - 1 Step 1
         Dim variableName As String = localVarMatchCollection.Item(i).Groups(1).Value
         Dim evalName As String
         Dim evalNumOfChildren As Integer
         Dim evalValue As String
         Dim evalType As String
         If EvalVariable(variableName, evalName, evalNumOfChildren, evalValue, evalType) Then
            Dim var As New VariableInfo()
            var.FullName = variableName
            var.Name = variableName
            var.Value = evalValue
            var.Type = evalType
            var.ChildCount = evalNumOfChildren
            paramList.Add(var)
            DeleteVariable(evalName)
         End If
      Next
   End Sub


   'this method - sends gdb command and get the response. status should be updated
   Friend Overridable Function SendSyncCommand(ByVal cmd As String, ByRef response As String) As Boolean
      Logger.Debug(ConfigKeys.SendSyncCommandPrefix & cmd)

      _CommandChannel.Send(cmd)

      ' Pieces from PromptReceive are appended until the text matches the prompt pattern or
      ' PromptReceive yields Nothing, and the reply is whatever arrived. True is returned in every
      ' case, so callers inspect the reply itself.
      response = ""

      'Look for the end of response (prompt)
      Do
         Dim receive As String
         _CommandChannel.PromptReceive(receive)
         If receive Is Nothing Then
            Exit Do
         End If
         response &= receive
      Loop While IsPromptResponse(response) = False

      'write response to log file
      Logger.Debug("SendSyncCommand RESPONSE:" & response)

      Return True
   End Function

   'this method - sends gdb command async to execute
   Friend Overridable Function SendAsyncCommand(ByVal cmd As String) As Boolean
      Logger.Debug("SendAsyncCommand:" & cmd)

      ' The order matters: _CommandFinished is reset and the state set to ASYNC_CMD before the
      ' reader is woken and the command sent, so the reader cannot see a stale PROMPT and stop at
      ' once, and Breaks waits for this command's stop rather than an earlier one.
      _CommandFinished.Reset()
      _State = GdbState.ASYNC_CMD
      _StartCommand.Set()
      _CommandChannel.Send(cmd)

      Return True

   End Function

   'this method is used to read the responses from the command pin (recived from the command promt). It's also
   'monitor the runing state of the program and notify VS when event raised
   Friend Sub ReadOutputLoop()

      ' Each pass of the outer loop serves one asynchronous command: it waits to be woken, clears
      ' cached frames because the target is about to move, and reads until the state becomes
      ' PROMPT. Both loops end once _Alive is cleared by ^exit or a read timeout.
      While _Alive

         Dim control As Boolean = False

         _StartCommand.WaitOne()
         ' Consumed on waking, so a command sent while this one is read wakes the loop again.
         _StartCommand.Reset()

         _frameCache.Clear()
         Dim lastChunk As String = ""

         While _Alive AndAlso _State <> GdbState.PROMPT
            Dim chunk As String
            Dim sz As Integer = _CommandChannel.NonPromptReceive(chunk)
            ' A size of -1 from NonPromptReceive is taken as a timeout and ends the session: the
            ' state becomes TERMINATED and both loops exit.
            If sz = -1 Then
               Logger.Debug(ConfigKeys.AsyncThreadReaderTimeOut)
               _State = GdbState.TERMINATED
               _Alive = False
               Exit While
            End If

            lastChunk &= chunk

            'Split lines according to Lf, leaving Cr as the last character in each line. The text
            'after the last Lf is not a whole line yet, so it waits for the next pass.
            Dim lines As String() = lastChunk.Split(ControlChars.Lf)
            ' For example, "^running\r\n(gd" yields the complete line "^running\r" here, while
            ' "(gd" waits for the next pass.
            For Each line As String In lines.Take(lines.Length - 1)
               Logger.Debug(ConfigKeys.AsyncThreadReaderLine & line)

               ' Thread created and exited records keep thisProcess's thread list in step; group 2
               ' is the thread id passed on.
               Dim regEx As String = ConfigKeys.ThreadCreateRegEx
               Dim match As Match = System.Text.RegularExpressions.Regex.Match(line, regEx)

               If match.Success Then
                  Dim gid As String = match.Groups(1).Value.ToString()
                  Dim tid As String = match.Groups(2).Value.ToString()
                  thisProcess.AddThread(tid)

                  Logger.Debug(ConfigKeys.AsyncThreadReaderThreadCreated, tid)

               End If

               regEx = ConfigKeys.ThreadExitRegEx
               match = System.Text.RegularExpressions.Regex.Match(line, regEx)

               If match.Success Then
                  Dim gid As String = match.Groups(1).Value.ToString()
                  Dim tid As String = match.Groups(2).Value.ToString()

                  If Not thisProcess.RemoveThread(tid) Then
                     MessageBox.Show(ConfigKeys.RemoveThreadFailed)
                  End If

                  Logger.Debug(ConfigKeys.AsyncThreadReaderThreadExit, tid)
               End If

               regEx = ConfigKeys.AsyncMonitor
               ' A line matching AsyncMonitor is a stop. With a thread id it is a break in that
               ' thread, which becomes the active thread at frame 0 and is reported to the IDE
               ' unless Breaks caused it; without one the program has exited.
               If System.Text.RegularExpressions.Regex.IsMatch(line, regEx) Then

                  regEx = ConfigKeys.ThreadIDSwitchRegEx

                  match = System.Text.RegularExpressions.Regex.Match(line, regEx)

                  If match.Success Then
                     Dim tid As String = match.Groups(1).Value.ToString
                     _ActiveThread = Convert.ToInt32(tid)
                     _ActiveFrame = 0

                     If _State <> GdbState.INTERNAL_BREAK AndAlso thisProcess.OnBreak(tid) = False Then
                        Logger.Error(ConfigKeys.notifyFailure)
                        MessageBox.Show("Critical Error: faield to break VS")
                        'This criticl failure is not recoveralble. Breaking VS is necessary part of adapter work
                        Exit For
                     End If

                     ' control marks this command as finished so the next (gdb) prompt ends the
                     ' wait; the prompt GDB prints right after ^running leaves control False and
                     ' reading goes on.
                     control = True
                  Else
                     'Only in case of program exit that the Thread is outside IF, so if we are here then we are exiting
                     'the program
                     Logger.Debug("AsyncThreadReader _State = enum_GDBState.EXITED")
                     _State = GdbState.EXITED
                     thisProcess.Engine.ProgramStopped(thisProcess, 252UI)
                     control = True
                  End If
               End If

               regEx = "^\^running\r"

               match = System.Text.RegularExpressions.Regex.Match(line, regEx)

               ' A break asked for before this record was read stays an internal break.
               If match.Success AndAlso _State <> GdbState.INTERNAL_BREAK Then
                  Logger.Debug("AsyncThreadReader _State = enum_GDBState.RUNNING")
                  _State = GdbState.RUNNING
               End If

               regEx = "^\^error"

               match = System.Text.RegularExpressions.Regex.Match(line, regEx)

               ' An error for the asynchronous command is shown, reported as a program stop, and
               ' also ends the wait at the next prompt.
               If match.Success Then
                  Logger.Info("AsyncThreadReader Error")
                  MessageBox.Show(line)
                  thisProcess.Engine.ProgramStopped(thisProcess, 253UI)
                  control = True
               End If

               regEx = "^\^exit"

               match = System.Text.RegularExpressions.Regex.Match(line, regEx)

               ' ^exit means GDB itself has quit: both loops are told to end and the rest of this
               ' batch is skipped.
               If match.Success Then
                  _Alive = False
                  Logger.Error("AsyncThreadReader GDB Treminated")
                  thisProcess.Engine.ProgramStopped(thisProcess, 254UI)
                  Logger.Debug("AsyncThreadReader _State = enum_GDBState.TERMINATED")
                  _State = GdbState.TERMINATED
                  Exit For
               End If

               'When we see (gdb) we know that all messages have been processed
               regEx = "^\(gdb\)"

               match = System.Text.RegularExpressions.Regex.Match(line, regEx)

               ' Exit For leaves any lines after this prompt in the same batch unscanned, and the
               ' trimming below drops them with the rest.
               If match.Success Then
                  If (control) Then
                     ' The state is set first: a thread waiting for the finish may send the next
                     ' command at once, and that command's state must not be overwritten.
                     Logger.Debug("AsyncThreadReader _State = enum_GDBState.PROMPT")
                     _State = GdbState.PROMPT
                     _CommandFinished.Set()


                     Exit For
                  End If
               End If
            Next
            ' Complete lines are dropped so they are not scanned again. The text after the last Lf
            ' stays as the start of the next pass.
            Dim lastCrLocBeforeFind As Integer = lastChunk.LastIndexOf(ControlChars.Lf)
            If lastCrLocBeforeFind <> -1 Then
               'Cut last chunk up to and including the Lf of the previous line
               lastChunk = lastChunk.Remove(0, lastCrLocBeforeFind + 1)
            End If
         End While

      End While
   End Sub

   Private Sub Breaks()
      ' Until ^running is read, a run command may not have started the program yet, and GDB
      ' drops an interrupt that comes then; so the interrupt waits for it.
      Dim waited As Integer = 0
      ' The wait is bounded at 50 sleeps of 100 ms, about 5 seconds; if ^running has not arrived
      ' by then, the interrupt is sent anyway.
      While _State = GdbState.ASYNC_CMD AndAlso waited < 50
         Thread.Sleep(100)
         waited += 1
      End While
      ' The state before the interrupt is kept for Go. INTERNAL_BREAK is set before Interrupt so
      ' the reader neither reports the stop to the IDE nor turns a late ^running into RUNNING, and
      ' WaitOne returns once the reader has seen the stop and the prompt after it. At PROMPT
      ' nothing is sent.
      _SaveState = _State
      If _State = GdbState.RUNNING OrElse _State = GdbState.ASYNC_CMD Then
         _State = GdbState.INTERNAL_BREAK
         Interrupt()
         _CommandFinished.WaitOne()
      End If
   End Sub

   Private Sub Go()
      ' Resumes only when the matching Breaks found the target running or starting; a target that
      ' was already stopped stays stopped.
      If _SaveState = GdbState.RUNNING OrElse _SaveState = GdbState.ASYNC_CMD Then
         [Resume]()
      End If
   End Sub

   'make an evaluation of a variable: creates a gdb variable object and reads its name, number of children,
   'value and type
   Private Function EvalVariable(ByVal variable As String, ByRef evalName As String, ByRef numOfChildren As Integer, ByRef value As String, ByRef type As String) As Boolean
      ' On failure the outputs are Nothing and -1 children. Each successful call creates a GDB
      ' variable object, and every caller in this class deletes it with DeleteVariable once it has
      ' read what it needs.
      Dim rc As Boolean = False
      evalName = Nothing
      numOfChildren = -1
      value = Nothing
      type = Nothing

      Dim cmd As String = ConfigKeys.CreateVariable
      cmd &= variable

      Dim response As String
      SendSyncCommand(cmd, response)

      Dim regEx As String = ConfigKeys.VariableAttributesRegEx
      Dim match As Match = System.Text.RegularExpressions.Regex.Match(response, regEx)

      If match.Success Then
         evalName = match.Groups(1).Value
         numOfChildren = Convert.ToInt32(match.Groups(2).Value)
         value = match.Groups(3).Value
         type = match.Groups(4).Value
         rc = True
      End If

      Return rc

   End Function

   Private Function DeleteVariable(ByVal evalName As String) As Boolean
      ' Returns whether DeleteVariableRegEx matched the reply; the callers in this class ignore
      ' the result.
      Dim rc As Boolean = False

      Dim cmd As String = ConfigKeys.DeleteVariable
      cmd &= evalName

      Dim response As String
      SendSyncCommand(cmd, response)

      Dim regEx As String = ConfigKeys.DeleteVariableRegEx
      Dim match As Match = System.Text.RegularExpressions.Regex.Match(response, regEx)

      If match.Success Then
         rc = True
      End If

      Return rc
   End Function

   Private Function AddThreads() As Boolean
      Dim rc As Boolean = False

      'Get the list of threads
      Dim response As String
      Dim cmd As String = "info threads"
      SendSyncCommand(cmd, response)

      'Extract the thread identifier for each thread
      Dim lines As String() = response.Split(ControlChars.Lf)
      For Each line As String In lines
         ' Matches console-stream lines of info threads output: group 1 is the current-thread
         ' marker, a star or space, group 2 GDB's thread number and group 3 the LWP id, and both
         ' ids are registered. True means at least one thread was found.
         Dim regEx As String = "^~""(?<1>[\*\s]) (?<2>\d+)\s+Thread .* \(LWP (?<3>\d+)\)"
         Dim match As Match = System.Text.RegularExpressions.Regex.Match(line, regEx)
         If match.Success Then
            Dim tid As UInt32 = UInt32.Parse(match.Groups(2).Value)
            thisProcess.AddThread(tid, match.Groups(3).Value)
            rc = True
         End If
      Next

      Return rc
   End Function

   ''' <summary>
   ''' Cleared only by the reader, on ^exit or a read timeout.
   ''' </summary>
   Private _Alive As Boolean = True
   ''' <summary>
   ''' _StartCommand starts unsignalled so the reader waits for the first asynchronous command;
   ''' _CommandFinished starts signalled because no command is pending yet.
   ''' </summary>
   Private _StartCommand As ManualResetEvent = New ManualResetEvent(False)
   Private _CommandFinished As ManualResetEvent = New ManualResetEvent(True)
   Private _frameCache As FrameCache = New FrameCache()
   Private Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

   ''' <summary>
   ''' Maps a thread number and frame number pair to a built frame. Dictionary.Add throws on a
   ''' duplicate key, and GetStackFrame calls AddFrame only after TryGetFrame has missed for that
   ''' pair.
   ''' </summary>
   Private Class FrameCache
      Friend Sub Clear()
         _frames.Clear()
      End Sub

      Friend Function TryGetFrame(ByVal threadNum As Integer, ByVal frameNum As Integer, ByRef frame As DebugStackFrame) As Boolean
         Dim key As KeyValuePair(Of Integer, Integer) = New KeyValuePair(Of Integer, Integer)(threadNum, frameNum)
         Return _frames.TryGetValue(key, frame)
      End Function

      Friend Sub AddFrame(ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal frame As DebugStackFrame)
         Dim key As KeyValuePair(Of Integer, Integer) = New KeyValuePair(Of Integer, Integer)(threadNum, frameNum)
         _frames.Add(key, frame)
      End Sub

      Private _frames As Dictionary(Of KeyValuePair(Of Integer, Integer), DebugStackFrame) = New Dictionary(Of KeyValuePair(Of Integer, Integer), DebugStackFrame)()
   End Class
End Class
