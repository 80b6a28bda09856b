Imports System.Collections.Concurrent

''' <summary>
''' A GDB channel for the rules: commands sent are recorded and answered in turn with the prepared
''' replies (else "^done"), and the reader is handed the prepared records.
''' </summary>
Friend Class ScriptedShell
    Implements IDorratecShell

    ''' <summary>
    ''' Holds each command passed to Send, in the order it arrived.
    ''' </summary>
    Public ReadOnly Sent As New List(Of String)
    ''' <summary>
    ''' Replies are taken first-in first-out, one per PromptReceive call; once the queue is empty,
    ''' every call answers "^done".
    ''' </summary>
    Public ReadOnly Replies As New Queue(Of String)
    ''' <summary>
    ''' A blocking collection, so a reader calling NonPromptReceive waits until a record is added.
    ''' </summary>
    Public ReadOnly Records As New BlockingCollection(Of String)

    Public Function Send(ByVal command As String) As Boolean Implements IDorratecShell.Send
        Sent.Add(command)
        Return True
    End Function

    Public Function PromptReceive(ByRef response As String) As Boolean Implements IDorratecShell.PromptReceive
        ' Each answer ends with CRLF, then "(gdb) " and a lone CR, so one queued reply answers
        ' exactly one prompt read.
        response = If(Replies.Count > 0, Replies.Dequeue(), "^done") & vbCrLf & "(gdb) " & vbCr
        Return True
    End Function

    Public Function NonPromptReceive(ByRef response As String) As Integer Implements IDorratecShell.NonPromptReceive
        ' Take blocks the calling thread until a record is available; the returned count is that
        ' record's length, so an added empty string yields 0.
        response = Records.Take()
        Return response.Length
    End Function

    Public Function Connect() As Boolean Implements IDorratecShell.Connect
        Return True
    End Function

    Public Function Write(ByVal data As String) As Boolean Implements IDorratecShell.Write
        Return True
    End Function

    Public Sub Clear() Implements IDorratecShell.Clear
    End Sub

    Public Function GetGroupKey() As String Implements IDorratecShell.GetGroupKey
        ' The key is GetUser and GetHost joined by "@".
        Return "t@h"
    End Function

    Public Sub Discard() Implements IDorratecShell.Discard
    End Sub

    Public Sub SetPrompt(ByVal prompt As String) Implements IDorratecShell.SetPrompt
    End Sub

    Public Function GetPrompt() As String Implements IDorratecShell.GetPrompt
        Return "M1A2G3I4C$"
    End Function

    Public Sub Close() Implements IDorratecShell.Close
    End Sub

    Public Function GetPassword() As String Implements IDorratecShell.GetPassword
        Return ""
    End Function

    Public Function GetHost() As String Implements IDorratecShell.GetHost
        Return "h"
    End Function

    Public Function GetUser() As String Implements IDorratecShell.GetUser
        Return "t"
    End Function
End Class
