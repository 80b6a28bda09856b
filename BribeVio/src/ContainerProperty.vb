' Builds a DebugProperty that owns child properties and hands them to the debugger. AddChild
' appends a child, points the child's _Parent back here and marks this property expandable.
' EnumChildren later asks each child for its DEBUG_PROPERTY_INFO using the caller's fields, radix
' and timeout, and wraps the results in an EnumProperty in insertion order.
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop

Public Class ContainerProperty
    Inherits DebugProperty

    ''' <summary>
    ''' Filled only through AddChild in this class, and the list order is the order the debugger
    ''' sees.
    ''' </summary>
    Protected _Children As New List(Of DebugProperty)
    Friend Sub New(ByVal engine As BribeVio, ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal parent As DebugProperty, ByVal varInfo As VariableInfo, ByVal numOfChildren As Integer)
        MyBase.New(engine, threadNum, frameNum, parent, varInfo, numOfChildren)
    End Sub
    Friend Sub New(ByVal engine As BribeVio, ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal pFullName As String, ByVal pName As String, ByVal pValue As String, ByVal pType As String, ByVal attrib As UInt64, ByVal bIsReadOnly As Boolean, ByVal parent As DebugProperty, ByVal numOfChildren As Integer)
        MyBase.New(engine, threadNum, frameNum, pFullName, pName, pValue, pType, attrib, bIsReadOnly, parent, numOfChildren)
    End Sub
    ''' <summary>
    ''' Returns S_FALSE with ppEnum left Nothing when there are no children, otherwise S_OK. The
    ''' guid, attribute and name filters are not read.
    ''' </summary>
    Public Overrides Function EnumChildren(ByVal dwFields As enum_DEBUGPROP_INFO_FLAGS, ByVal dwRadix As UInt32, ByRef guidFilter As Guid, ByVal dwAttribFilter As enum_DBG_ATTRIB_FLAGS, ByVal pszNameFilter As String, ByVal dwTimeout As UInt32, ByRef ppEnum As Microsoft.VisualStudio.Debugger.Interop.IEnumDebugPropertyInfo2) As Integer
        Dim result As Integer = VSConstants.S_FALSE
        ppEnum = Nothing
        If _Children.Count > 0 Then
            Dim properties() As DEBUG_PROPERTY_INFO = New DEBUG_PROPERTY_INFO(_Children.Count - 1) {}

            Dim infoCount As UInteger = 0
            For Each c As DebugProperty In _Children
                ' Each child gets a fresh one-slot array because GetPropertyInfo fills index 0.
                ' With three children, the results land in properties(0) to properties(2).
                Dim infos(0) As DEBUG_PROPERTY_INFO
                c.GetPropertyInfo(dwFields, dwRadix, dwTimeout, Nothing, 0, infos)
                properties(infoCount) = infos(0)
                infoCount += 1
            Next
            ' The count is _Children.Count, so every child appears, including any with default
            ' info.
            ppEnum = New EnumProperty(properties, _Children.Count)
            result = VSConstants.S_OK
        End If
        Return result
    End Function

    ''' <summary>
    ''' Expandability comes from the IsExpandable attribute set here. _NumOfChildren is left
    ''' unchanged.
    ''' </summary>
    Friend Sub AddChild(ByVal child As DebugProperty)
        _Children.Add(child)
        ' Replaces whatever parent the child was constructed with.
        child._Parent = Me
        _VariableInformation.Attributes = _VariableInformation.Attributes Or DebugFlags.IsExpandable
    End Sub

End Class
