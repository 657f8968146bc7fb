''' <summary>
''' Checks that showing MainForm serves port 25 and lists a connecting client, and that closing the
''' form frees the port.
''' </summary>
Public Class MainFormTests
    <Fact>
    Public Sub WindowListsAClientOnPort25AndFreesThePortWhenClosed()
        Dim form As New MainForm()
        form.Show()
        Dim list As ListBox = CType( form.Controls(0), ListBox )
        Using client As TcpClient = Connect( 25 )
            WaitUntil( Function()
                           ' Notify only queues lines with BeginInvoke, so pumping messages here
                           ' lets them reach the list.
                           Application.DoEvents()
                           Return list.Items.Contains( "Client Connect:127.0.0.1" )
                       End Function )
        End Using
        form.Close()
        Dim listener As New TcpListener( IPAddress.Any, 25 )
        listener.Start()
        listener.Stop()
    End Sub
End Class
