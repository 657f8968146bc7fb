''' <summary>
''' Talks to a Server as a plain TCP client on 127.0.0.1, and records what an observer is told.
''' </summary>
Friend Module Wire
    ''' <summary>
    ''' Binding port 0 lets the system pick a free port, which is read back and released at once.
    ''' </summary>
    Friend Function FreePort() As Integer
        Dim listener As New TcpListener( IPAddress.Loopback, 0 )
        listener.Start()
        FreePort = CType( listener.LocalEndpoint, IPEndPoint ).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' The server binds on its own thread, so the first tries may be refused.
    ''' </summary>
    Friend Function Connect( ByVal port As Integer ) As TcpClient
        ' Fifty tries 100 ms apart give the server about 5 s, and the last attempt lets its
        ' SocketException reach the caller.
        For attempt As Integer = 1 To 50
            Try
                Dim client As New TcpClient( "127.0.0.1", port )
                ' NoDelay sends each small write at once, and the timeout makes a reply that never
                ' comes fail after 5 s instead of hanging.
                client.NoDelay = True
                client.ReceiveTimeout = 5000
                Return client
            Catch ex As SocketException
                Thread.Sleep( 100 )
            End Try
        Next
        Return New TcpClient( "127.0.0.1", port )
    End Function

    Friend Sub Send( ByVal client As TcpClient, ByVal text As String )
        Dim data As Byte() = Encoding.ASCII.GetBytes( text )
        client.GetStream().Write( data, 0, data.Length )
    End Sub

    ''' <summary>
    ''' Reads exactly as many bytes as the expected text holds.
    ''' </summary>
    Friend Sub Expect( ByVal client As TcpClient, ByVal text As String )
        ' ASCII gives one byte per character, so text.Length is the byte count to read.
        Dim data(text.Length - 1) As Byte
        Dim received As Integer = 0
        Do While received < data.Length
            Dim count As Integer = client.GetStream().Read( data, received, data.Length - received )
            ' If the server closes early, only the bytes received are compared, so the failure
            ' shows what did arrive.
            If count = 0 Then
                Exit Do
            End If
            received += count
        Loop
        Assert.Equal( text, Encoding.ASCII.GetString( data, 0, received ) )
    End Sub

    Friend Sub Talk( ByVal client As TcpClient, ByVal command As String, ByVal reply As String )
        Send( client, command & vbCrLf )
        Expect( client, reply & vbCrLf )
    End Sub

    Friend Sub ExpectClosed( ByVal client As TcpClient )
        ' A read of 0 bytes means the server closed, while an open but silent connection hits the
        ' 5 s timeout instead.
        Assert.Equal( 0, client.GetStream().Read( New Byte(0) {}, 0, 1 ) )
    End Sub

    Friend Sub WaitUntil( ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 5 )
        Dim deadline As DateTime = DateTime.Now.AddSeconds( seconds )
        Do Until condition() OrElse DateTime.Now > deadline
            Thread.Sleep( 50 )
        Loop
        Assert.True( condition() )
    End Sub
End Module

Friend Class Recorder
    Implements IObserver

    Public ReadOnly Lines As New List(Of String)

    Public Sub Notify( ByVal statusMessage As String ) Implements IObserver.Notify
        ' Notify can run on several connection threads at once, so adds are serialized on the
        ' list.
        SyncLock Lines
            Lines.Add( statusMessage )
        End SyncLock
    End Sub
End Class
