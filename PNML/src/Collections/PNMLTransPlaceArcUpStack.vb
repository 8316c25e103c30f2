' Keeps an undo-style history of arcs with a cursor. Pop and Unpop move the cursor without
' deleting anything, and Add drops every entry above the cursor before appending.
Namespace PNML.Collections
Public Class PNMLTransPlaceArcUpStack
    Inherits PNMLTransPlaceArcSequence
    Implements IPNMLTransPlaceArcUpStack


    ''' <summary>
    ''' Counts the entries below the cursor. Clear leaves it unchanged, and the next Add sets it
    ''' again.
    ''' </summary>
    Dim current As Integer = 0

    ''' <summary>
    ''' Example: after adding a, b and c (cursor 3) and one Pop (cursor 2), adding d removes c and
    ''' leaves a, b, d with cursor 3. The cursor is set to Count even when the base Add rejects the
    ''' value.
    ''' </summary>
    Public Overrides Sub Add(ByVal value As PNMLTransPlaceArc)
        ' On détruit les éléments les plus hauts
        For i As Integer = list.Count - 1 To current Step -1
            RemoveAt(i)
        Next

        MyBase.Add(value)
        current = list.Count
    End Sub

    Public Function Pop() As PNMLTransPlaceArc Implements IPNMLTransPlaceArcStack.Pop
        If IsEmpty() OrElse current <= 0 Then
            Return Nothing
        End If
        current -= 1

        Return CType(list(current), PNMLTransPlaceArc)
    End Function

    Public Function Unpop() As PNMLTransPlaceArc Implements IPNMLTransPlaceArcUpStack.Unpop
        If IsEmpty() OrElse current >= list.Count Then
            Return Nothing
        End If
        current += 1

        Return CType(list(current - 1), PNMLTransPlaceArc)
    End Function

    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLTransPlaceArc)
        Dim i As Integer = list.IndexOf(value)
        If i >= 0 AndAlso i < current Then current -= 1
        MyBase.Remove(value)
    End Sub

End Class
End Namespace
