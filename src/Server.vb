' Runs a TCP server on a configurable port (25 by default) with two background threads: one
' accepts clients and one regularly drops connections that are no longer alive. Each accepted
' connection is subscribed to for command and idle-timeout events and stored in a synchronized
' list. That list's SyncRoot serializes accepting, reclaiming, broadcasting, cleanup and counting.
' Connects, disconnects and each received command go as text to every registered observer. The
' constructor starts both threads, and Dispose stops the listen loop first, then the reclaimer,
' then clears observers and closes the remaining connections.
Imports System.Net
Imports System.Threading

Public Class Server
    Implements IDisposable, IObservable

#Region "Private Data Members"
    ''' <summary>
    ''' Milliseconds the reclaim thread sleeps between sweeps, so a dead connection is noticed
    ''' within about half a second.
    ''' </summary>
    Private Const RECLAIM_TIME As Integer = 500
    Private Const LOCAL_PORT As Integer = 25
    Private m_localPort As Integer
    Private m_observers As ArrayList = New ArrayList()
    ''' <summary>
    ''' The Synchronized wrapper guards only single calls, so multi-step work such as iterating, or
    ''' adding and then notifying, still locks SyncRoot explicitly.
    ''' </summary>
    Private m_connections As ArrayList = ArrayList.Synchronized( New ArrayList() )
    ''' <summary>
    ''' Polled by the listen loop; Dispose clears it so the thread leaves after its current pass.
    ''' </summary>
    Private m_listenContinue As Boolean = True
    Private m_listener As CustomTcpListener
    Private m_listenerThread As Thread
    Private m_reclaimContinue As Boolean = True
    Private m_reclaimThread As Thread
    Private m_disposed As Boolean = False
#End Region

#Region "Constructors and Destructors"
    Public Sub New()
        Me.New( LOCAL_PORT )
    End Sub

    ''' <summary>
    ''' Both threads are running by the time the constructor returns.
    ''' </summary>
    Public Sub New( ByVal localPort As Integer )
        m_localPort = localPort
        StartServer()
    End Sub

    ''' <summary>
    ''' A second call returns at once because of m_disposed; with disposing False the method only
    ''' marks the object disposed.
    ''' </summary>
    Protected Sub Dispose( ByVal disposing As Boolean )
        If m_disposed Then
            Return
        End If

        If disposing Then
            ' When idle the listen loop checks this flag at least every 100 ms, so the Join below
            ' waits roughly that long plus any accept in progress.
            m_listenContinue = False
            If (Not (m_listenerThread) Is Nothing AndAlso m_listenerThread.IsAlive) Then
                m_listenerThread.Join()
            End If
            ' Stopped after the Join, as the listen thread creates the listener.
            m_listener.Stop()

            ' The reclaim thread may be in its 500 ms sleep, so this Join can block for about that
            ' long.
            m_reclaimContinue = False
            If (Not (m_reclaimThread) Is Nothing AndAlso m_reclaimThread.IsAlive) Then
                m_reclaimThread.Join()
            End If

            SyncLock m_observers
                m_observers.Clear()
            End SyncLock
            Dim conn As Connection
            SyncLock m_connections.SyncRoot
                For Each conn In m_connections
                    conn.Close()
                Next
            End SyncLock

            GC.SuppressFinalize( Me )
        End If

        m_disposed = True
    End Sub
#End Region

