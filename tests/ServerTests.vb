''' <summary>
''' Each test runs its own Server on a free port and talks to it over TCP, as a mail client would.
''' </summary>
Public Class ServerTests
    ''' <summary>
    ''' The greeting, HELO and QUIT replies carry the machine name, so expected replies are built
    ''' from it.
    ''' </summary>
    Private ReadOnly m_host As String = Environment.MachineName
    ''' <summary>
    ''' Each test instance probes its own port, and the Server binds it later, after FreePort has
    ''' released it.
    ''' </summary>
    Private ReadOnly m_port As Integer = FreePort()

    ''' <summary>
    ''' Consuming the greeting first means each later Expect starts at the reply to the command just
    ''' sent.
    ''' </summary>
    Private Function Greeted() As TcpClient
        Dim client As TcpClient = Connect( m_port )
        Expect( client, "220 " & m_host & " Simple Mail Transfer Test Service Ready" & vbCrLf )
        Return client
    End Function

    <Fact>
    Public Sub SessionGetsTheFixedRepliesAndQuitClosesIt()
        Using server As New Server( m_port ), client As TcpClient = Greeted()
            ' Lowercase helo and rcpt get the same replies as upper case, so commands are matched
            ' regardless of case.
            Talk( client, "helo x", "250 " & m_host )
            Talk( client, "MAIL FROM:<a@b>", "250 OK" )
            Talk( client, "rcpt TO:<c@d>", "250 OK" )
            Talk( client, "DATA", "354 Start mail input; end with <CRLF>.<CRLF>" )
            ' Between DATA and the lone dot, lines such as QUIT and .dot are message text, not
            ' commands; only the final dot is answered, with 250 OK.
            Talk( client, "Subject: hi" & vbCrLf & ".dot" & vbCrLf & "QUIT" & vbCrLf & ".", "250 OK" )
            Talk( client, "BOGUS", "500 Syntax error, command unrecognized" )
            Talk( client, "hi", "500 Syntax error, command unrecognized" )
            ' QUIT is answered before the server closes the socket, which ExpectClosed then sees
            ' as end of stream.
            Talk( client, "QUIT", "221 " & m_host & " Service closing transmission channel" )
            ExpectClosed( client )
        End Using
    End Sub

    <Fact>
    Public Sub LinesAreAssembledAcrossChunks()
        Using server As New Server( m_port ), client As TcpClient = Greeted()
            ' The pauses make each chunk arrive on its own: NO plus OP gives NOOP, a bare CR ends
            ' HELO y, and RS plus ET gives RSET, so three replies come back in order.
            Send( client, "NO" )
            Thread.Sleep( 300 )
            Send( client, "OP" & vbCrLf & "HELO y" & vbCr & "RS" )
            Thread.Sleep( 300 )
            Send( client, "ET" & vbCrLf )
            Expect( client, "250 OK" & vbCrLf & "250 " & m_host & vbCrLf & "250 OK" & vbCrLf )
        End Using
    End Sub

    <Fact>
    Public Sub ObserversAreToldEveryLineOncePerRegistration()
        Dim seen As New Recorder()
        Dim dropped As New Recorder()
        Using server As New Server( m_port )
            server.RegisterObserver( seen )
            server.RegisterObserver( seen )
            server.RegisterObserver( dropped )
            server.UnregisterObserver( dropped )
            Using client As TcpClient = Greeted()
                Talk( client, "HELO x", "250 " & m_host )
                Talk( client, "DATA", "354 Start mail input; end with <CRLF>.<CRLF>" )
                Talk( client, "body" & vbCrLf & ".", "250 OK" )
                Talk( client, "QUIT", "221 " & m_host & " Service closing transmission channel" )
            End Using
            ' Seven lines, each told twice to the doubly registered observer, make 14; waiting
            ' here, before the server is disposed, lets Client Disconnect arrive.
            WaitUntil( Function() seen.Lines.Count >= 14 )
        End Using
        Dim told As New List(Of String)
        For Each line As String In { "Client Connect:127.0.0.1", "HELO x", "DATA", "body", ".", "QUIT", "Client Disconnect" }
            told.Add( line )
            told.Add( line )
        Next
        Assert.Equal( told, seen.Lines )
        Assert.Empty( dropped.Lines )
    End Sub

    <Fact>
    Public Sub RegisteringWhileLinesAreToldLosesNoLine()
        Dim seen As New Recorder()
        Dim other As New Recorder()
        Using server As New Server( m_port )
            server.RegisterObserver( seen )
            Using client As TcpClient = Greeted()
                ' 2000 lines of 6 bytes make 12000 bytes, more than one 4096-byte read in
                ' Connection, so lines also split across reads.
                Send( client, String.Concat( Enumerable.Repeat( "NOOP" & vbCrLf, 2000 ) ) )
                Dim deadline As DateTime = DateTime.Now.AddSeconds( 10 )
                Do While seen.Lines.Count < 2001 AndAlso DateTime.Now < deadline
                    server.RegisterObserver( other )
                    server.UnregisterObserver( other )
                Loop
                ' 2001 is the connect line plus 2000 NOOPs; an exact count catches lines lost or
                ' doubled while the observer list changed.
                Assert.Equal( 2001, seen.Lines.Count )
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HungUpClientIsClosedAndRemoved()
        Dim seen As New Recorder()
        Using server As New Server( m_port ), client As TcpClient = Greeted()
            ' The observer is registered after connecting, so only the disconnect line is awaited.
            server.RegisterObserver( seen )
            WaitUntil( Function() server.ConnectionCount = 1 )
            ' Half-closing makes the server's Receive return 0, which ends the read loop and
            ' closes the connection.
            client.Client.Shutdown( SocketShutdown.Send )
            ExpectClosed( client )
            WaitUntil( Function() server.ConnectionCount = 0 )
            WaitUntil( Function() seen.Lines.Contains( "Client Disconnect" ) )
        End Using
    End Sub

    <Fact>
    Public Sub IdleClientIsClosedAfterTheIdleLimit()
        Using server As New Server( m_port ), client As TcpClient = Greeted()
            WaitUntil( Function() server.ConnectionCount = 1 )
            ' Connection polls with its 60000 ms limit as 60,000,000 microseconds, so the client
            ' must still be there at 55 s and gone by 70 s.
            Thread.Sleep( 55000 )
            Assert.Equal( 1, server.ConnectionCount )
            WaitUntil( Function() server.ConnectionCount = 0, 15 )
            ExpectClosed( client )
        End Using
    End Sub

    <Fact>
    Public Sub BroadcastReachesEveryClient()
        Using server As New Server( m_port ), first As TcpClient = Greeted(), second As TcpClient = Greeted()
            ' Both connections must be counted before the broadcast, or one could miss it.
            WaitUntil( Function() server.ConnectionCount = 2 )
            server.Broadcast( "hello all" & vbCrLf )
            Expect( first, "hello all" & vbCrLf )
            Expect( second, "hello all" & vbCrLf )
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionCountFollowsClients()
        Using server As New Server( m_port )
            Assert.Equal( 0, server.ConnectionCount )
            Using first As TcpClient = Greeted(), second As TcpClient = Greeted()
                WaitUntil( Function() server.ConnectionCount = 2 )
                Talk( first, "QUIT", "221 " & m_host & " Service closing transmission channel" )
                WaitUntil( Function() server.ConnectionCount = 1 )
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DisposeClosesClientsAndStopsAccepting()
        Dim server As New Server( m_port )
        Using client As TcpClient = Greeted()
            server.Dispose()
            ExpectClosed( client )
        End Using
        ' A refused connect shows that the listener was stopped, not only that the clients were
        ' closed.
        Assert.Throws(Of SocketException)( Function() New TcpClient( "127.0.0.1", m_port ) )
    End Sub
End Class
