' Set variant of the transition sequence: Add ignores a transition already present by equality.
Namespace PNML.Collections
Public Class PNMLTransitions
    Inherits PNMLTransitionSequence

    Public Overrides Sub Add(ByVal value As PNMLTransition)
        If Not Contains(value) Then
            MyBase.Add(value)
        End If
    End Sub
End Class
End Namespace
