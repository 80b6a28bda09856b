' A container property for one stack frame of one thread, whose children are the frame's
' variables. UpdateVariables adds parameters first and locals after, so children appear in that
' order. The base class gets the thread and frame numbers, and each child variable gets the same
' ones.
Imports Microsoft.VisualStudio.Debugger.Interop

Public Class StackFrameProperty
  Inherits ContainerProperty

  Private _ThreadNum As Integer
  Private _FrameNum As Integer

  Private Property _DebugContext As DebugDocumentContext

  Friend Sub New(engine As BribeVio, docContext As DebugDocumentContext, threadNum As Integer, frameNum As Integer)
    ' The base is built with fixed stack-frame category values plus the thread and frame numbers;
    ' both numbers are also kept here for the children.
    MyBase.New(engine, threadNum, frameNum, ConfigKeys.StackFrame, ConfigKeys.CL_LOCAL_VARIABLE, ConfigKeys.CA_PUBLIC, ConfigKeys.CM_NONE, 0UL, True, Nothing, 0)

    _ThreadNum = threadNum
    _FrameNum = frameNum
    _DebugContext = docContext
  End Sub

  Friend Sub UpdateVariables(localList As List(Of VariableInfo), paramList As List(Of VariableInfo))
    ' Populate the parameters
    For Each var As VariableInfo In paramList
      ' Each child gets this frame's thread and frame numbers, the variable's name in both name
      ' arguments, its value, its type and its child count.
      Dim localVar As New VariableContainerProperty(_Engine, _ThreadNum, _FrameNum, var.Name, var.Name,
                                                    var.Value, var.Type, 0UL, False, Nothing, var.ChildCount)
      AddChild(localVar)
    Next

    ' Populate the local variables
    For Each var As VariableInfo In localList
      Dim localVar As New VariableContainerProperty(_Engine, _ThreadNum, _FrameNum, var.Name, var.Name,
                                                    var.Value, var.Type, 0UL, False, Nothing, var.ChildCount)
      AddChild(localVar)
    Next
  End Sub

End Class
