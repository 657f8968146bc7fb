''' <summary>
''' The reply to one command; an empty reply sends nothing, and CloseConnection asks for the
''' connection to be closed after the reply.
''' </summary>
Public Class ExecuteCommandResult
    Private m_response As String
    Private m_closeConnection As Boolean

    Public Sub New( ByVal response As String )
        Me.New( response, False )
    End Sub

    Public Sub New( ByVal response As String, ByVal closeConnection As Boolean )
        m_response = response
        m_closeConnection = closeConnection
    End Sub

    Public ReadOnly Property Response() As String
        Get
            Return m_response
        End Get
    End Property

    Public ReadOnly Property CloseConnection() As Boolean
        Get
            Return m_closeConnection
        End Get
    End Property
End Class
