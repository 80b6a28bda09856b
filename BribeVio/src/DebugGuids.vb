Imports System

''' <summary>
''' GUIDs used by the debug engine
''' </summary>
Friend Module DebugGuids

#Region "Exposed GUIDs"
    ''' <summary>
    ''' GUID of the debug engine
    ''' </summary>
    Public ReadOnly Property EngineGuid() As Guid
        Get
            ' Guid is a value type, so each getter hands callers their own copy.
            Return _engineGuid
        End Get
    End Property
    ''' <summary>
    ''' GUID of the debugged program
    ''' </summary>
    Public ReadOnly Property ProgramGuid() As Guid
        Get
            Return _programGuid
        End Get
    End Property
    ''' <summary>
    ''' GUID of the document
    ''' </summary>
    Public ReadOnly Property DocumentGuid() As Guid
        Get
            Return _documentGuid
        End Get
    End Property
    ''' <summary>
    ''' GUID of the expression
    ''' </summary>
    Public ReadOnly Property ExpressionGuid() As Guid
        Get
            Return _expressionGuid
        End Get
    End Property
    ''' <summary>
    ''' GUID of the thread
    ''' </summary>
    Public ReadOnly Property ThreadGuid() As Guid
        Get
            Return _threadGuid
        End Get
    End Property
    ''' <summary>
    ''' GUID of the stack
    ''' </summary>
    Public ReadOnly Property StackGuid() As Guid
        Get
            Return _stackGuid
        End Get
    End Property
#End Region

#Region "Language Guids"
    ''' <summary>
    ''' Language specific private and exposed GUID
    ''' </summary>
    Public ReadOnly Property CppLanguageGuid() As Guid
        Get
            ' Paired with the language name "C++" in GetLanguageInfo.
            Return _cppLanguageGuid
        End Get
    End Property
#End Region

#Region "Private GUIDs"
    ''' <summary>
    ''' All GUIDs are parsed from ConfigKeys strings when the module is first used; a malformed
    ''' string fails that first access to any member.
    ''' </summary>
    Private _engineGuid As New Guid(ConfigKeys.EngineId)
    Private _programGuid As New Guid(ConfigKeys.ProgramId)
    Private _documentGuid As New Guid(ConfigKeys.DocumentId)
    Private _expressionGuid As New Guid(ConfigKeys.ExpressionId)
    Private _threadGuid As New Guid(ConfigKeys.ThreadId)
    Private _stackGuid As New Guid(ConfigKeys.StackId)
    Private _cppLanguageGuid As New Guid(ConfigKeys.CppLanguageId)
#End Region

End Module
