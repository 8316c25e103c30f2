Namespace PNML.Collections
''' <summary>
''' Stack with a position: Pop leaves arcs in the list, so Unpop can move back up to them.
''' </summary>
Public Class PNMLTransPlaceArcUpStack
    Inherits PNMLTransPlaceArcSequence
    Implements IPNMLTransPlaceArcUpStack


    Dim current As Integer = 0

    Public Overrides Sub Add(ByVal value As PNMLTransPlaceArc)
        ' On détruit les éléments les plus hauts
        For i As Integer = list.Count - 1 To current + 1 Step -1
            RemoveAt(i)
        Next

        current += 1
        MyBase.Add(value)
    End Sub

    Public Function Pop() As PNMLTransPlaceArc Implements IPNMLTransPlaceArcStack.Pop
        If IsEmpty() Then
            Return Nothing
        End If
        ' Pop only moves the position down and removes nothing.
        current -= 1

        Return CType(list(current), PNMLTransPlaceArc)
    End Function

    Public Function Unpop() As PNMLTransPlaceArc Implements IPNMLTransPlaceArcUpStack.Unpop
        If IsEmpty() Then
            Return Nothing
        End If
        current += 1

        Return CType(list(current), PNMLTransPlaceArc)
    End Function

End Class
End Namespace
