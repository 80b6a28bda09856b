''' <summary>
''' An Exception wraper for VsComponent exceptions
''' </summary>
Public Class ComponentException
    Inherits Exception
    Private _hr As Integer

    ''' <summary>
    ''' Only the HRESULT is stored. The message and the base Exception.HResult are not set here.
    ''' </summary>
    Public Sub New(ByVal hr As Integer)
        Me._hr = hr
    End Sub

    Public ReadOnly Property HResult() As Integer
        Get
            Return Me._hr
        End Get
    End Property
End Class
