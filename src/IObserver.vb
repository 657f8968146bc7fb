''' <summary>
''' Receives each status message text from an observable it is registered with.
''' </summary>
Public Interface IObserver
	Sub Notify(ByVal statusMessage As String)
End Interface
