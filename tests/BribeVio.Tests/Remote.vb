<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test account on the local sshd, and the test program built there.
''' </summary>
Public Module Remote
    Public ReadOnly Host As String = If(Environment.GetEnvironmentVariable("VSB_HOST"), "127.0.0.1")
    Public ReadOnly User As String = If(Environment.GetEnvironmentVariable("VSB_USER"), "vsbtest")
    Public ReadOnly Password As String = If(Environment.GetEnvironmentVariable("VSB_PASSWORD"), "vsbtest-Pass1")
    Public Const WindowsDir As String = "Z:\demo"

    ' Two functions, a loop, a struct and a second thread; given an argument, it loops for ever.
    Private ReadOnly Source As String() = {
        "#include <stdio.h>",
        "#include <string.h>",
        "#include <pthread.h>",
        "#include <unistd.h>",
        "struct point { int x; int y; };",
        "struct shape { struct point origin; int sides; };",
        "static int total;",
        "int square(int n)",
        "{",
        "    int result = n * n;",
        "    return result;",
        "}",
        "void *worker(void *arg)",
        "{",
        "    *(int *)arg += 1;",
        "    return NULL;",
        "}",
        "int main(int argc, char **argv)",
        "{",
        "    struct shape s = { { 1, 2 }, 4 };",
        "    pthread_t thread;",
        "    int count = 0;",
        "    int i;",
        "    sleep(1);",
        "    pthread_create(&thread, NULL, worker, &count);",
        "    pthread_join(thread, NULL);",
        "    while (argc > 1) total = square(total % 7);",
        "    for (i = 0; i < 3; i++) {",
        "        total += square(i + s.sides);",
        "    }",
        "    printf(""total %d count %d\n"", total, count);",
        "    return 0;",
        "}"}

    ''' <summary>Builds the program with gcc -m32 -g in a new folder of the test account.</summary>
    Public Function BuildProgram() As String
        Dim folder As String = "/home/" & User & "/bv-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim program As String = String.Join(vbLf, Source) & vbLf
        Dim encoded As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(program))
        Dim shell As New DORRATECSshShell(Host, User, Password)
        Assert.True(shell.Connect())
        Dim response As String = Nothing
        Assert.True(BashShellUtill.SendCommand(shell, String.Format("mkdir -p {0} && echo {1} | base64 -d > {0}/demo.c && gcc -m32 -g -O0 -pthread -o {0}/demo {0}/demo.c", folder, encoded), response), response)
        shell.Close()
        Return folder
    End Function

    ''' <summary>The launch target Visual Studio hands the debugger for the program in the folder.</summary>
    Public Function Target(ByVal folder As String, ByVal program As String) As VsDebugTargetInfo
        Dim info As New VsDebugTargetInfo()
        info.bstrExe = folder & "/" & program
        info.bstrCurDir = folder
        info.bstrPortName = User & "@" & Host
        info.bstrRemoteMachine = Host
        info.bstrOptions = String.Format("user={0};host={1};dospath={2};unixpath={3};programname={4};consoleid=7", User, Host, WindowsDir, folder, program)
        Return info
    End Function

    ''' <summary>Launches under the debugger once the pool holds the three shells it takes.</summary>
    Public Sub Launch(ByVal session As DebugSession, ByVal info As VsDebugTargetInfo)
        Dim pool As TargetsPool = TargetsPool.GetInstance()
        pool.AddTarget(Host, User, Password, 3)
        Dim until As Date = Date.Now.AddSeconds(30)
        While pool.GetAvalability(Host, User) < 3 AndAlso Date.Now < until
            Thread.Sleep(50)
        End While
        Assert.Equal(VSConstants.S_OK, session.Launch(info))
    End Sub

    ''' <summary>Waits for the next stop and gives the place as "function in file:line".</summary>
    Public Function WaitForStop(ByVal session As DebugSession) As String
        Assert.True(session.Stopped.WaitOne(30000), "no stop")
        ' The engine's reader finishes the stop record before the stack is read.
        Thread.Sleep(300)
        Return DebugSession.Where(session.TopFrame())
    End Function
End Module
