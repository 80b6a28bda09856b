Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop

''' <summary>
''' The walk over a list that the debugger's enumerators share: Next hands out up to celt items
''' from the current place, Skip moves on, Reset goes back to the start.
''' </summary>
Public MustInherit Class ItemEnumerator(Of T)
    ''' <summary>
    ''' A copy taken at construction, so later changes to the source collection do not show up in an
    ''' enumerator that already exists.
    ''' </summary>
    Protected ReadOnly _items As List(Of T)
    ''' <summary>
    ''' Index of the next item to hand out, from 0 to _items.Count; Next, Skip and Reset all move
    ''' this one position.
    ''' </summary>
    Private _index As Integer

    Protected Sub New(ByVal items As IEnumerable(Of T))
        _items = New List(Of T)(items)
    End Sub

    ''' <summary>
    ''' rgelt must have room for celt items. With 5 items, _index 3 and celt 4, two items are
    ''' copied, pceltFetched is 2, _index ends at 5 and S_FALSE is returned; a celt of 0 returns
    ''' S_OK with nothing fetched.
    ''' </summary>
    Protected Function NextItems(ByVal celt As UInteger, ByVal rgelt As T(), ByRef pceltFetched As UInteger) As Integer
        Dim fetched As UInteger = 0
        While fetched < celt AndAlso _index < _items.Count
            rgelt(CInt(fetched)) = _items(_index)
            fetched += 1UI
            _index += 1
        End While
        pceltFetched = fetched
        Return If(fetched = celt, VSConstants.S_OK, VSConstants.S_FALSE)
    End Function

    Public Function Skip(ByVal celt As UInteger) As Integer
        ' Integer plus UInteger widens to Long, so a large celt cannot overflow before it is
        ' clamped to the item count.
        _index = CInt(Math.Min(_items.Count, _index + celt))
        ' Landing exactly on the end also gives S_FALSE: with 5 items and _index 3, Skip(1)
        ' returns S_OK but Skip(2) returns S_FALSE.
        Return If(_index < _items.Count, VSConstants.S_OK, VSConstants.S_FALSE)
    End Function

    Public Function Reset() As Integer
        _index = 0
        Return VSConstants.S_OK
    End Function

    Public Function GetCount(ByRef pcelt As UInteger) As Integer
        ' The total item count, whatever the current position; DebugStackFrame.EnumProperties
        ' reports it as pcelt.
        pcelt = CUInt(_items.Count)
        Return VSConstants.S_OK
    End Function
End Class

Public Class EnumPrograms
    Inherits ItemEnumerator(Of IDebugProgram2)
    Implements IEnumDebugPrograms2

    Public Sub New(ByVal programs As IEnumerable(Of IDebugProgram2))
        MyBase.New(programs)
    End Sub

    Public Function [Next](ByVal celt As UInteger, ByVal rgelt() As IDebugProgram2, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugPrograms2.Next
        Return NextItems(celt, rgelt, pceltFetched)
    End Function

    Public Function Clone(ByRef ppEnum As IEnumDebugPrograms2) As Integer Implements IEnumDebugPrograms2.Clone
        ' The clone starts at the first item rather than at this enumerator's position, and copies
        ' the list again.
        ppEnum = New EnumPrograms(_items)
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' These private interface members only forward to the shared base logic, so every enumerator
    ''' walks its list the same way.
    ''' </summary>
    Private Function SkipPrograms(ByVal celt As UInteger) As Integer Implements IEnumDebugPrograms2.Skip
        Return Skip(celt)
    End Function

    Private Function ResetPrograms() As Integer Implements IEnumDebugPrograms2.Reset
        Return Reset()
    End Function

    Private Function CountPrograms(ByRef pcelt As UInteger) As Integer Implements IEnumDebugPrograms2.GetCount
        Return GetCount(pcelt)
    End Function
End Class

Public Class EnumThreads
    Inherits ItemEnumerator(Of IDebugThread2)
    Implements IEnumDebugThreads2

    Public Sub New(ByVal threads As Dictionary(Of Integer, DebugThread))
        ' Items come in the dictionary's value order, not sorted by thread number.
        MyBase.New(threads.Values)
    End Sub

    ''' <summary>
    ''' Used only by Clone, which already holds an IDebugThread2 list.
    ''' </summary>
    Private Sub New(ByVal threads As IEnumerable(Of IDebugThread2))
        MyBase.New(threads)
    End Sub

    Public Function [Next](ByVal celt As UInteger, ByVal rgelt() As IDebugThread2, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugThreads2.Next
        Return NextItems(celt, rgelt, pceltFetched)
    End Function

    Public Function Clone(ByRef ppEnum As IEnumDebugThreads2) As Integer Implements IEnumDebugThreads2.Clone
        ppEnum = New EnumThreads(_items)
        Return VSConstants.S_OK
    End Function

    Private Function SkipThreads(ByVal celt As UInteger) As Integer Implements IEnumDebugThreads2.Skip
        Return Skip(celt)
    End Function

    Private Function ResetThreads() As Integer Implements IEnumDebugThreads2.Reset
        Return Reset()
    End Function

    Private Function CountThreads(ByRef pcelt As UInteger) As Integer Implements IEnumDebugThreads2.GetCount
        Return GetCount(pcelt)
    End Function
End Class

''' <summary>
''' The frames of a thread, read from the debugger back end when the enumerator is made.
''' </summary>
Public Class EnumStackFrames
    Inherits ItemEnumerator(Of FRAMEINFO)
    Implements IEnumDebugFrameInfo2

    Public Sub New(ByVal process As DebugProcess, ByVal threadNumber As Integer)
        ' Frames are read once here; later Next calls hand out this snapshot and never query the
        ' back end again.
        MyBase.New(ReadFrames(process, threadNumber))
    End Sub

    Private Sub New(ByVal frames As IEnumerable(Of FRAMEINFO))
        MyBase.New(frames)
    End Sub

    Private Shared Function ReadFrames(ByVal process As DebugProcess, ByVal threadNumber As Integer) As List(Of FRAMEINFO)
        Dim frames As New List(Of FRAMEINFO)
        Dim thread As DebugThread = Nothing
        Dim depth As UInteger
        ' If either call fails, the list stays empty and no error is raised, so Next just returns
        ' S_FALSE with nothing fetched.
        If process.GetThread(threadNumber, thread) AndAlso process.Engine._Debugger.GetStackDepth(threadNumber, depth) Then
            For frameNum As Integer = 0 To CInt(depth) - 1
                Dim frame As DebugStackFrame = Nothing
                ' A failed or Nothing frame is skipped, so list positions can differ from frame
                ' numbers: with depth 3 and frame 1 failing, frame 2's info lands at index 1.
                If process.Engine._Debugger.GetStackFrame(thread, frameNum, frame) AndAlso frame IsNot Nothing Then
                    Dim info As FRAMEINFO
                    ' Passing all bits asks SetFrameInfo for every field it handles, including
                    ' m_pFrame, which points back at the frame object.
                    frame.SetFrameInfo(UInteger.MaxValue, info)
                    frames.Add(info)
                End If
            Next
        End If
        Return frames
    End Function

    Public Function [Next](ByVal celt As UInteger, ByVal rgelt() As FRAMEINFO, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugFrameInfo2.Next
        Return NextItems(celt, rgelt, pceltFetched)
    End Function

    Public Function Clone(ByRef ppEnum As IEnumDebugFrameInfo2) As Integer Implements IEnumDebugFrameInfo2.Clone
        ' The clone reuses the frames already read instead of asking the back end again.
        ppEnum = New EnumStackFrames(_items)
        Return VSConstants.S_OK
    End Function

    Private Function SkipFrames(ByVal celt As UInteger) As Integer Implements IEnumDebugFrameInfo2.Skip
        Return Skip(celt)
    End Function

    Private Function ResetFrames() As Integer Implements IEnumDebugFrameInfo2.Reset
        Return Reset()
    End Function

    Private Function CountFrames(ByRef pcelt As UInteger) As Integer Implements IEnumDebugFrameInfo2.GetCount
        Return GetCount(pcelt)
    End Function
End Class

Public Class EnumCodeContext
    Inherits ItemEnumerator(Of IDebugCodeContext2)
    Implements IEnumDebugCodeContexts2

    ''' <summary>
    ''' DebugDocumentContext passes a one-element MemoryAddress array here as its only code context.
    ''' </summary>
    Public Sub New(ByVal contexts As IEnumerable(Of IDebugCodeContext2))
        MyBase.New(contexts)
    End Sub

    Public Function [Next](ByVal celt As UInteger, ByVal rgelt() As IDebugCodeContext2, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugCodeContexts2.Next
        Return NextItems(celt, rgelt, pceltFetched)
    End Function

    Public Function Clone(ByRef ppEnum As IEnumDebugCodeContexts2) As Integer Implements IEnumDebugCodeContexts2.Clone
        ppEnum = New EnumCodeContext(_items)
        Return VSConstants.S_OK
    End Function

    Private Function SkipContexts(ByVal celt As UInteger) As Integer Implements IEnumDebugCodeContexts2.Skip
        Return Skip(celt)
    End Function

    Private Function ResetContexts() As Integer Implements IEnumDebugCodeContexts2.Reset
        Return Reset()
    End Function

    Private Function CountContexts(ByRef pcelt As UInteger) As Integer Implements IEnumDebugCodeContexts2.GetCount
        Return GetCount(pcelt)
    End Function
End Class
