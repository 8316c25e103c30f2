' Adds last-in-first-out removal to the arc sequence: Pop removes and returns the last added arc,
' or Nothing when the sequence is empty.
Namespace PNML.Collections
Public Class PNMLTransPlaceArcStack
    Inherits PNMLTransPlaceArcSequence
    Implements IPNMLTransPlaceArcStack


    Public Function Pop() As PNMLTransPlaceArc Implements IPNMLTransPlaceArcStack.Pop
        If IsEmpty() Then
            Return Nothing
        End If
        Dim index As Integer = list.Count - 1
        Dim r As PNMLTransPlaceArc = CType(list(index), PNMLTransPlaceArc)
        RemoveAt(index)
        Return r
    End Function
End Class
End Namespace
