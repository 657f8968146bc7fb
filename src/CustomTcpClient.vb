''' <summary>
''' One accepted client; it hands its socket to the Connection that serves it.
''' </summary>
Public Class CustomTcpClient
    Private m_socket As Socket

    Public Sub New( ByVal socket As Socket )
        m_socket = socket
    End Sub

    Public ReadOnly Property Socket() As Socket
        Get
            Return m_socket
        End Get
    End Property
End Class
