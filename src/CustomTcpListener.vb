''' <summary>
''' A TcpListener whose accepted clients come as CustomTcpClient.
''' </summary>
Public Class CustomTcpListener
    Inherits TcpListener

    Public Sub New( ByVal localAddress As IPAddress, ByVal port As Integer )
        MyBase.New( localAddress, port )
    End Sub

    Public Function AcceptCustomTcpClient() As CustomTcpClient
        Return New CustomTcpClient( Me.AcceptSocket() )
    End Function
End Class