#Region "Private Methods"
    Private Sub StartServer()
        ' Both threads are background threads, so they do not keep the process alive on their own.
        m_listenerThread = New Thread( New ThreadStart( AddressOf Listen ) )
        m_listenerThread.Name = "Network server listen thread"
        m_listenerThread.IsBackground = True
        m_listenerThread.Start()
        m_reclaimThread = New Thread( New ThreadStart( AddressOf Reclaim ) )
        m_reclaimThread.Name = "Network client reclaim thread"
        m_reclaimThread.IsBackground = True
        m_reclaimThread.Start()
    End Sub

    Private Sub Listen()
        ' IPAddress.Any binds the port on every local interface.
        m_listener = New CustomTcpListener( IPAddress.Any, m_localPort )
        m_listener.Start()

        Do While m_listenContinue
            ' Polling Pending instead of blocking on an accept lets the loop see m_listenContinue
            ' go False.
            If m_listener.Pending() Then
                ' The lock is held across accept, handler registration, Add and the connect
                ' report, so no other thread sees a half-registered connection.
                SyncLock m_connections.SyncRoot
                    Dim client As CustomTcpClient
                    client = m_listener.AcceptCustomTcpClient
                    Dim conn As New Connection( client )
                    AddHandler conn.CommandReceived, AddressOf Connection_CommandReceived
                    AddHandler conn.IdleTimeout, AddressOf Connection_IdleTimeout
                    m_connections.Add( conn )
                    ' A client that has already hung up or reset may leave no address to report.
                    Try
                        NotifyObservers( String.Format( "Client Connect:{0}", conn.RemoteEndPoint.Address.ToString ) )
                    Catch ex As ObjectDisposedException
                        NotifyObservers( "Client Connect" )
                    End Try
                End SyncLock
            Else
                Thread.Sleep( 100 )
            End If
        Loop
    End Sub

    Private Sub Reclaim()
        Do While m_reclaimContinue
            SyncLock m_connections.SyncRoot
                Dim conn As Connection
                Dim c As Integer

                If m_connections.Count > 0 Then

                    ' Walk backward through our client list, starting with our most recent 
                    ' connection, and working back to our first
                    For c = m_connections.Count - 1 To 0 Step -1
                        conn = CType( m_connections(c), Connection )

                        ' Test the connection to see if it still listening.  If it is not, then
                        ' handle the cleanup
                        If (Not (conn) Is Nothing) AndAlso (Not conn.ConnectionAlive) Then
                            ' CleanupConnection takes the same SyncRoot again; Monitor locks are
                            ' reentrant on one thread, so this nests instead of deadlocking.
                            Me.CleanupConnection( conn )
                        End If
                    Next
                End If
            End SyncLock

            ' Sleeping outside the lock lets other threads take the list between sweeps.
            Thread.Sleep( RECLAIM_TIME )
        Loop
    End Sub

    ''' <summary>
    ''' Detaches the server's handlers, removes the connection from the list and reports the
    ''' disconnect; it does not close the connection itself.
    ''' </summary>
    Private Sub CleanupConnection( ByVal c As Connection )
        SyncLock m_connections.SyncRoot
            RemoveHandler c.CommandReceived, AddressOf Connection_CommandReceived
            RemoveHandler c.IdleTimeout, AddressOf Connection_IdleTimeout
            m_connections.Remove( c )
            Try
                NotifyObservers( String.Format( "Client Disconnect: {0}", c.RemoteEndPoint.Address.ToString ) )
            Catch ex As ObjectDisposedException
                NotifyObservers( "Client Disconnect" )
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Observers run synchronously on the caller's thread while m_observers is locked, often with
    ''' m_connections also held, so locks are taken connections-first, then observers.
    ''' </summary>
    Private Sub NotifyObservers( ByVal message As String )
        Dim observer As IObserver
        SyncLock m_observers
            For Each observer In m_observers
                observer.Notify( message )
            Next
        End SyncLock
    End Sub

    Private Sub Connection_CommandReceived( ByVal sender As Object, ByVal e As CommandReceivedEventArgs )
        ' The listen thread holds this lock until it has reported the connect, so a quick client's
        ' first command is never reported before it.
        SyncLock m_connections.SyncRoot
            NotifyObservers( e.Command )
        End SyncLock
    End Sub

    Private Sub Connection_IdleTimeout( ByVal sender As Object, ByVal e As EventArgs )
        ' The cast needs the sender to be a Connection.
        Dim connection As Connection = CType( sender, Connection )
        connection.Close()
        Me.CleanupConnection( connection )
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Sends the same text to each current connection in list order, oldest first, under the list
    ''' lock so none is added or reclaimed mid-broadcast.
    ''' </summary>
    Public Sub Broadcast( ByVal message As String )
        SyncLock m_connections.SyncRoot
            Dim conn As Connection
            For Each conn In m_connections
                conn.Send( message )
            Next
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose( True )
    End Sub
#End Region

#Region "IObservable Interface"
    Public Sub RegisterObserver( ByVal observer As IObserver ) Implements IObservable.RegisterObserver
        ' Creates the list again if it is Nothing, so registering still works.
        If m_observers Is Nothing Then
            m_observers = New ArrayList()
        End If
        SyncLock m_observers
            m_observers.Add( observer )
        End SyncLock
    End Sub

    Public Sub UnregisterObserver( ByVal observer As IObserver ) Implements IObservable.UnregisterObserver
        If m_observers Is Nothing Then
            Return
        End If

        ' Contains is checked first, and the call does nothing for an observer that was never
        ' registered.
        SyncLock m_observers
            If m_observers.Contains( observer ) Then
                m_observers.Remove( observer )
            End If
        End SyncLock
    End Sub
#End Region

#Region "Public Properties"
    Public ReadOnly Property ConnectionCount() As Integer
        Get
            ' The count can change as soon as the lock is released.
            SyncLock m_connections.SyncRoot
                Return m_connections.Count
            End SyncLock
        End Get
    End Property
#End Region

End Class
