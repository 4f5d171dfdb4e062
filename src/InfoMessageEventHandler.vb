''' <summary>
''' Signature for handlers that receive progress text wrapped in an InfoMessageEventArgs.
''' </summary>
Public Delegate Sub InfoMessageEventHandler(ByVal sender As Object, ByVal e As InfoMessageEventArgs)
