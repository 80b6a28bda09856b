Imports Microsoft.VisualStudio.Debugger.Interop
Imports GalveVio.CommunicationCenter

''' <summary>
''' What the engine asks of a debugger back end: the session, run control, breakpoints, stack,
''' variables and memory.
''' </summary>
Friend MustInherit Class EngineBase
   ''' <summary>
   ''' The three shells arrive together here; ConsoleRedirector, by contrast, takes one shell and
   ''' reads it with GetPrompt, NonPromptReceive and Write.
   ''' </summary>
   Friend MustOverride Sub Initialize(ByVal process As DebugProcess, ByVal exec As String, ByVal dir As String, ByVal args As String, ByVal env As String, ByVal mainShell As IDorratecShell, ByVal controlShell As IDorratecShell, ByVal consoleShell As IDorratecShell)
   Friend MustOverride Function Start() As Boolean
   ''' <summary>
   ''' Run reports the process id through pid as well as returning success, while Attach takes an id
   ''' that already exists.
   ''' </summary>
   Friend MustOverride Function Run(ByRef pid As UInt32) As Boolean
   Friend MustOverride Function Attach(ByVal pid As UInteger) As Boolean
   Friend MustOverride Sub Shutdown()
   ''' <summary>
   ''' Terminate and Interrupt report failure as a Boolean, but Shutdown, Continue, Resume and the
   ''' step members are Subs, so a caller gets no failure from them.
   ''' </summary>
   Friend MustOverride Function Terminate() As Boolean
   Friend MustOverride Function Interrupt() As Boolean
   Friend MustOverride Sub [Continue]()
   Friend MustOverride Sub [Resume]()
   Friend MustOverride Sub StepOver()
   Friend MustOverride Sub StepIn()
   Friend MustOverride Sub StepOut()
   Friend MustOverride Sub StepInstruction()
   ''' <summary>
   ''' The condition and pass count come in here as a String and a UInteger, while SetCondition and
   ''' SetPassCount later take the debugger's BP_CONDITION and BP_PASSCOUNT structs.
   ''' </summary>
   Friend MustOverride Function CreateBreakpoint(ByVal fileName As String, ByVal lineNumber As UInteger, ByVal condition As String, ByVal passCount As UInteger, ByRef breakpointNumber As Integer) As Boolean
   Friend MustOverride Sub DeleteBreakpoint(ByVal breakpointNumber As Integer)
   Friend MustOverride Sub EnableBreakpoint(ByVal breakpointNumber As Integer)
   Friend MustOverride Sub DisableBreakpoint(ByVal breakpointNumber As Integer)
   Friend MustOverride Sub GetHitCount(ByVal breakpointNumber As Integer, ByRef pdwHitCount As UInteger)
   Friend MustOverride Sub SetHitCount(ByVal breakpointNumber As Integer, ByVal dwHitCount As UInteger)
   Friend MustOverride Sub SetCondition(ByVal breakpointNumber As Integer, ByVal bpCondition As BP_CONDITION)
   Friend MustOverride Sub SetPassCount(ByVal breakpointNumber As Integer, ByVal bpPassCount As BP_PASSCOUNT)
   ''' <summary>
   ''' EnumStackFrames only asks for frames when this returns True, and asks for frames 0 to depth
   ''' minus 1; a depth of 0 gives an empty frame list.
   ''' </summary>
   Friend MustOverride Function GetStackDepth(ByVal threadNum As Integer, ByRef depth As UInteger) As Boolean
   ''' <summary>
   ''' A True result with frame left Nothing is treated by EnumStackFrames like a False result, and
   ''' that frame is skipped.
   ''' </summary>
   Friend MustOverride Function GetStackFrame(ByVal thread As DebugThread, ByVal frameNum As Integer, ByRef frame As DebugStackFrame) As Boolean
   ''' <summary>
   ''' The thread and frame numbers are the same pair that DebugStackFrame passes to every property
   ''' it builds.
   ''' </summary>
   Friend MustOverride Function EvaluateExpression(ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal expression As String, ByRef name As String, ByRef value As String, ByRef type As String, ByRef numOfChildren As Integer, ByRef errorMessage As String) As Boolean
   Friend MustOverride Function SetVariable(ByVal variable As String, ByVal val As String) As Boolean
   Friend MustOverride Sub GetChildren(ByVal engine As BribeVio, ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal fullName As String, ByVal parent As DebugProperty, ByRef tmpChildrenList As List(Of DebugProperty))
   ''' <summary>
   ''' Results come back through rgbMemory and the two ByRef counts; the Boolean only reports
   ''' success.
   ''' </summary>
   Friend MustOverride Function ReadMemory(ByVal addr As UInt64, ByVal dwCount As UInteger, ByVal rgbMemory As Byte(), ByRef pdwRead As UInteger, ByRef pdwUnreadable As UInteger) As Boolean
   ''' <summary>
   ''' The address here is 32-bit, like a frame's AddrMin and AddrMax, while ReadMemory takes a
   ''' 64-bit address.
   ''' </summary>
   Friend MustOverride Function Disassemble(ByVal address As UInteger, ByVal dwInstructions As UInteger, ByVal prgDisassembly As DisassemblyData(), ByRef pdwInstructionsRead As UInteger) As Boolean
End Class
