' A history of transitions with a movable cursor. Pop steps back and Unpop steps forward without
' removing entries. Add drops whatever lies above the cursor, then appends.
Namespace PNML.Collections
Public Class PNMLTransitionUpStack
    Inherits PNMLTransitionSequence
    Implements IPNMLTransitionUpStack


    ''' <summary>
    ''' Number of entries below the cursor. Pop returns the entry just below it, and Unpop returns
    ''' the one just above it.
    ''' </summary>
    Dim current As Integer = 0

    ''' <summary>
    ''' Example: with a, b, c and the cursor at 1 after two Pops, Add d removes c and b, leaving a,
    ''' d with the cursor at 2.
    ''' </summary>
    Public Overrides Sub Add(ByVal value As PNMLTransition)
        ' On détruit les éléments les plus hauts
        For i As Integer = list.Count - 1 To current Step -1
            RemoveAt(i)
        Next

        MyBase.Add(value)
        current = list.Count
    End Sub

    Public Function Pop() As PNMLTransition Implements IPNMLTransitionStack.Pop
        If IsEmpty() OrElse current <= 0 Then
            Return Nothing
        End If
        current -= 1

        Return CType(list(current), PNMLTransition)
    End Function

    Public Function Unpop() As PNMLTransition Implements IPNMLTransitionUpStack.Unpop
        If IsEmpty() OrElse current >= list.Count Then
            Return Nothing
        End If
        current += 1

        Return CType(list(current - 1), PNMLTransition)
    End Function

    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLTransition)
        Dim i As Integer = list.IndexOf(value)
        If i >= 0 AndAlso i < current Then current -= 1
        MyBase.Remove(value)
    End Sub

End Class
End Namespace
