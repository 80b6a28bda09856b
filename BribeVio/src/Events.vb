Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop

''' <summary>
''' The events the engine sends to the debugger, each with its attributes: asynchronous,
''' synchronous (answered with ContinueFromSynchronousEvent) or stopping (break mode).
''' </summary>
Public MustInherit Class DebugEvent
    Implements IDebugEvent2

    ''' <summary>
    ''' These map the interop enum values to UInteger, so each derived constructor can pass one
    ''' straight to the base constructor.
    ''' </summary>
    Friend Const Asynchronous As UInteger = CUInt(enum_EVENTATTRIBUTES.EVENT_ASYNCHRONOUS)
    Friend Const Synchronous As UInteger = CUInt(enum_EVENTATTRIBUTES.EVENT_SYNCHRONOUS)
    Friend Const AsyncStop As UInteger = CUInt(enum_EVENTATTRIBUTES.EVENT_ASYNC_STOP)

    ''' <summary>
    ''' This is fixed at construction, so an event's kind cannot change between creation and
    ''' sending.
    ''' </summary>
    Private ReadOnly _attributes As UInteger

    Protected Sub New(ByVal attributes As UInteger)
        _attributes = attributes
    End Sub

    ''' <summary>
    ''' EngineCallbackHandler.Send reads this value and passes it to the debugger callback as the
    ''' event's attributes.
    ''' </summary>
    Public Function GetAttributes(ByRef pdwAttrib As UInteger) As Integer Implements IDebugEvent2.GetAttributes
        pdwAttrib = _attributes
        Return VSConstants.S_OK
    End Function
End Class

Public Class EngineCreateEvent
    Inherits DebugEvent
    Implements IDebugEngineCreateEvent2

    Private ReadOnly _engine As IDebugEngine2

    Public Sub New(ByVal engine As IDebugEngine2)
        MyBase.New(Asynchronous)
        _engine = engine
    End Sub

    ''' <summary>
    ''' This hands back the engine given to the constructor. EngineStartNotifier passes the engine
    ''' that is starting.
    ''' </summary>
    Public Function GetEngine(ByRef pEngine As IDebugEngine2) As Integer Implements IDebugEngineCreateEvent2.GetEngine
        pEngine = _engine
        Return VSConstants.S_OK
    End Function
End Class

Public Class ProgramCreateEvent
    Inherits DebugEvent
    Implements IDebugProgramCreateEvent2

    ''' <summary>
    ''' This event carries no data of its own. The debugger learns which program it concerns from
    ''' the program argument given to Send.
    ''' </summary>
    Public Sub New()
        MyBase.New(Asynchronous)
    End Sub
End Class

Public Class ProgramDestroyEvent
    Inherits DebugEvent
    Implements IDebugProgramDestroyEvent2

    Private ReadOnly _exitCode As UInteger

    Public Sub New(ByVal exitCode As UInteger)
        ' Unlike thread destruction, program destruction is sent synchronously, and it carries the
        ' exit code that ProgramDestroyed received.
        MyBase.New(Synchronous)
        _exitCode = exitCode
    End Sub

    Public Function GetExitCode(ByRef pdwExit As UInteger) As Integer Implements IDebugProgramDestroyEvent2.GetExitCode
        pdwExit = _exitCode
        Return VSConstants.S_OK
    End Function
End Class

Public Class ThreadCreateEvent
    Inherits DebugEvent
    Implements IDebugThreadCreateEvent2

    Public Sub New()
        MyBase.New(Asynchronous)
    End Sub
End Class

Public Class ThreadDestroyEvent
    Inherits DebugEvent
    Implements IDebugThreadDestroyEvent2

    Public Sub New()
        MyBase.New(Asynchronous)
    End Sub

    Public Function GetExitCode(ByRef pdwExit As UInteger) As Integer Implements IDebugThreadDestroyEvent2.GetExitCode
        ' The exit code is always reported as 0, whatever the thread's real result was.
        pdwExit = 0
        Return VSConstants.S_OK
    End Function
End Class

Public Class LoadCompleteEvent
    Inherits DebugEvent
    Implements IDebugLoadCompleteEvent2

    Public Sub New()
        ' This is the only event here besides program destruction that is built as synchronous.
        MyBase.New(Synchronous)
    End Sub
End Class

