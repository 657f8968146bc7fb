''' <summary>
''' Handler signature with a sender and plain EventArgs, the same shape as the server's idle-timeout
''' handler.
''' </summary>
Public Delegate Sub IdleTimeoutEventHandler(ByVal sender As Object, ByVal e As EventArgs)
