Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop
Imports GalveVio.CommunicationCenter
Imports GalveVio.VSBridgePackage
Imports GalveVio.VSBridgePackage.UserInterface
Imports GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow

Imports NLog

Imports System.Text.RegularExpressions

Imports Microsoft.Win32

''' <summary>
''' The COM class GUID on this class differs from Id, which is the engine id reported by
''' GetEngineId.
''' </summary>
<ComVisible(True)> _
<Guid("70062BDD-C953-4d60-AF22-39E83BD2FD2F")> _
Public Class BribeVio
    Implements IDebugEngine2
    Implements IDebugEngineLaunch2
    '
    ' Id of this engine: must be the same id used in VSPackage
    '
    Public Const Id As String = "27C72795-9DDC-457D-A145-8E92C9FDE158"

    '
    Private _targetsPool As TargetsPool
    Private _programName As String
    Private _consoleId As Integer
    Private _user As String
    Private _host As String
    Private _consoleShell As IDorratecShell
    Private _logger As Logger

    Private Function ParseOptions(options As String) As Boolean
        Dim result As Boolean
        result = True

        ' Options are ";"-separated parts. Only parts matching ConfigKeys.OptionPattern are
        ' used, with group 1 as key and group 2 as value. Unknown keys are ignored, and a
        ' repeated key keeps its last value.
        Dim parts As String() = Regex.Split(options, ";")
        Dim optionMatch As Match
        Dim key, value As String

        For Each part As String In parts
            optionMatch = Regex.Match(part, ConfigKeys.OptionPattern)
            If optionMatch.Success Then
                key = optionMatch.Groups(1).Value.ToString()
                value = optionMatch.Groups(2).Value.ToString()
                If key = ConfigKeys.User Then
                    _user = value
                ElseIf key = ConfigKeys.Host Then
                    _host = value
                ElseIf key = ConfigKeys.DosPath Then
                    _DosPath = value
                ElseIf key = ConfigKeys.UnixPath Then
                    _UnixPath = value
                ElseIf key = ConfigKeys.ProgramName Then
                    _programName = value
                ElseIf key = ConfigKeys.ConsoleId Then
                    ' A non-numeric console id makes Convert.ToInt32 throw, and the exception
                    ' is not caught here or in LaunchSuspended.
                    _consoleId = Convert.ToInt32(value)
                End If
            End If
        Next
        ' Always returns True.
        Return result
    End Function

    Private Function GetDataDirectory() As String
        Dim top As RegistryKey
        top = Registry.LocalMachine

        Dim myKey As String = Nothing
        If top IsNot Nothing Then
            top = top.OpenSubKey("Software\Renlatix")
        End If
        If top IsNot Nothing Then
            myKey = DirectCast(top.GetValue("DataDir"), String)
            top.Close()
        End If

        NlogUtils.Debug.Assert(myKey IsNot Nothing, "Can't Resolve Value ""Software\Renlatix\DataDir""")
        Return myKey
    End Function

    Private Function GetLogLevel() As Integer
        Dim top As RegistryKey
        top = Registry.LocalMachine
        ' The key is only read here; a missing LogLevel is written back where the key may be written.
        top = top.OpenSubKey("Software\Renlatix")

        Dim myKey As Integer = 0
        If top IsNot Nothing Then
            Dim myValue As Object = top.GetValue("LogLevel")
            ' A missing LogLevel value is mapped to Integer.MinValue as a sentinel, then
            ' replaced by 255 and written back, so the first run turns file logging on. A
            ' stored value of Integer.MinValue is treated the same way. If the
            ' Software\Renlatix key itself is absent, 0 is returned and no file logging is set
            ' up.
            myKey = If(myValue IsNot Nothing, Convert.ToInt32(myValue), Integer.MinValue)
            top.Close()
            If myKey = Integer.MinValue Then        'para forzar el log
                myKey = 255
                Try
                    Using writable As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Renlatix", True)
                        writable.CreateSubKey("LogLevel", RegistryKeyPermissionCheck.ReadWriteSubTree).Close()
                        writable.SetValue("LogLevel", myKey)
                    End Using
                Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' Without write access the level is used for this run only.
                End Try
            End If
        End If

        Return myKey
    End Function

    Private Function GetLogFolder() As String
        ' DataDir is concatenated without a separator, so it must end with one. For example,
        ' "C:\Data\" gives "C:\Data\Logs\" and the log file "C:\Data\Logs\BribeVio.txt".
        Dim logPath As String = String.Format("{0}{1}\", GetDataDirectory(), "Logs")
        Return logPath
    End Function

    Private Sub InitializeLogger()
        Dim logFolder As String = GetLogFolder()
        If Not Directory.Exists(logFolder) Then
            Directory.CreateDirectory(logFolder)
        End If

        Dim target As Targets.FileTarget   ' registrando la ruta de guardado de mensajes en el target para archivo
        Dim rule As Config.LoggingRule

        ' Any positive level enables the file target. The level number does not otherwise
        ' matter, because the rule below always logs from Debug upward.
        If GetLogLevel() > 0 Then     '  NLog.Logger.Trace() con nivel (prioridad) >= 1, 0 no muestra info de trace
            ' Logger setup failures are shown to the user and do not stop the engine from
            ' being constructed.
            Try
                Dim logFile As String = String.Format("{0}{1}", logFolder, "BribeVio.txt")
                Dim myConfig As Config.LoggingConfiguration = New Config.LoggingConfiguration()            ' Archivo
                target = New Targets.FileTarget()
                ' Archives start above 2 MB (2097152 bytes) and at most 2 rolled files are
                ' kept, so disk use stays near three files of about 2 MB each.
                target.ArchiveAboveSize = 2 * 1024 * 1024
                target.MaxArchiveFiles = 2
                target.ArchiveNumbering = Targets.ArchiveNumberingMode.Rolling
                target.FileName = logFile
                myConfig.AddTarget("file", target)
                rule = New Config.LoggingRule("*", NLog.LogLevel.Debug, target)
                myConfig.LoggingRules.Add(rule)
                ' This replaces the process-wide NLog configuration, so each new engine
                ' instance overwrites the previous one's setup.
                LogManager.Configuration = myConfig

                _logger = LogManager.GetCurrentClassLogger()
                _logger.Info("Logger Started")
            Catch ex As Exception
                ' On failure _logger stays Nothing, which is why every use of _logger below
                ' checks for Nothing first.
                MessageBox.Show(ex.ToString())
            End Try
        End If
    End Sub


    '
    ' Constructor: CDebugEngine object is constructed within the debug host.
    '
    ' One time initialization here is okay, but actions that 
    ' change the state of the engine should take place in the Attach method.
    ' 
    Public Sub New()
        ' GetDataDirectory runs through InitializeLogger before any logging check. If the
        ' Software\Renlatix key is missing, the data folder is Nothing and file logging stays off.
        _targetsPool = TargetsPool.GetInstance()
        _BreakpointManager = New BreakpointManager(Me)
        InitializeLogger()
    End Sub


    ''' <summary>
    ''' Discovers what programs are executing under this engine.
    ''' </summary>
    ''' <param name="ppEnum">This is where the enumerator is returned.</param>
    ''' <returns>S_OK if it succeeds; otherwise, an error code.</returns>
    Public Function EnumPrograms(ByRef ppEnum As IEnumDebugPrograms2) As Integer Implements IDebugEngine2.EnumPrograms
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' Attach the debug engine to a program.
    ''' </summary>
    ''' <param name="rgpPrograms">Each element is a IDebugProgram2 representing a program to attach to.</param>
    ''' <param name="rgpProgramNodes">Each element is a IDebugProgramNode2 representing a program to attach to. But if it is a
    ''' separate process, then the element invalid.</param>
    ''' <param name="celtPrograms">Number of elements in rgpPrograms and rgpProgramNodes.</param>
    ''' <returns>S_OK if the engine is attaching to the program, an error code if it is not.</returns>
    Public Function Attach(rgpPrograms As IDebugProgram2(), rgpProgramNodes As IDebugProgramNode2(), celtPrograms As UInteger, pCallback As IDebugEventCallback2,
        dwReason As enum_ATTACH_REASON) As Integer Implements IDebugEngine2.Attach
        Dim result As Integer = VSConstants.E_FAIL

        Utils.Message("ATTACH!")

        Dim programId As Guid
        ' Only the first program is used; celtPrograms is not consulted.
        rgpPrograms(0).GetProgramId(programId)

        Dim iProcess As IDebugProcess2
        rgpPrograms(0).GetProcess(iProcess)
        ' The cast only succeeds for a DebugProcess created by this engine in LaunchSuspended.
        ' Any other IDebugProcess2 throws InvalidCastException.
        Dim targetProcess As DebugProcess = CType(iProcess, DebugProcess)

        Dim availability As Integer = _targetsPool.GetAvalability(targetProcess._Host, targetProcess._User)
        If availability < 3 Then         ' 3 are needed on 6000 -debug console, debug daemon and run daemon-
            ' The dialog waits for the same 3 connections taken below. Any answer other than
            ' OK returns E_FAIL before any shell is obtained.
            Dim dialogAnswer As DialogResult = WaitForSshConnectionsDialog.Show(targetProcess._Host, targetProcess._User, 3)
            If dialogAnswer <> DialogResult.OK Then Return VSConstants.E_FAIL
        End If

        If dwReason = enum_ATTACH_REASON.ATTACH_REASON_USER Then                        ' show attaches to aleady up and running process (not launched suspended)
            Dim provider = ProjectInfoProvider.GetInstance()
            Dim debugInformation As ProjectDebugInformation
            ' For an attach to a running process, the drive mapping comes from the project
            ' properties of the executable. It overrides any paths read by ParseOptions.
            If provider IsNot Nothing AndAlso provider.GetProjectProperties(targetProcess._Exec, debugInformation) Then
                _DosPath = debugInformation.WindowsNetworkDrive
                _UnixPath = debugInformation.UnixNetworkDrive
            Else
                If _logger IsNot Nothing Then _logger.Error("Fail to get Debug Information for " + targetProcess._Exec)
                MessageBox.Show("Fail to get Debug Information")
                Return VSConstants.E_FAIL
            End If
        End If

        ' values from .vsbdeconfig/debug section 
        ' Values are expected to be network paths like Z:/home/user/projects/app
        If _DosPath Is Nothing OrElse _UnixPath Is Nothing Then
            If _logger IsNot Nothing Then _logger.Error("Can't star debug engine missing information")
            MessageBox.Show("UnixNetworkDirve or WindowsNetworkDrive are empty")
            Return VSConstants.E_FAIL
        End If

        ' Only Nothing is rejected above, so empty paths get this far. If any of the three
        ' shells is Nothing, Attach returns the initial E_FAIL.
        Dim shells As IDorratecShell() = {
            _targetsPool.ObtainTarget(targetProcess._Host, targetProcess._User),
            _targetsPool.ObtainTarget(targetProcess._Host, targetProcess._User),
            _targetsPool.ObtainTarget(targetProcess._Host, targetProcess._User)
            }
        If shells(0) IsNot Nothing AndAlso shells(1) IsNot Nothing AndAlso shells(2) IsNot Nothing Then
            shells(0).Clear()
            shells(1).Clear()
            shells(2).Clear()
            ' The third shell serves both as the console shell and as the third shell given to
            ' the debugger.
            _consoleShell = shells(2)

            ' The process is linked to this engine before _Debugger.Initialize, so later
            ' callbacks can reach it.
            targetProcess.Engine = Me
            Me.Process = targetProcess

            If dwReason = enum_ATTACH_REASON.ATTACH_REASON_USER Then        'cuando attacheo en un proceso ya corriendo
                ' For reason 2 the callbacks are set here because LaunchSuspended did not run.
                ' For reason 1 they were set there.
                Me.Callback = pCallback
                Me.EngineCallback = New EngineCallbackHandler(Me, pCallback)

                Dim iPort As IDebugPort2
                iProcess.GetPort(iPort)
                Dim programName As String
                rgpPrograms(0).GetName(programName)
            End If

            _Debugger.Initialize(Me.Process, targetProcess._Exec, targetProcess._WorkingDir, targetProcess._Args, targetProcess._Env, shells(0), shells(1), shells(2))

            If Not _Debugger.Start() Then
                _targetsPool.RemoveUsedTarget()
                Utils.Message("debug engine error _Debugger.Load() failed")
                Return result
            End If
            Dim runResult As UInteger

            ' The console window is opened before Run, so output the program writes right
            ' after starting reaches it.
            If dwReason = enum_ATTACH_REASON.ATTACH_REASON_LAUNCH Then        'auto attach de process creado por el launcher, creado suspendido
                If _consoleShell IsNot Nothing Then
                    OpenConsoleWindow(_consoleShell)
                End If
                If Not _Debugger.Run(runResult) Then
                    _targetsPool.RemoveUsedTarget()
                    Return VSConstants.E_FAIL
                End If
            ElseIf dwReason = enum_ATTACH_REASON.ATTACH_REASON_USER Then        'cuando attacheo en un proceso ya corriendo
                If Not _Debugger.Attach(Me.Process._Pid) Then
                    _targetsPool.RemoveUsedTarget()
                    Return VSConstants.E_FAIL
                End If
                ' After attaching, the running process is resumed.
                _Debugger.[Resume]()
            Else
                Utils.Message("Attach reason not supported")
                ' Any reason other than 1 or 2 throws instead of returning an HRESULT.
                Throw New Exception("Program Guid mismatch")
            End If

            Dim loadComplete As New LoadCompleteEvent()
            EngineCallback.SendEvent(loadComplete, "B1844850-1349-45D4-9F12-495212F5EB0B", Me.Process, TryCast(Nothing, IDebugThread2))
            EngineStartNotifier.Send(Me)
            ProgramStartNotifier.Send(Me.Process.Port, Me.Process, Me.Process)
            ProgramStartNotifier.Send(Me)
            Me.Process.OnProgramStarted()

            result = VSConstants.S_OK
        End If
        Return result
    End Function

    ''' <summary>
    ''' Creates a pending breakpoint for the given request.
    ''' </summary>
    ''' <param name="pBPRequest">The breakpoint request.</param>
    ''' <returns>S_OK if the pending breakpoint was created; otherwise, an error code.</returns>
    Public Function CreatePendingBreakpoint(pBPRequest As IDebugBreakpointRequest2, ByRef ppPendingBP As IDebugPendingBreakpoint2) As Integer Implements IDebugEngine2.CreatePendingBreakpoint
        Dim result As Integer = VSConstants.E_FAIL
        ' Setting the out parameter first keeps it defined when the manager returns no pending
        ' breakpoint.
        ppPendingBP = Nothing

        Dim pending As PendingBreakpoint
        _BreakpointManager.CreatePending(pBPRequest, pending)
        If pending IsNot Nothing Then
            ppPendingBP = pending
            result = VSConstants.S_OK
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sets the state of a given exception.
    ''' </summary>
    ''' <returns>S_OK if it succeeds; otherwise, an error code.</returns>
    Public Function SetException(pException() As EXCEPTION_INFO) As Integer Implements IDebugEngine2.SetException
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' Removes the state set on the given exception.
    ''' </summary>
    ''' <returns>S_OK if it succeeds; otherwise, an error code.</returns>
    Public Function RemoveSetException(pException() As EXCEPTION_INFO) As Integer Implements IDebugEngine2.RemoveSetException
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' Removes the state of the given exception category and all the exceptions in the category.
    ''' </summary>
    ''' <returns>S_OK if it succeeds; otherwise, an error code.</returns>
    Public Function RemoveAllSetExceptions(ByRef guidType As Guid) As Integer Implements IDebugEngine2.RemoveAllSetExceptions
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' Gets the GUID of the DE.
    ''' </summary>
    ''' <param name="pguidEngine">The engineGUID.</param>
    ''' <returns>S_OK if it succeeds; otherwise, an error code.</returns>
    Public Function GetEngineId(ByRef pguidEngine As Guid) As Integer Implements IDebugEngine2.GetEngineId
        pguidEngine = New Guid(Id)
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' The debugger calls this when it is finished with the program and it has detached from the program.
    ''' </summary>
    ''' <returns>S_OK if it succeeds; otherwise, an error code.</returns>
    Public Function DestroyProgram(pProgram As IDebugProgram2) As Integer Implements IDebugEngine2.DestroyProgram
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' Always returns S_OK; the event is only logged.
    ''' </summary>
    Public Function ContinueFromSynchronousEvent(pEvent As IDebugEvent2) As Integer Implements IDebugEngine2.ContinueFromSynchronousEvent
        Dim mensaje As String = "CONTINUE FROM SYNC EVENT: {0}"
        Dim args(0) As Object
        args(0) = pEvent
        Utils.Message(mensaje, args)

        If (TypeOf pEvent Is LoadCompleteEvent) OrElse (TypeOf pEvent Is ModuleLoadEvent) Then
            Utils.Message("LOAD COMPLETE DONE!")
        End If

        Return VSConstants.S_OK
    End Function

    Public Function SetLocale(wLangID As UShort) As Integer Implements IDebugEngine2.SetLocale
        Return VSConstants.S_OK
    End Function

    Public Function SetRegistryRoot(pszRegistryRoot As String) As Integer Implements IDebugEngine2.SetRegistryRoot
        Return VSConstants.S_OK
    End Function

    Public Function SetMetric(pszMetric As String, varValue As Object) As Integer Implements IDebugEngine2.SetMetric
        Return VSConstants.S_OK
    End Function

    Public Function CauseBreak() As Integer Implements IDebugEngine2.CauseBreak
        Return VSConstants.E_NOTIMPL
    End Function

#Region "IDebugEngineLaunch2 Members"
    ''' <summary>
    ''' Launches a process by means of the debug engine.
    ''' Normally, the implementation of LaunchSuspended is very similar or identical to attach.
    ''' </summary>
    ''' <param name="pszServer">Name of the server on which to launch the process, or null if the process should be launched on the local machine.</param>
    ''' <param name="pPort">Port object for the port to launch. The process will be launched with a default program node.</param>
    ''' <param name="pszExe">Full path to the executable to launch.</param>
    ''' <param name="pszArgs">Command line arguments to be passed to the process.</param>
    ''' <param name="pszDir">Working directory of the new process.</param>
    ''' <param name="bstrEnv">Environment block to launch with (in addition to existing environment).</param>
    ''' <param name="pszOptions">Implementation-specific options for launching the process.</param>
    ''' <param name="dwLaunchFlags">Flags from the LAUNCH_FLAG enumeration giving additional instructions for launching.</param>
    ''' <param name="hStdInput">Handle to a file or pipeline for standard input, or null to use the default input.</param>
    ''' <param name="hStdOutput">Handle to a file or pipeline for standard output, or null to use the default output.</param>
    ''' <param name="hStdError">Handle to a file or pipeline for standard error, or null to use the default error output.</param>
    ''' <param name="pCallback">IDebugEventCallback2 object to be used to route events associated with the newly launched process.</param>
    ''' <param name="ppProcess">Receives the new process.</param>
    ''' <returns>S_OK if the process is successfully launched, an error code if it fails.</returns>
    Public Function LaunchSuspended(pszServer As String, pPort As IDebugPort2, pszExe As String, pszArgs As String, pszDir As String, bstrEnv As String,
        pszOptions As String, dwLaunchFlags As enum_LAUNCH_FLAGS, hStdInput As UInteger, hStdOutput As UInteger, hStdError As UInteger,
        pCallback As IDebugEventCallback2, ByRef ppProcess As IDebugProcess2) As Integer Implements IDebugEngineLaunch2.LaunchSuspended

        Dim result As Integer = VSConstants.E_FAIL

        ' Options must be parsed first because _host and _user go into the DebugProcess below.
        ' Keys absent from the options keep their earlier values.
        ParseOptions(pszOptions)

        Me.Callback = pCallback
        Me.EngineCallback = New EngineCallbackHandler(Me, pCallback)

        Dim targetPort As Port = CType(pPort, Port)
        ' Nothing starts remotely here; the remote program is started in Attach with reason 1
        ' through _Debugger.Run.
        Me.Process = New DebugProcess(targetPort, pszExe, pszDir, pszArgs, bstrEnv, _user, _host)
        ppProcess = Me.Process
        ' Always reports success once the process object exists.
        result = VSConstants.S_OK

        Return result
    End Function

    Public Function ResumeProcess(pProcess As IDebugProcess2) As Integer Implements IDebugEngineLaunch2.ResumeProcess
        Dim result As Integer = VSConstants.S_OK
        ' pProcess is ignored; the node and the start notification both use Me.Process.
        Me.Process.Port.AddProgramNode(Me.Process)
        ProgramStartNotifier.Send(Me.Process.Port, CType(Me.Process, IDebugProcess2), DirectCast(Me.Process, IDebugProgram2))
        result = VSConstants.S_OK
        Return result
    End Function

    Public Function CanTerminateProcess(pProcess As IDebugProcess2) As Integer Implements IDebugEngineLaunch2.CanTerminateProcess
        Return VSConstants.S_OK
    End Function

    Public Function TerminateProcess(pProcess As IDebugProcess2) As Integer Implements IDebugEngineLaunch2.TerminateProcess
        Dim result As Integer = VSConstants.S_OK

        If Not _Debugger.Terminate() Then
            result = VSConstants.E_FAIL
        End If

        ' Stop notification and target release happen even when Terminate fails. The exit code
        ' reported is always 255, and E_FAIL is still returned.
        ProgramStopped(Me.Process, 255UI)

        Return result
    End Function

    ''' <summary>
    ''' Each engine instance owns its own GdbSession, created with the instance.
    ''' </summary>
    Friend _Debugger As EngineBase = New GdbSession()

    Friend Property _BreakpointManager As BreakpointManager
        Get
            Return m_BreakpointManager
        End Get
        Private Set(value As BreakpointManager)
            m_BreakpointManager = value
        End Set
    End Property
    Private m_BreakpointManager As BreakpointManager

    ''' <summary>
    ''' Notifies the debugger that the program has stopped and releases the used target.
    ''' </summary>
    ''' <param name="process">DebugProcess</param>
    ''' <param name="exitCode">uint</param>
    Friend Sub ProgramStopped(process As DebugProcess, exitCode As UInteger)
        ' The process parameter is not used; all notifications use Me.Process.
        ProgramStopNotifier.Send(Me.Process.Port, Me.Process, Me.Process)
        EngineCallback.ProgramDestroyed(Me.Process, exitCode)

        ' ConsoleWindow is set only when the console was opened (reason 1), so it is Nothing
        ' after an attach to a running process.
        If ConsoleWindow IsNot Nothing Then
            ConsoleWindow.[Stop]()
        End If

        _targetsPool.RemoveUsedTarget()
    End Sub
#End Region

    Friend Property EngineCallback As EngineCallbackHandler
        Get
            Return m_EngineCallback
        End Get
        Set(value As EngineCallbackHandler)
            m_EngineCallback = value
        End Set
    End Property
    Private m_EngineCallback As EngineCallbackHandler

    Friend Property Callback As IDebugEventCallback2
        Get
            Return m_Callback
        End Get
        Set(value As IDebugEventCallback2)
            m_Callback = value
        End Set
    End Property
    Private m_Callback As IDebugEventCallback2

    Friend Property ConsoleWindow As ConsoleRedirector
        Get
            Return m_ConsoleWindow
        End Get
        Private Set(value As ConsoleRedirector)
            m_ConsoleWindow = value
        End Set
    End Property
    Private m_ConsoleWindow As ConsoleRedirector


    Friend Property _DosPath As String
        Get
            Return m_DosPath
        End Get
        Private Set(value As String)
            m_DosPath = value
        End Set
    End Property
    Private m_DosPath As String

    Friend Property _UnixPath As String
        Get
            Return m_UnixPath
        End Get
        Private Set(value As String)
            m_UnixPath = value
        End Set
    End Property
    Private m_UnixPath As String


    Public Property Process As DebugProcess
        Get
            Return m_Process
        End Get
        Set(value As DebugProcess)
            m_Process = value
        End Set
    End Property
    Private m_Process As DebugProcess


    Private Sub OpenConsoleWindow(ByVal shell As IDorratecShell)
        ' _consoleId comes from the launch options and stays 0 when none is given.
        Dim consoleView As IVSBConsole = DORRATECConsoleWindowProvider.Instance.getConsoleWindow(_consoleId)
        consoleView.Show()
        ConsoleWindow = New ConsoleRedirector(shell, consoleView)
    End Sub


End Class
