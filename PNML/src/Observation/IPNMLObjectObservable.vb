' Objects take PNMLObjectObserver delegates through Attach and give them up through Detach.
Namespace PNML.Observation
Public Interface IPNMLObjectObservable
    Sub Attach(ByVal obs As PNMLObjectObserver)
    Sub Detach(ByVal obs As PNMLObjectObserver)
End Interface
End Namespace
