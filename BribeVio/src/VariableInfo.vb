''' <summary>
''' Plain data record for one variable: names, type, value text, attribute bits, read-only flag, a
''' separate child count, and nested child records.
''' </summary>
Friend Class VariableInfo
    Friend Property FullName() As String
    Friend Property Name() As String
    Friend Property Type() As String
    Friend Property Value() As String
    Friend Property Attributes() As UInt64
    Friend Property IsReadOnly() As Boolean
    Friend Property ChildCount() As Integer
    Friend Child As New List(Of VariableInfo)
    Public Sub New()
    End Sub
End Class
