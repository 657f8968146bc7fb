''' <summary>
''' Parsers take raw text, raise CommandReceived for each complete command, and supply a greeting
''' for new connections.
''' </summary>
Public Delegate Sub CommandReceivedEventHandler(ByVal sender As Object, ByVal e As CommandReceivedEventArgs)

Public Interface IProtocol
    Sub Receive(ByVal data As String)
    Event CommandReceived As CommandReceivedEventHandler
	Function GetOnConnectResponse() As String
End Interface
