''' <summary>
''' A definable Double that accepts change callbacks and can clone itself.
''' </summary>
Public Interface IDoubleObservable
    Inherits IDoubleDefinable
    Sub AddObserver(ByVal obs As ObserverDelegate)
    Function Clone() As IDoubleObservable
End Interface
