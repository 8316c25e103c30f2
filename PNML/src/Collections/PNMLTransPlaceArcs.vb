' Makes the arc sequence a set: Add skips any arc the list already contains by equality.
Imports PNML

Namespace PNML.Collections
Public Class PNMLTransPlaceArcs
    Inherits PNMLTransPlaceArcSequence

    Public Overrides Sub Add(ByVal value As PNMLTransPlaceArc)
        If Not Contains(value) Then
            MyBase.Add(value)
        End If
    End Sub
End Class
End Namespace
