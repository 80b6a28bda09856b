' Represents one debugged target to the Visual Studio debugger as both its process and its only
' program. One object therefore answers the IDebugProcess2, IDebugProgram2, IDebugProgram3 and
' IDebugProgramNode2 calls, and EnumPrograms and GetProcess hand back this same instance.
' Run-control requests such as CauseBreak, Step and Continue are forwarded to Engine._Debugger.
' The engine in turn calls OnProgramStarted, AddThread, RemoveThread and OnBreak, which maintain a
' dictionary of DebugThread objects keyed by thread number. Engine starts as Nothing in both
' constructors and must be assigned before any forwarding or event method runs.
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop
Imports System.Runtime.InteropServices
Public Class DebugProcess
    Implements IDebugProcess2
    Implements IDebugProgram2
    Implements IDebugProgramNode2
    Implements IDebugProgram3

#Region "Class variables"
    ''' <summary>
    ''' The executable string given at construction is reported unchanged as the title, base name
    ''' and file name in GetInfo, and by GetName whatever name type is asked for.
    ''' </summary>
    Friend _Exec As String
    Friend _WorkingDir As String
    Friend _Args As String
    Friend _Env As String
    Friend _User As String
    Friend _Host As String
    ''' <summary>
    ''' System process id reported by GetPhysicalProcessId; the first constructor sets it and the
    ''' second leaves it 0.
    ''' </summary>
    Friend _Pid As UInteger

    Private _sid As String
    Private _name As String
    Private _base As String
    Private _session As UInteger
    Private _title As String
    Private _start As FILETIME
    ''' <summary>
    ''' Flags GetInfo returns for PIF_FLAGS; both constructors set them to running and no method
    ''' here changes them.
    ''' </summary>
    Private _attrib As enum_PROCESS_INFO_FLAGS

    ''' <summary>
    ''' Threads keyed by thread number, not by system id. Key 0 is taken by OnProgramStarted and the
    ''' others by the two AddThread overloads. Every access in this class is done under SyncLock on
    ''' this dictionary.
    ''' </summary>
    Private _threads As Dictionary(Of Integer, DebugThread) = New Dictionary(Of Integer, DebugThread)
    ''' <summary>
    ''' Next number handed out by AddThread(threadId). It starts at 1 because OnProgramStarted takes
    ''' number 0.
    ''' </summary>
    Private _threadcount As Integer = 1
#End Region

#Region "Properties"

    Public Property Port() As Port

    Public Property Engine() As BribeVio

    ''' <summary>
    ''' New for each instance and reused as process id, program id and host pid, so the debugger
    ''' sees a single identity for the process and its program.
    ''' </summary>
    Friend Property Guid() As System.Guid

#End Region

    ''' <summary>
    ''' Constructor for a target whose system pid is known up front; working directory, arguments
    ''' and environment are left Nothing.
    ''' </summary>
    Public Sub New(ByVal port As Port, ByVal pid As UInteger, ByVal exec As String, ByVal user As String, ByVal host As String)
        Me.Port = port
        Me.Engine = Nothing
        _Exec = exec
        _WorkingDir = Nothing
        _Args = Nothing
        _Env = Nothing
        _User = user
        _Host = host
        _Pid = pid


        _session = 0
        _attrib = enum_PROCESS_INFO_FLAGS.PIFLAG_PROCESS_RUNNING
        Me.Guid = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Constructor for a target described by its launch settings; the pid starts at 0.
    ''' </summary>
    Public Sub New(ByVal port As Port, ByVal exec As String, ByVal workingDir As String, ByVal args As String, ByVal env As String, ByVal user As String, ByVal host As String)
        Me.Port = port
        Me.Engine = Nothing
        _Exec = exec
        _WorkingDir = workingDir
        _Args = args
        _Env = env
        _User = user
        _Host = host
        _Pid = 0

        _session = 0
        _attrib = enum_PROCESS_INFO_FLAGS.PIFLAG_PROCESS_RUNNING
        Me.Guid = System.Guid.NewGuid()
    End Sub