Public Class ModuleLoadEvent
    Inherits DebugEvent
    Implements IDebugModuleLoadEvent2

    Public Sub New()
        MyBase.New(Asynchronous)
    End Sub

    ''' <summary>
    ''' This reports a load (pbLoad = 1) with no module object. The debug message is not assigned.
    ''' </summary>
    Public Function GetModule(ByRef pModule As IDebugModule2, ByRef pbstrDebugMessage As String, ByRef pbLoad As Integer) As Integer Implements IDebugModuleLoadEvent2.GetModule
        pModule = Nothing
        pbLoad = 1
        Return VSConstants.S_OK
    End Function
End Class

Public Class BreakEvent
    Inherits DebugEvent
    Implements IDebugBreakEvent2

    Public Sub New()
        ' This is the only event here built with the stopping attribute.
        MyBase.New(AsyncStop)
    End Sub
End Class

Friend Class BreakpointBoundEvent
    Inherits DebugEvent
    Implements IDebugBreakpointBoundEvent2

    Private ReadOnly _bound As BoundBreakpoint
    Private ReadOnly _pending As IDebugPendingBreakpoint2

    ''' <summary>
    ''' The pending breakpoint is the one the bound breakpoint came from.
    ''' EngineCallbackHandler.Breakpoint gets it from the bound breakpoint itself.
    ''' </summary>
    Friend Sub New(ByVal bound As BoundBreakpoint, ByVal pending As IDebugPendingBreakpoint2)
        MyBase.New(Asynchronous)
        _bound = bound
        _pending = pending
    End Sub

    Public Function GetPendingBreakpoint(ByRef ppPendingBP As IDebugPendingBreakpoint2) As Integer Implements IDebugBreakpointBoundEvent2.GetPendingBreakpoint
        ppPendingBP = _pending
        Return VSConstants.S_OK
    End Function

    Public Function EnumBoundBreakpoints(ByRef ppEnum As IEnumDebugBoundBreakpoints2) As Integer Implements IDebugBreakpointBoundEvent2.EnumBoundBreakpoints
        ' Each call builds a new enumerator over the single bound breakpoint held by this event.
        ppEnum = New BoundBreakpointEnum(_bound)
        Return VSConstants.S_OK
    End Function
End Class

''' <summary>
''' Sends the engine's events to the debugger's callback.
''' </summary>
Friend Class EngineCallbackHandler
    ''' <summary>
    ''' This engine goes out as the engine argument of every event sent through this handler.
    ''' </summary>
    Private ReadOnly _engine As BribeVio
    Private ReadOnly _callback As IDebugEventCallback2

    Friend Sub New(ByVal engine As BribeVio, ByVal callback As IDebugEventCallback2)
        _engine = engine
        _callback = callback
    End Sub

    ''' <summary>Sends an event whose interface id is given as text, for a program and thread.</summary>
    Friend Sub Send(ByVal debugEvent As IDebugEvent2, ByVal iidEvent As String, ByVal program As IDebugProgram2, ByVal thread As IDebugThread2)
        Dim attributes As UInteger
        ' The attributes come from the event itself, so callers pass only the event, its interface
        ' id, the program and the thread.
        debugEvent.GetAttributes(attributes)
        ' The interface id arrives as text and is parsed here. Text that is not in a GUID format
        ' makes the Guid constructor throw before anything is sent.
        Dim iid As New Guid(iidEvent)
        ' The process argument is the program cast to IDebugProcess2, or Nothing when the program
        ' does not implement it. The callback's HRESULT goes to Utils.CheckOk.
        Utils.CheckOk(_callback.Event(_engine, TryCast(program, IDebugProcess2), program, thread, debugEvent, iid, attributes))
    End Sub

    Friend Sub SendEvent(ByVal debugEvent As IDebugEvent2, ByVal iidEvent As String, ByVal program As IDebugProgram2, ByVal thread As IDebugThread2)
        ' This forwards to Send with the same arguments.
        Send(debugEvent, iidEvent, program, thread)
    End Sub

    Friend Sub Breakpoint(ByVal bound As BoundBreakpoint)
        Dim pending As IDebugPendingBreakpoint2
        bound.GetPendingBreakpoint(pending)
        ' The binding is reported against the engine's process as the program, with no thread.
        Send(New BreakpointBoundEvent(bound, pending), GetType(IDebugBreakpointBoundEvent2).GUID.ToString(), _engine.Process, Nothing)
    End Sub

    Friend Sub ThreadCreated(ByVal thread As DebugThread)
        ' The thread's own process is the program, so the event is tied to both the process and
        ' the thread.
        Send(New ThreadCreateEvent(), GetType(IDebugThreadCreateEvent2).GUID.ToString(), thread.Process, thread)
    End Sub

    Friend Sub ThreadDestroyed(ByVal thread As DebugThread)
        Send(New ThreadDestroyEvent(), GetType(IDebugThreadDestroyEvent2).GUID.ToString(), thread.Process, thread)
    End Sub

    ''' <summary>The program runs on by itself after its start, so the debugger only hears of it in the log.</summary>
    Friend Sub ProgramContinued(ByVal thread As DebugThread)
        Utils.Message("Program continues on thread {0}", thread.ID)
    End Sub

    Friend Sub ProgramDestroyed(ByVal process As DebugProcess, ByVal exitCode As UInteger)
        ' The DebugProcess is passed as the program, with no thread, and the exit code travels
        ' inside the event.
        Send(New ProgramDestroyEvent(exitCode), GetType(IDebugProgramDestroyEvent2).GUID.ToString(), process, Nothing)
    End Sub
End Class

Friend NotInheritable Class EngineStartNotifier
    Friend Shared Sub Send(ByVal engine As BribeVio)
        ' engine.EngineCallback has to be set before this is called, because the event is sent
        ' through it.
        engine.EngineCallback.Send(New EngineCreateEvent(engine), GetType(IDebugEngineCreateEvent2).GUID.ToString(), engine.Process, Nothing)
    End Sub
End Class

Friend NotInheritable Class ProgramStartNotifier
    ''' <summary>Tells the debugger that the engine's program was created.</summary>
    Friend Shared Sub Send(ByVal engine As BribeVio)
        engine.EngineCallback.Send(New ProgramCreateEvent(), GetType(IDebugProgramCreateEvent2).GUID.ToString(), engine.Process, Nothing)
    End Sub

    ''' <summary>Tells the port that the process runs the program, so it lists it.</summary>
    Friend Shared Sub Send(ByVal port As Port, ByVal process As IDebugProcess2, ByVal program As IDebugProgram2)
        ' TryCast yields Nothing when the program does not implement IDebugProgramNode2, and that
        ' Nothing is passed to AddProgramNode.
        port.AddProgramNode(TryCast(program, IDebugProgramNode2))
    End Sub
End Class

Friend NotInheritable Class ProgramStopNotifier
    ''' <summary>Tells the port that the program has ended.</summary>
    Friend Shared Sub Send(ByVal port As Port, ByVal process As IDebugProcess2, ByVal program As IDebugProgram2)
        ' This removes the node that ProgramStartNotifier added for the same program, using the
        ' same cast.
        port.RemoveProgramNode(TryCast(program, IDebugProgramNode2))
    End Sub
End Class
