Imports System.Collections.Generic
Imports Microsoft.VisualStudio.Debugger.Interop
Imports Microsoft.Win32


''' <summary>
''' Children are fetched from the remote debugger only when first enumerated and then cached.
''' </summary>
Public Class VariableContainerProperty
    Inherits ContainerProperty

    ''' <summary>
    ''' Constructor function
    ''' </summary>
    ''' <param name="pFullName">If declared like: x=100 then set to "x". If we are expanding then set to "b.x"</param>
    ''' <param name="pName">Name of Variable</param>
    ''' <param name="pValue">Value of Variable</param>
    ''' <param name="pType">Type of Variable</param>
    ''' <param name="attrib">Attributes of the Variable</param>
    ''' <param name="bIsReadOnly">Is the variable read Only</param>
    Friend Sub New(ByVal engine As BribeVio, ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal pFullName As String, _
                   ByVal pName As String, ByVal pValue As String, ByVal pType As String, _
                   ByVal attrib As UInt64, ByVal bIsReadOnly As Boolean, _
                   ByVal parent As DebugProperty, ByVal numOfChildren As Integer)

        MyBase.New(engine, threadNum, frameNum, pFullName, pName, pValue, pType, attrib, bIsReadOnly, parent, numOfChildren)

    End Sub
    ''' <summary>
    ''' Enumerate all children
    ''' </summary>
    Public Overrides Function EnumChildren(ByVal dwFields As enum_DEBUGPROP_INFO_FLAGS, ByVal dwRadix As UInteger, ByRef guidFilter As Guid, ByVal dwAttribFilter As enum_DBG_ATTRIB_FLAGS, ByVal pszNameFilter As String, ByVal dwTimeout As UInteger, ByRef ppEnum As IEnumDebugPropertyInfo2) As Integer
        ' S_OK once the children are handed out; S_FALSE when none exist and ppEnum stays Nothing.
        Dim result As Integer = VSConstants.S_FALSE

        ppEnum = Nothing
        Dim lst As List(Of DebugProperty)
        ' A variable that has no children is asked again on each enumeration, since an empty cache
        ' looks unfetched.
        If _Children.Count = 0 Then
            _Engine._Debugger.GetChildren(_Engine, _ThreadNum, _FrameNum, _VariableInformation.FullName, _Parent, lst)
            For Each item As DebugProperty In lst
                Me.AddChild(item)
            Next

        End If

        If _Children.Count > 0 Then

            ' The bound is an upper index, so Count - 1 allocates exactly Count entries.
            Dim outchildren(_Children.Count - 1) As DEBUG_PROPERTY_INFO

            'enumerate the children
            Dim count As UInteger = 0
            For Each ch As DebugProperty In _Children

                ' GetPropertyInfo fills its result through an array, so a one-element array is
                ' passed per child.
                Dim childInfoPtr(0) As DEBUG_PROPERTY_INFO

                'get info about this property
                ch.GetPropertyInfo(dwFields, dwRadix, dwTimeout, Nothing, 0, childInfoPtr)
                outchildren(count) = childInfoPtr(0)
                count += 1
            Next

            ppEnum = New EnumProperty(outchildren, _Children.Count)
            result = VSConstants.S_OK

        End If
        Return result
    End Function

End Class
