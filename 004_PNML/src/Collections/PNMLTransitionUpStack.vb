Namespace PNML.Collections
''' <summary>
''' Stack with a position: Pop leaves transitions in the list, so Unpop can move back up to them.
''' </summary>
Public Class PNMLTransitionUpStack
    Inherits PNMLTransitionSequence
    Implements IPNMLTransitionUpStack


    Dim current As Integer = 0

    Public Overrides Sub Add(ByVal value As PNMLTransition)
        ' On détruit les éléments les plus hauts
        For i As Integer = list.Count - 1 To current + 1 Step -1
            RemoveAt(i)
        Next

        current += 1
        MyBase.Add(value)
    End Sub

    Public Function Pop() As PNMLTransition Implements IPNMLTransitionStack.Pop
        If IsEmpty() Then
            Return Nothing
        End If
        ' Pop only moves the position down and removes nothing.
        current -= 1

        Return CType(list(current), PNMLTransition)
    End Function

    Public Function Unpop() As PNMLTransition Implements IPNMLTransitionUpStack.Unpop
        If IsEmpty() Then
            Return Nothing
        End If
        current += 1

        Return CType(list(current), PNMLTransition)
    End Function

End Class
End Namespace
