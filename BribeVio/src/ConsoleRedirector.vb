Imports GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow
Imports NLog

''' <summary>
''' Two background threads pump console window input to the remote shell and shell output back to
''' the window until Stop clears _Alive.
''' </summary>
Class ConsoleRedirector
    Private Const _bufferSize As Integer = 2048
    Private _ConsoleShell As GalveVio.CommunicationCenter.IDorratecShell
    Private _stdinThread As Threading.Thread
    Private _stdoutThread As Threading.Thread
    Private _consoleWindow As IVSBConsole
    Private _Alive As Boolean = True

    Friend Sub New(ByVal consoleShell As GalveVio.CommunicationCenter.IDorratecShell, ByVal iConsole As IVSBConsole)
        _ConsoleShell = consoleShell
        _consoleWindow = iConsole
        'Clean found the prompt from buffer.
        _consoleWindow.Clean()
        '///////////////////////////////////////////////////////////////////
        'Start silent redirection
        '///////////////////////////////////////////////////////////////////

        _stdinThread = New System.Threading.Thread(AddressOf PumpStdIn)
        ' Both threads start inside the constructor, so the window is cleaned before either pump
        ' touches it.
        _stdoutThread = New System.Threading.Thread(AddressOf PumpStdOut)
        _stdinThread.Start()
        _stdoutThread.Start()

    End Sub
    Friend Sub [Stop]()
        ' Stop only clears the flag and frees the window; each loop ends when it next checks
        ' _Alive. Both pumps may call it at once, so the window is freed under a lock.
        _Alive = False
        SyncLock Me
            If _consoleWindow IsNot Nothing Then
                _consoleWindow.Free()
                _consoleWindow = Nothing
            End If
        End SyncLock
    End Sub
    '///////////////////////////////////////////////////////////////////
    'Read from Tool Windows and write to console
    '///////////////////////////////////////////////////////////////////
    Friend Sub PumpStdIn()

        While _Alive
            Try

                Dim inputBytes = _consoleWindow.Read()

                ' Encoding.Default is the system ANSI code page, so input is decoded with it
                ' before being sent.
                Dim input = System.Text.Encoding.Default.GetString(inputBytes)
                ' Typed input is echoed into the window before it goes to the shell.
                _consoleWindow.Write(inputBytes)
                ' A failed write to the shell ends both pumps.
                If _ConsoleShell.Write(input) = False Then
                    [Stop]()
                End If
            Catch ex As Exception
                LogManager.GetCurrentClassLogger.ErrorException("StdInRedirect: ", ex)
                [Stop]()

            End Try

        End While

    End Sub

    Friend Sub PumpStdOut()
        Dim _prompt = _ConsoleShell.GetPrompt()
        ' The trailing "$" is stripped and the rest matched literally, so a prompt "user@host$"
        ' makes every "user@host" in output become a new line and ">".
        _prompt = _prompt.TrimEnd("$"c)
        'SKIP the promt
        Dim pattern = String.Format("(?:{0})", System.Text.RegularExpressions.Regex.Escape(_prompt))
        Dim output As String

        While _Alive
            Try
                ' A result of -1 means the shell stopped; any other result keeps pumping.
                If _ConsoleShell.NonPromptReceive(output) <> -1 Then
                    If output IsNot Nothing AndAlso output <> String.Empty Then
                        output = System.Text.RegularExpressions.Regex.Replace(output, pattern, vbCrLf & ">")
                        ' Encoded as the window decodes it, with the system default encoding.
                        _consoleWindow.Write(System.Text.Encoding.Default.GetBytes(output))
                    End If
                Else
                    [Stop]()
                End If

            Catch ex As Exception
                LogManager.GetCurrentClassLogger.ErrorException("StdOutRedirect: ", ex)
                [Stop]()
            End Try
        End While

    End Sub

End Class
