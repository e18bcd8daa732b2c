''' <summary>
''' Carries a log text and a severity for a logging event; the one-argument constructor sets the
''' severity to Debug.
''' </summary>
Public Class LorrinixLogEventArgs
    Inherits System.EventArgs

    Private m_Message As String
    Private m_Severity As LogSeverity

    Public Sub New(ByVal log As String)
        Me.m_Message = log
        Me.m_Severity = LogSeverity.Debug
    End Sub

    Public Sub New(ByVal log As String, ByVal logSeverity As LogSeverity)
        m_Message = log
        m_Severity = logSeverity
    End Sub

    Public Property Message() As String
        Get
            Return Me.m_Message
        End Get
        Set(ByVal Value As String)
            Me.m_Message = Value
        End Set
    End Property

    Public Property Severity() As LogSeverity
        Get
            Return m_Severity
        End Get
        Set(ByVal Value As LogSeverity)
            m_Severity = Value
        End Set
    End Property

    ''' <summary>
    ''' Debug through Critical run 0 to 2 in rising order, and LineBreak and DottedLine follow at 3
    ''' and 4, so a numeric test for values above Critical also matches those two.
    ''' </summary>
    Public Enum LogSeverity
        Debug = 0
        Information = 1
        Critical = 2
        LineBreak = 3
        DottedLine = 4
    End Enum

End Class
