''' <summary>
''' Carries the exception and the name of the method that caught it for the LogException event.
''' </summary>
Public Class LorrinixExceptionEventArgs
    Inherits System.EventArgs

    Private m_Exception As Exception
    Private m_MethodName As String

    Public Sub New(ByVal ex As Exception, ByVal methodName As String)
        m_Exception = ex
        m_MethodName = methodName
    End Sub

    Public ReadOnly Property Exception() As Exception
        Get
            Return m_Exception
        End Get
    End Property

    Public ReadOnly Property MethodName() As String
        Get
            Return m_MethodName
        End Get
    End Property

End Class
