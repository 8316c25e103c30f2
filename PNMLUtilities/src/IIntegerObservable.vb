''' <summary>
''' A definable Integer that accepts change callbacks and can clone itself.
''' </summary>
Public Interface IIntegerObservable
    Inherits IIntegerDefinable
    Sub AddObserver(ByVal obs As ObserverDelegate)
    Function Clone() As IIntegerObservable
End Interface
