''' <summary>
''' Lets observers subscribe to, and unsubscribe from, the status messages sent by the implementer.
''' </summary>
Public Interface IObservable
	Sub RegisterObserver(ByVal observer As IObserver)
	Sub UnregisterObserver(ByVal observer As IObserver)
End Interface
