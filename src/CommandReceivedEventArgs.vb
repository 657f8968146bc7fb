''' <summary>
''' Carries one complete command line, without its carriage return.
''' </summary>
Public Class CommandReceivedEventArgs
    Inherits EventArgs

    Private m_command As String

    Public Sub New( ByVal command As String )
        m_command = command
    End Sub

    Public ReadOnly Property Command() As String
        Get
            Return m_command
        End Get
    End Property
End Class
