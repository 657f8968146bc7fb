''' <summary>
''' The program's window: runs a Server on the default port and lists every status line it is told.
''' </summary>
Public Class MainForm
    Inherits Form
    Implements IObserver

#Region "Private Data Members"
    Private m_server As Server
    Private m_statusList As New ListBox()
#End Region

#Region "Constructors and Destructors"
    Public Sub New()
        Me.Text = "SMTPTest"
        m_statusList.Dock = DockStyle.Fill
        Me.Controls.Add( m_statusList )
    End Sub
#End Region

#Region "Protected Methods"
    Protected Overrides Sub OnLoad( ByVal e As EventArgs )
        MyBase.OnLoad( e )
        m_server = New Server()
        m_server.RegisterObserver( Me )
    End Sub

    Protected Overrides Sub OnFormClosed( ByVal e As FormClosedEventArgs )
        m_server.Dispose()
        MyBase.OnFormClosed( e )
    End Sub
#End Region

#Region "IObserver Interface"
    ''' <summary>
    ''' Queues the line for the UI thread, so a background thread never waits on the window.
    ''' </summary>
    Public Sub Notify( ByVal statusMessage As String ) Implements IObserver.Notify
        Me.BeginInvoke( New MethodInvoker( Sub() m_statusList.Items.Add( statusMessage ) ) )
    End Sub
#End Region

End Class
