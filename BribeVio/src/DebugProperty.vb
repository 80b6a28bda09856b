Imports System.Text.RegularExpressions
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop

''' <summary>
''' A variable or nested value shown in the debugger windows, backed by one VariableInfo.
''' </summary>
Public Class DebugProperty
    Implements IDebugProperty2
    ''' <summary>
    ''' Marks the item expandable in ConstructDebugPropertyInfo when above zero. Children made by
    ''' EnumChildren get zero.
    ''' </summary>
    Friend _NumOfChildren As Integer
    ''' <summary>
    ''' Thread and frame numbers are handed unchanged to each child built in EnumChildren, so a
    ''' whole tree of properties built that way refers to the same thread and stack frame.
    ''' </summary>
    Friend _ThreadNum As Integer
    Friend _FrameNum As Integer
    ''' <summary>
    ''' Holds the name, full name, value, type, attributes and children reported for this item;
    ''' SetValueAsString writes the accepted text into its Value, so later
    ''' ConstructDebugPropertyInfo calls report the new value.
    ''' </summary>
    Private m_VariableInformation As VariableInfo
    ''' <summary>
    ''' The engine's debugger is what SetValueAsString calls, and children made by EnumChildren
    ''' receive this same engine.
    ''' </summary>
    Private m_Engine As BribeVio
    Friend Property _VariableInformation() As VariableInfo
        Get
            Return m_VariableInformation
        End Get
        Private Set(ByVal value As VariableInfo)
            m_VariableInformation = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing for a top-level item, in which case GetParent answers S_GETPARENT_NO_PARENT;
    ''' EnumChildren sets it to Me for each child it creates.
    ''' </summary>
    Friend Property _Parent() As DebugProperty
    Protected Property _Engine() As BribeVio
        Get
            Return m_Engine
        End Get
        Private Set(ByVal value As BribeVio)
            m_Engine = value
        End Set
    End Property
    ''' <summary>
    ''' The given VariableInfo is used as is; numOfChildren alone decides the added IsExpandable bit
    ''' and whether pProperty is filled in by ConstructDebugPropertyInfo.
    ''' </summary>
    Friend Sub New(ByVal engine As BribeVio, ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal parent As DebugProperty, ByVal varInfo As VariableInfo, ByVal numOfChildren As Integer)
        _Engine = engine
        _ThreadNum = threadNum
        _FrameNum = frameNum
        _VariableInformation = varInfo
        _Parent = parent
        _NumOfChildren = numOfChildren
    End Sub
    ''' <summary>
    ''' bIsReadOnly is folded into the IsReadOnly attribute bit. That bit is what SetValueAsString
    ''' checks.
    ''' </summary>
    Friend Sub New(ByVal engine As BribeVio, ByVal threadNum As Integer, ByVal frameNum As Integer, ByVal pFullName As String, ByVal pName As String, ByVal pValue As String, ByVal pType As String, ByVal attrib As UInt64, ByVal bIsReadOnly As Boolean, ByVal parent As DebugProperty, ByVal numOfChildren As Integer)
        _Engine = engine
        _ThreadNum = threadNum
        _FrameNum = frameNum
        ' The loose values are gathered into a new VariableInfo so the rest of the class reads
        ' every item the same way, whichever constructor built it.
        _VariableInformation = New VariableInfo
        _VariableInformation.FullName = pFullName
        _VariableInformation.Name = pName
        _VariableInformation.Value = pValue
        _VariableInformation.Type = pType
        ' attrib is stored first and may then gain the read-only bit; for example attrib 0 with
        ' bIsReadOnly True leaves only IsReadOnly set.
        _VariableInformation.Attributes = attrib
        If bIsReadOnly Then
            _VariableInformation.Attributes = _VariableInformation.Attributes Or DebugFlags.IsReadOnly
        End If

        _Parent = parent
        _NumOfChildren = numOfChildren
    End Sub


    ''' <summary>
    ''' Children come from VariableInfo.Child. dwAttribFilter and pszNameFilter are not applied.
    ''' With no children this returns S_FALSE and a Nothing enumerator.
    ''' </summary>
    Public Overridable Function EnumChildren(ByVal dwFields As enum_DEBUGPROP_INFO_FLAGS, ByVal dwRadix As UInt32, ByRef guidFilter As Guid, ByVal dwAttribFilter As enum_DBG_ATTRIB_FLAGS, ByVal pszNameFilter As String, ByVal dwTimeout As UInt32, ByRef ppEnum As IEnumDebugPropertyInfo2) As Integer Implements IDebugProperty2.EnumChildren
        ' Cleared first so that every path ending in S_FALSE leaves the caller holding Nothing.
        ppEnum = Nothing
        If _VariableInformation.Child.Count > 0 Then

            ' One slot per child; with three children the upper bound is 2, which gives three
            ' slots.
            Dim properties() As DEBUG_PROPERTY_INFO = New DEBUG_PROPERTY_INFO(_VariableInformation.Child.Count - 1) {}

            ' Counts only the entries actually stored, and is the count handed to EnumProperty,
            ' which returns no slot beyond it.
            Dim infoCount As Integer = 0
            For Each c As VariableInfo In _VariableInformation.Child
                ' Each child gets zero children, so it shows as expandable only if its own
                ' Attributes carry IsExpandable.
                Dim v As New DebugProperty(_Engine, _ThreadNum, _FrameNum, Me, c, 0)
                Dim info As DEBUG_PROPERTY_INFO
                ' info is rebuilt from scratch by ConstructDebugPropertyInfo, so nothing from the
                ' previous child carries over.
                If v.ConstructDebugPropertyInfo(dwFields, info) Then
                    properties(infoCount) = info
                    infoCount += 1
                End If
            Next
            ' If no entry was stored, control falls through to S_FALSE with ppEnum still Nothing.
            If infoCount > 0 Then
                ' ConstructDebugPropertyInfo always returns True, so infoCount equals Child.Count
                ' here.
                ppEnum = New EnumProperty(properties, infoCount)
                Return VSConstants.S_OK
            End If


        End If
        ' Also reached when Child is empty, so callers must check the return code rather than only
        ' ppEnum.
        Return VSConstants.S_FALSE
    End Function

    ''' <summary>
    ''' No derived-most view is offered; the return code tells the caller so, and ppDerivedMost is
    ''' Nothing.
    ''' </summary>
    Public Overridable Function GetDerivedMostProperty(ByRef ppDerivedMost As IDebugProperty2) As Integer Implements IDebugProperty2.GetDerivedMostProperty
        Dim result As Integer = VSConstantsExtra.S_GETDERIVEDMOST_NO_DERIVED_MOST
        ppDerivedMost = Nothing
        Return result
    End Function

    ''' <summary>
    ''' guidExtendedInfo is ignored; no extended information is given for any guid.
    ''' </summary>
    Public Overridable Function GetExtendedInfo(ByRef guidExtendedInfo As Guid, ByRef pExtendedInfo As Object) As Integer Implements IDebugProperty2.GetExtendedInfo
        pExtendedInfo = Nothing
        Return VSConstantsExtra.S_GETEXTENDEDINFO_NO_EXTENDEDINFO
    End Function

    ''' <summary>
    ''' Raw memory bytes are not provided, so callers get E_NOTIMPL and Nothing.
    ''' </summary>
    Public Overridable Function GetMemoryBytes(ByRef ppMemoryBytes As IDebugMemoryBytes2) As Integer Implements IDebugProperty2.GetMemoryBytes
        ppMemoryBytes = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' Turns the value text of this item into a MemoryAddress so the debugger can show memory at
    ''' that location.
    ''' </summary>
    Public Overridable Function GetMemoryContext(ByRef ppMemory As IDebugMemoryContext2) As Integer Implements IDebugProperty2.GetMemoryContext
        Dim result As Integer = VSConstants.E_FAIL
        ppMemory = Nothing

        ' A value that cannot be read as an address, including Nothing, a negative number or one
        ' above 4294967295, ends in E_FAIL.
        Try
            'try to parse the variable value as an address
            Dim addressValue As UInt32 = 0
            ' The pattern comes from ConfigKeys.AddressRegex and is matched without regard to
            ' case; Regex.Match finds the first match anywhere in the value text.
            Dim fh As Match = Regex.Match(_VariableInformation.Value, ConfigKeys.AddressRegex, RegexOptions.IgnoreCase)
            ' If group 1 captured "1000", AllowHexSpecifier reads it as 4096; that style takes
            ' only hex digits and no 0x prefix.
            If fh.Success Then
                ' Group 1 of the address pattern is read as hexadecimal.
                addressValue = UInt32.Parse(fh.Groups(1).Value, Globalization.NumberStyles.AllowHexSpecifier)
            Else
                ' Otherwise the value is read as a decimal number, for example "4096" gives
                ' address 4096.
                addressValue = Convert.ToUInt32(_VariableInformation.Value)
            End If
            ' Reached only when parsing succeeded; any exception above skips this, leaving
            ' ppMemory Nothing.
            Dim m As New MemoryAddress(addressValue)
            ppMemory = m
            result = VSConstants.S_OK
        Catch e As Exception
            ' Errors from matching or parsing are not rethrown; each one becomes E_FAIL.
            result = VSConstants.E_FAIL
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the DebugProperty object stored in _Parent, or Nothing with S_GETPARENT_NO_PARENT
    ''' when there is none.
    ''' </summary>
    Public Overridable Function GetParent(ByRef ppParent As IDebugProperty2) As Integer Implements IDebugProperty2.GetParent
        Dim result As Integer = VSConstantsExtra.S_GETPARENT_NO_PARENT
        ppParent = Nothing
        If _Parent IsNot Nothing Then
            ppParent = _Parent
            result = VSConstants.S_OK
        End If

        Return result
    End Function

    ''' <summary>
    ''' dwRadix and dwTimeout are ignored, so the value comes back as the text VariableInfo holds;
    ''' pPropertyInfo needs at least one element because element 0 is written at once.
    ''' </summary>
    Public Overridable Function GetPropertyInfo(ByVal dwFields As enum_DEBUGPROP_INFO_FLAGS, ByVal dwRadix As UInt32, ByVal dwTimeout As UInt32, ByVal rgpArgs() As IDebugReference2, ByVal dwArgCount As UInt32, ByVal pPropertyInfo() As DEBUG_PROPERTY_INFO) As Integer Implements IDebugProperty2.GetPropertyInfo
        Dim result As Integer = VSConstants.E_FAIL
        ' Element 0 is reset before construction, so the caller never sees data left there from an
        ' earlier call.
        pPropertyInfo(0) = New DEBUG_PROPERTY_INFO
        ' The argument array is not used. Only the first element of pPropertyInfo is filled.
        rgpArgs = Nothing
        Dim pInfo As DEBUG_PROPERTY_INFO
        If ConstructDebugPropertyInfo(dwFields, pInfo) Then
            ' The built structure replaces the blank one only when construction reports success;
            ' otherwise result stays E_FAIL.
            pPropertyInfo(0) = pInfo
            result = VSConstants.S_OK
        End If
        Return result
    End Function

    ''' <summary>
    ''' References are not supported, so ppReference is always Nothing.
    ''' </summary>
    Public Overridable Function GetReference(ByRef ppReference As IDebugReference2) As Integer Implements IDebugProperty2.GetReference
        ppReference = Nothing
        Return VSConstantsExtra.E_GETREFERENCE_NO_REFERENCE
    End Function

    ''' <summary>
    ''' The size is not known; pdwSize is set to zero before E_NOTIMPL is returned.
    ''' </summary>
    Public Overridable Function GetSize(ByRef pdwSize As UInt32) As Integer Implements IDebugProperty2.GetSize
        pdwSize = 0
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' Changing a value by reference is always refused; only SetValueAsString can change one.
    ''' </summary>
    Public Overridable Function SetValueAsReference(ByVal rgpArgs() As IDebugReference2, ByVal dwArgCount As UInt32, ByVal pValue As IDebugReference2, ByVal dwTimeout As UInt32) As Integer Implements IDebugProperty2.SetValueAsReference
        Return VSConstantsExtra.E_SETVALUEASREFERENCE_NOTSUPPORTED
    End Function

    ''' <summary>
    ''' dwRadix and dwTimeout are ignored; the text goes to the debugger under FullName, so a member
    ''' such as "b.x" is addressed by its full path rather than by Name alone.
    ''' </summary>
    Public Overridable Function SetValueAsString(ByVal pszValue As String, ByVal dwRadix As UInt32, ByVal dwTimeout As UInt32) As Integer Implements IDebugProperty2.SetValueAsString
        ' Starting from the read-only error means that when the IsReadOnly bit is set, the method
        ' returns it without calling the debugger.
        Dim result As Integer = VSConstantsExtra.E_SETVALUE_VALUE_IS_READONLY
        ' Only an item without the IsReadOnly bit may be changed.
        If ((_VariableInformation.Attributes And DebugFlags.IsReadOnly) <> DebugFlags.IsReadOnly) Then
            ' The cached Value takes the new text only once the debugger has accepted it.
            If _Engine._Debugger.SetVariable(_VariableInformation.FullName, pszValue) Then
                _VariableInformation.Value = pszValue
                result = VSConstants.S_OK
            Else
                ' On rejection the cached Value keeps its old text, so the window keeps showing
                ' the prior value.
                result = VSConstants.E_FAIL
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Function ConstructDebugPropertyInfo(ByVal dwFields As UInt32, ByRef debugPropertyInfo As DEBUG_PROPERTY_INFO) As Boolean
        ' A new structure starts with dwFields and dwAttrib at zero, so each requested part is
        ' ORed in and any part not requested stays empty.
        debugPropertyInfo = New DEBUG_PROPERTY_INFO()
        ' Each block tests one request bit and sets the matching bit in the result's dwFields,
        ' which tells the caller which members hold data.
        If (dwFields And enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_FULLNAME) <> 0 Then
            debugPropertyInfo.bstrFullName = _VariableInformation.FullName
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_FULLNAME
        End If

        If (dwFields And enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_NAME) <> 0 Then
            debugPropertyInfo.bstrName = _VariableInformation.Name
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_NAME
        End If

        If (dwFields And enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_TYPE) <> 0 Then
            debugPropertyInfo.bstrType = _VariableInformation.Type
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_TYPE
        End If

        If (dwFields And enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_VALUE) <> 0 Then
            debugPropertyInfo.bstrValue = _VariableInformation.Value
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_VALUE
        End If

        If (dwFields And enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_ATTRIB) <> 0 Then
            debugPropertyInfo.dwAttrib = debugPropertyInfo.dwAttrib Or _VariableInformation.Attributes
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_ATTRIB
            ' IsExpandable is only ever ORed in, never cleared, so a bit already present in
            ' Attributes stays set even when _NumOfChildren is zero.
            If _NumOfChildren > 0 Then
                debugPropertyInfo.dwAttrib = debugPropertyInfo.dwAttrib Or DebugFlags.IsExpandable
            End If
        End If

        ' If any one of name, type, value or attributes is requested, all four are filled.
        If (dwFields And (enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_NAME Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_TYPE Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_VALUE Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_ATTRIB)) <> 0 Then
            debugPropertyInfo.bstrName = _VariableInformation.Name
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_NAME
            debugPropertyInfo.bstrType = _VariableInformation.Type
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_TYPE
            debugPropertyInfo.bstrValue = _VariableInformation.Value
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_VALUE
            debugPropertyInfo.dwAttrib = debugPropertyInfo.dwAttrib Or _VariableInformation.Attributes
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_ATTRIB
            If _NumOfChildren > 0 Then
                debugPropertyInfo.dwAttrib = debugPropertyInfo.dwAttrib Or DebugFlags.IsExpandable
            End If
        End If

        ' The property itself is returned whenever it has children, even if DEBUGPROP_INFO_PROP
        ' was not requested. This lets the window expand it.
        If (dwFields And enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_PROP) <> 0 OrElse (_NumOfChildren > 0) Then
            ' pProperty refers to Me, so the caller can call EnumChildren, GetParent or
            ' SetValueAsString on this same item.
            debugPropertyInfo.pProperty = Me
            debugPropertyInfo.dwFields = debugPropertyInfo.dwFields Or enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_PROP
        End If
        Return True
    End Function
End Class
