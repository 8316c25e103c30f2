' Gives the transition sequence stack removal: Pop takes off and returns the last transition, or
' Nothing when the stack is empty.
Namespace PNML.Collections
Public Class PNMLTransitionStack
    Inherits PNMLTransitionSequence
    Implements IPNMLTransitionStack


    Public Function Pop() As PNMLTransition Implements IPNMLTransitionStack.Pop
        If IsEmpty() Then
            Return Nothing
        End If
        Dim index As Integer = list.Count - 1
        Dim r As PNMLTransition = CType(list(index), PNMLTransition)
        RemoveAt(index)
        Return r
    End Function
End Class
End Namespace