#Region "IDebugProcess2 interface"

    ''' <summary>
    ''' Only the entry at index 0 is filled, so the caller must pass an array of at least one
    ''' element. Fields is cleared first and then gains a bit for each requested item that is set.
    ''' For example, requesting PIF_TITLE Or PIF_FLAGS yields exactly those two bits, with bstrTitle
    ''' = _Exec and Flags = _attrib; request bits not handled below are ignored.
    ''' </summary>
    Public Function GetInfo(ByVal Fields As enum_PROCESS_INFO_FIELDS, ByVal pProcessInfo() As PROCESS_INFO) As Integer Implements IDebugProcess2.GetInfo
        pProcessInfo(0).Fields = 0
        If (Fields And enum_PROCESS_INFO_FIELDS.PIF_TITLE) <> 0 Then
            pProcessInfo(0).bstrTitle = _Exec
            pProcessInfo(0).Fields = pProcessInfo(0).Fields Or enum_PROCESS_INFO_FIELDS.PIF_TITLE
        End If
        If (Fields And enum_PROCESS_INFO_FIELDS.PIF_BASE_NAME) <> 0 Then
            pProcessInfo(0).bstrBaseName = _Exec

            pProcessInfo(0).Fields = pProcessInfo(0).Fields Or enum_PROCESS_INFO_FIELDS.PIF_BASE_NAME
        End If

        If (Fields And enum_PROCESS_INFO_FIELDS.PIF_FILE_NAME) <> 0 Then
            pProcessInfo(0).bstrFileName = _Exec

            pProcessInfo(0).Fields = pProcessInfo(0).Fields Or enum_PROCESS_INFO_FIELDS.PIF_FILE_NAME
        End If
        If (Fields And enum_PROCESS_INFO_FIELDS.PIF_PROCESS_ID) <> 0 Then
            ' The same form GetHostPid reports; guidProcessId is read only with that type.
            pProcessInfo(0).ProcessId.ProcessIdType = CUInt(enum_AD_PROCESS_ID.AD_PROCESS_ID_GUID)
            pProcessInfo(0).ProcessId.guidProcessId = Me.Guid

            pProcessInfo(0).Fields = pProcessInfo(0).Fields Or enum_PROCESS_INFO_FIELDS.PIF_PROCESS_ID
        End If
        If (Fields And enum_PROCESS_INFO_FIELDS.PIF_SESSION_ID) <> 0 Then
            pProcessInfo(0).dwSessionId = _session

            pProcessInfo(0).Fields = pProcessInfo(0).Fields Or enum_PROCESS_INFO_FIELDS.PIF_SESSION_ID
        End If

        If (Fields And enum_PROCESS_INFO_FIELDS.PIF_ATTACHED_SESSION_NAME) <> 0 Then
            pProcessInfo(0).bstrAttachedSessionName = ConfigKeys.AttachedSessionName

            pProcessInfo(0).Fields = pProcessInfo(0).Fields Or enum_PROCESS_INFO_FIELDS.PIF_ATTACHED_SESSION_NAME
        End If
        If (Fields And enum_PROCESS_INFO_FIELDS.PIF_FLAGS) <> 0 Then
            pProcessInfo(0).Flags = _attrib

            pProcessInfo(0).Fields = pProcessInfo(0).Fields Or enum_PROCESS_INFO_FIELDS.PIF_FLAGS
        End If
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' gnType is ignored; every name form is _Exec.
    ''' </summary>
    Public Function GetName(ByVal gnType As enum_GETNAME_TYPE, ByRef pbstrName As String) As Integer Implements IDebugProcess2.GetName
        pbstrName = _Exec
        Return VSConstants.S_OK
    End Function

    Public Function GetPhysicalProcessId(ByVal pProcessId() As AD_PROCESS_ID) As Integer Implements IDebugProcess2.GetPhysicalProcessId
        ' The system numeric id in dwProcessId, which is 0 for a process built with the second
        ' constructor unless _Pid is changed.
        pProcessId(0).ProcessIdType = CUInt(enum_AD_PROCESS_ID.AD_PROCESS_ID_SYSTEM)
        pProcessId(0).dwProcessId = _Pid
        Return VSConstants.S_OK
    End Function

    Public Function GetPort(ByRef outPort As IDebugPort2) As Integer Implements IDebugProcess2.GetPort
        outPort = Me.Port
        Return VSConstants.S_OK
    End Function

    Public Function GetProcessId(ByRef pguidProcessId As System.Guid) As Integer Implements IDebugProcess2.GetProcessId
        pguidProcessId = Me.Guid
        Return VSConstants.S_OK
    End Function

    Public Function GetServer(ByRef ppServer As IDebugCoreServer2) As Integer Implements IDebugProcess2.GetServer
        ppServer = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function Terminate() As Integer Implements IDebugProcess2.Terminate, IDebugProgram2.Terminate, IDebugProgram3.Terminate
        Return VSConstants.S_OK
    End Function

#End Region

#Region "IDebugProgram2 interface"
    ''' <summary>
    ''' Program id and process id are the same GUID, since this object is both.
    ''' </summary>
    Public Function GetProgramId(ByRef pguidProgramId As System.Guid) As Integer Implements IDebugProgram2.GetProgramId, IDebugProgram3.GetProgramId
        pguidProgramId = Me.Guid
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' Shared by all three interfaces; the engine name and id come from ConfigKeys and EngineIds
    ''' rather than from this instance.
    ''' </summary>
    Public Function GetEngineInfo(ByRef name As String, ByRef guid As System.Guid) As Integer Implements IDebugProgram2.GetEngineInfo, IDebugProgram3.GetEngineInfo, IDebugProgramNode2.GetEngineInfo
        name = ConfigKeys.Name
        guid = EngineIds.EngineId
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' Unlike IDebugProcess2.GetName, the program name is a fixed ConfigKeys value rather than
    ''' _Exec.
    ''' </summary>
    Public Function GetName(ByRef name As String) As Integer Implements IDebugProgram2.GetName, IDebugProgram3.GetName
        name = ConfigKeys.LONG_NAME
        Return VSConstants.S_OK
    End Function

    Public Function EnumThreads(ByRef e As IEnumDebugThreads2) As Integer Implements IDebugProcess2.EnumThreads, IDebugProgram2.EnumThreads, IDebugProgram3.EnumThreads
        ' The enumerator is built while the lock is held, so no thread is added or removed during
        ' its construction.
        SyncLock _threads
            e = New EnumThreads(_threads)
        End SyncLock
        Return VSConstants.S_OK
    End Function

    Public Function Attach(ByVal pCallback As IDebugEventCallback2, ByVal rgguidSpecificEngines() As System.Guid, ByVal celtSpecificEngines As UInteger, ByVal rghrEngineAttach() As Integer) As Integer Implements IDebugProcess2.Attach
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function CanDetach() As Integer Implements IDebugProcess2.CanDetach, IDebugProgram2.CanDetach, IDebugProgram3.CanDetach
        Return VSConstants.S_FALSE
    End Function

    Public Function CauseBreak() As Integer Implements IDebugProcess2.CauseBreak, IDebugProgram2.CauseBreak, IDebugProgram3.CauseBreak
        ' Breaks the whole target through the engine's debugger; if Engine has not been assigned,
        ' this throws NullReferenceException.
        Engine._Debugger.Interrupt()
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' The only program in this process is this object itself, so the list holds exactly one entry.
    ''' </summary>
    Public Function EnumPrograms(ByRef ppEnum As IEnumDebugPrograms2) As Integer Implements IDebugProcess2.EnumPrograms
        Dim list As List(Of IDebugProgram2) = New List(Of IDebugProgram2)
        list.Add(Me)
        ppEnum = New EnumPrograms(list)
        Return VSConstants.S_OK

    End Function

    Public Function GetAttachedSessionName(ByRef pbstrSessionName As String) As Integer Implements IDebugProcess2.GetAttachedSessionName
        pbstrSessionName = ""
        Return VSConstants.S_OK
    End Function

    Public Function ExecuteOnThread(ByVal t As IDebugThread2) As Integer Implements IDebugProgram3.ExecuteOnThread
        ' The thread argument is not used; the whole target is resumed, as in Continue.
        Engine._Debugger.[Continue]()
        Return VSConstants.S_OK
    End Function

    ' Step the specified thread.
    ' t is the thread to step
    ' u_kind is the kind of step to take.
    ' u_step is the unit of the step.
    Public Function [Step](ByVal t As IDebugThread2, ByVal u_kind As enum_STEPKIND, ByVal u_step As enum_STEPUNIT) As Integer Implements IDebugProgram2.[Step], IDebugProgram3.[Step]
        ' CType throws InvalidCastException if t is not a DebugThread. The thread is used only for
        ' the log message, because the stepping calls act on the debugger as a whole.
        Dim thread As DebugThread = CType(t, DebugThread)
        Dim unit As enum_STEPUNIT = u_step
        Dim kind As enum_STEPKIND = u_kind
        Utils.Message(ConfigKeys.MessageStepCalled, New Object(2) {thread.ID, kind, unit})
        ' Instruction-level stepping takes precedence over the step kind, so any kind combined
        ' with STEP_INSTRUCTION performs one instruction step. Exit Function then returns the
        ' Integer default 0, which equals S_OK.
        If unit = enum_STEPUNIT.STEP_INSTRUCTION Then
            Utils.Message(ConfigKeys.MessageStepInstruction)
            Engine._Debugger.StepInstruction()
            Exit Function
        End If
        ' For other units the kind alone chooses the debugger call, e.g. STEP_OVER with STEP_LINE
        ' calls StepOver.
        Select Case kind
            Case enum_STEPKIND.STEP_INTO
                Engine._Debugger.StepIn()
            Case enum_STEPKIND.STEP_OVER
                Engine._Debugger.StepOver()
            Case enum_STEPKIND.STEP_OUT
                Engine._Debugger.StepOut()
            ' Any other kind, such as STEP_BACKWARDS, shows a modal message box captioned with the
            ' kind name and returns S_FALSE without stepping.
            Case Else
                System.Windows.Forms.MessageBox.Show(ConfigKeys.MessageStepKind_Unknown, kind.ToString)
                Return VSConstants.S_FALSE
        End Select
        Return VSConstants.S_OK

    End Function


    Public Function [Continue](ByVal t As IDebugThread2) As Integer Implements IDebugProgram2.[Continue], IDebugProgram3.[Continue]
        ' Resumes the whole target; t is not consulted.
        Engine._Debugger.[Continue]()
        Return VSConstants.S_OK
    End Function
#End Region

#Region "IDebugProgram3 Interface"
    Public Function Attach(ByVal pCallback As IDebugEventCallback2) As Integer Implements IDebugProgram2.Attach, IDebugProgram3.Attach
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function Detach() As Integer Implements IDebugProcess2.Detach, IDebugProgram2.Detach, IDebugProgram3.Detach
        Return VSConstants.S_OK
    End Function

    Public Function EnumCodeContexts(ByVal pDocPos As IDebugDocumentPosition2, ByRef ppEnum As IEnumDebugCodeContexts2) As Integer Implements IDebugProgram2.EnumCodeContexts, IDebugProgram3.EnumCodeContexts
        ppEnum = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function EnumCodePaths(ByVal pszHint As String, ByVal pStart As IDebugCodeContext2, ByVal pFrame As IDebugStackFrame2, ByVal fSource As Integer, ByRef ppEnum As IEnumCodePaths2, ByRef ppSafety As IDebugCodeContext2) As Integer Implements IDebugProgram2.EnumCodePaths, IDebugProgram3.EnumCodePaths
        ppSafety = Nothing
        ppEnum = Nothing
        Return VSConstants.E_NOTIMPL

    End Function

    Public Function EnumModules(ByRef ppEnum As IEnumDebugModules2) As Integer Implements IDebugProgram2.EnumModules, IDebugProgram3.EnumModules
        ppEnum = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function Execute() As Integer Implements IDebugProgram2.Execute, IDebugProgram3.Execute
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetDebugProperty(ByRef ppProperty As IDebugProperty2) As Integer Implements IDebugProgram2.GetDebugProperty, IDebugProgram3.GetDebugProperty
        ppProperty = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetDisassemblyStream(ByVal dwScope As enum_DISASSEMBLY_STREAM_SCOPE, ByVal pCodeContext As IDebugCodeContext2, ByRef ppDisassemblyStream As IDebugDisassemblyStream2) As Integer Implements IDebugProgram2.GetDisassemblyStream, IDebugProgram3.GetDisassemblyStream
        ' pCodeContext must be a MemoryAddress or CType throws; dwScope is not used.
        ppDisassemblyStream = New DisassemblyStream(CType(pCodeContext, MemoryAddress), Engine)
        Return VSConstants.S_OK
    End Function

    Public Function GetENCUpdate(ByRef ppUpdate As Object) As Integer Implements IDebugProgram2.GetENCUpdate, IDebugProgram3.GetENCUpdate
        ppUpdate = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetMemoryBytes(ByRef ppMemoryBytes As IDebugMemoryBytes2) As Integer Implements IDebugProgram2.GetMemoryBytes, IDebugProgram3.GetMemoryBytes
        ' Each call creates a new MemoryBytes bound to this process.
        ppMemoryBytes = New MemoryBytes(Me)
        Return VSConstants.S_OK
    End Function

    Public Function GetProcess(ByRef ppProcess As IDebugProcess2) As Integer Implements IDebugProgram2.GetProcess, IDebugProgram3.GetProcess
        ppProcess = Me
        Return VSConstants.S_OK
    End Function

    Public Function WriteDump(ByVal DUMPTYPE As enum_DUMPTYPE, ByVal pszDumpUrl As String) As Integer Implements IDebugProgram2.WriteDump, IDebugProgram3.WriteDump
        Return VSConstants.E_NOTIMPL
    End Function
#End Region

#Region "IDebugProgramNode2 interface"


    Private Function Attach_V7(ByVal pProgram As IDebugProgram2, ByVal pCallback As IDebugEventCallback2, ByVal dwReason As UInteger) As Integer Implements IDebugProgramNode2.Attach_V7
        Return VSConstants.E_NOTIMPL
    End Function

    Private Function DetachDebugger_V7() As Integer Implements IDebugProgramNode2.DetachDebugger_V7
        Return VSConstants.E_NOTIMPL
    End Function

    Private Function GetHostMachineName_V7(ByRef pbstrHostMachineName As String) As Integer Implements IDebugProgramNode2.GetHostMachineName_V7
        pbstrHostMachineName = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetHostPid(ByVal info() As AD_PROCESS_ID) As Integer Implements IDebugProgramNode2.GetHostPid
        ' Reports the GUID form, matching GetInfo's PIF_PROCESS_ID and GetProcessId, rather than
        ' the numeric pid that GetPhysicalProcessId gives.
        info(0).ProcessIdType = CUInt(enum_AD_PROCESS_ID.AD_PROCESS_ID_GUID)
        info(0).guidProcessId = Me.Guid


        Return VSConstants.S_OK
    End Function

    Public Function GetHostName(ByVal host_name_type As enum_GETHOSTNAME_TYPE, ByRef process_name As String) As Integer Implements IDebugProgramNode2.GetHostName
        process_name = ConfigKeys.Host_Name
        Return VSConstants.S_OK
    End Function

    Public Function GetProgramName(ByRef program_name As String) As Integer Implements IDebugProgramNode2.GetProgramName
        program_name = ConfigKeys.Target_Name
        Return VSConstants.S_OK
    End Function
#End Region

#Region "Collaboration with Engine object"

    ''' <summary>
    ''' Sends the start notification, registers the initial thread under number 0 with system id 1,
    ''' then tells the debugger that the thread exists and is running. A second call would make
    ''' Dictionary.Add throw, because key 0 is already taken.
    ''' </summary>
    Friend Sub OnProgramStarted()
        Utils.Message(ConfigKeys.MessageProgramStarted)
        ProgramStartNotifier.Send(Engine)

        Dim t As DebugThread = New DebugThread(Me, 1, 0)
        ' The engine's reader adds and removes threads on its own thread, so the list is locked.
        SyncLock _threads
            _threads.Add(0, t)
        End SyncLock
        ' Both callbacks run after the lock is released, so the debugger's handlers never run
        ' while the thread list is locked.
        Engine.EngineCallback.ThreadCreated(t)
        Engine.EngineCallback.ProgramContinued(t)


    End Sub

    ' Return true if breakpoint was bound to.
    Friend Function OnBreak(ByVal threadNum As String) As Boolean
        ' threadNum is a thread number (the dictionary key), not a system id, and Convert.ToInt32
        ' throws FormatException on a non-numeric string. An unknown number sends no break event
        ' and returns False.
        Dim num As Integer = Convert.ToInt32(threadNum)
        Dim result As Boolean = False
        Dim thread As DebugThread = Nothing
        If GetThread(num, thread) Then
            Dim bev As BreakEvent = New BreakEvent()
            Engine.EngineCallback.Send(bev, ConfigKeys.PROGRAM_BREAK, Me, thread)
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Assigns the next thread number from _threadcount. For example, after OnProgramStarted the
    ''' first call stores the thread under key 1 and leaves _threadcount at 2. The creation event is
    ''' raised outside the lock.
    ''' </summary>
    Friend Function AddThread(ByVal threadId As String) As Boolean
        Dim id As UInteger = Convert.ToUInt32(threadId)
        Dim thread As DebugThread
        SyncLock _threads
            thread = New DebugThread(Me, id, _threadcount)
            _threads.Add(_threadcount, thread)
            _threadcount += 1
        End SyncLock
        Engine.EngineCallback.ThreadCreated(thread)
        Return True
    End Function

    ''' <summary>
    ''' Uses the caller's thread number and raises _threadcount past it so the other overload does
    ''' not hand that number out again. With _threadcount at 2, number 5 sets it to 6, while number
    ''' 1 leaves it at 2. Dictionary.Add throws ArgumentException if the number is already a key.
    ''' </summary>
    Friend Function AddThread(ByVal threadNum As UInteger, ByVal threadId As String) As Boolean
        Dim id As UInteger = Convert.ToUInt32(threadId)
        Dim thread As DebugThread = New DebugThread(Me, id, CInt(threadNum))
        SyncLock _threads
            _threads.Add(CInt(threadNum), thread)
            If threadNum >= _threadcount Then
                _threadcount = CInt(threadNum) + 1
            End If
        End SyncLock
        Engine.EngineCallback.ThreadCreated(thread)
        Return True
    End Function

    ''' <summary>
    ''' Matches on the thread's system ID, not on its number key. ThreadDestroyed is raised before
    ''' removal while the lock is still held, and the loop exits right after Remove so enumeration
    ''' never continues over the changed dictionary. Returns False if no thread has that id.
    ''' </summary>
    Friend Function RemoveThread(ByVal threadId As String) As Boolean
        Dim result As Boolean = False
        Dim id As Integer = Convert.ToInt32(threadId)
        SyncLock _threads
            For Each kvp As KeyValuePair(Of Integer, DebugThread) In _threads
                If kvp.Value.ID = id Then
                    Engine.EngineCallback.ThreadDestroyed(kvp.Value)
                    _threads.Remove(kvp.Key)
                    result = True
                    Exit For
                End If
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Looks up by thread number; on a miss, thread is Nothing and the result is False.
    ''' </summary>
    Public Function GetThread(ByVal threadNum As Integer, ByRef thread As DebugThread) As Boolean
        Dim result As Boolean = False
        thread = Nothing
        SyncLock _threads
            If _threads.ContainsKey(threadNum) Then
                thread = _threads(threadNum)
                result = True
            End If
        End SyncLock
        Return result
    End Function
#End Region


End Class
