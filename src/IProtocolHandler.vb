''' <summary>
''' Turns one parsed command into the reply result to send back.
''' </summary>
Public Interface IProtocolHandler
	Function ExecuteCommand(ByVal command As String) As ExecuteCommandResult
End Interface
