' Updater returns a PNMLObjectObserver, the delegate type Attach and Detach accept.
Namespace PNML.Observation
Public Interface IPNMLObjectObserverProvider
    Function Updater() As PNMLObjectObserver
End Interface
End Namespace
