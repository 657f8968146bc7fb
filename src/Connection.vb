''' <summary>
''' One client's session: sends the protocol's greeting, then reads on its own background thread,
''' hands each command line to the protocol handler and sends back its reply.
''' </summary>
Public Class Connection

#Region "Private Data Members"
    ''' <summary>
    ''' Milliseconds with nothing received before IdleTimeout is raised.
    ''' </summary>
    Private Const IDLE_TIMEOUT As Integer = 60000
    Private m_socket As Socket
    Private m_remoteEndPoint As IPEndPoint
    Private m_protocol As IProtocol = New SmtpProtocol()
    Private m_handler As IProtocolHandler = New SmtpProtocolHandler()
    Private m_alive As Boolean = True
#End Region

#Region "Events"
    Public Event CommandReceived As CommandReceivedEventHandler
    Public Event IdleTimeout As IdleTimeoutEventHandler
#End Region

#Region "Constructors and Destructors"
    Public Sub New( ByVal client As CustomTcpClient )
        m_socket = client.Socket
        ' Taken at once: under Mono the address goes with the peer, and a reset peer has none.
        Try
            m_remoteEndPoint = CType( m_socket.RemoteEndPoint, IPEndPoint )
        Catch ex As SocketException
        End Try
        AddHandler m_protocol.CommandReceived, AddressOf Protocol_CommandReceived
        Send( m_protocol.GetOnConnectResponse() )
        Dim readThread As New Thread( New ThreadStart( AddressOf Read ) )
        readThread.Name = "Network client read thread"
        readThread.IsBackground = True
        readThread.Start()
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Runs until the peer hangs up or the socket is closed; events are raised on this thread,
    ''' holding no lock.
    ''' </summary>
    Private Sub Read()
        Dim buffer(4095) As Byte
        Dim count As Integer
        ' Server hooks CommandReceived just after New returns; nothing is read until it has, so no
        ' command goes unreported.
        Do While CommandReceivedEvent Is Nothing AndAlso m_alive
            Thread.Sleep( 10 )
        Loop
        Try
            Do
                If m_socket.Poll( IDLE_TIMEOUT * 1000, SelectMode.SelectRead ) Then
                    count = m_socket.Receive( buffer )
                    If count = 0 Then
                        Exit Do
                    End If
                    m_protocol.Receive( Encoding.ASCII.GetString( buffer, 0, count ) )
                Else
                    RaiseEvent IdleTimeout( Me, EventArgs.Empty )
                End If
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
        Me.Close()
    End Sub

    Private Sub Protocol_CommandReceived( ByVal sender As Object, ByVal e As CommandReceivedEventArgs )
        RaiseEvent CommandReceived( Me, e )
        Dim result As ExecuteCommandResult = m_handler.ExecuteCommand( e.Command )
        If result.Response.Length > 0 Then
            Me.Send( result.Response )
        End If
        If result.CloseConnection Then
            Me.Close()
        End If
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Sends ASCII text; on a closed or broken connection nothing is sent.
    ''' </summary>
    Public Sub Send( ByVal text As String )
        Try
            m_socket.Send( Encoding.ASCII.GetBytes( text ) )
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' Shutdown wakes the read thread's Poll, which Close alone leaves waiting under Mono.
    ''' </summary>
    Public Sub Close()
        Try
            m_socket.Shutdown( SocketShutdown.Both )
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
        m_socket.Close()
        ' Cleared last, so a connection seen dead has a disposed socket.
        m_alive = False
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Throws ObjectDisposedException once the connection is closed, or when the peer left no
    ''' address.
    ''' </summary>
    Public ReadOnly Property RemoteEndPoint() As IPEndPoint
        Get
            If Not m_alive OrElse m_remoteEndPoint Is Nothing Then
                Throw New ObjectDisposedException( Me.GetType().FullName )
            End If
            Return m_remoteEndPoint
        End Get
    End Property

    ''' <summary>
    ''' False once the peer has hung up or the connection is closed.
    ''' </summary>
    Public ReadOnly Property ConnectionAlive() As Boolean
        Get
            Return m_alive
        End Get
    End Property
#End Region

End Class
