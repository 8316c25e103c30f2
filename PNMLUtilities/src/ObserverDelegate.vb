''' <summary>
''' Callback signature with no arguments, registered through the AddObserver methods.
''' </summary>
Public Delegate Sub ObserverDelegate()
