' Observer callback type: any Sub taking one PNMLObject fits this delegate.
Namespace PNML.Observation
Public Delegate Sub PNMLObjectObserver(ByVal obj As PNMLObject)
End Namespace
