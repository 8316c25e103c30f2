' Weighted set of transitions tuned for weight 1. Transitions of weight 1 sit in a plain list
' without duplicates, and any other positive weight goes into an inner PNMLTransitionWeightedSet.
' SetWeight moves a transition between the two stores. Weight and TotalWeight combine them, and
' enumeration yields the weight-1 list first.
Imports PNML
Imports PNMLUtilities

Namespace PNML.Collections
Public NotInheritable Class PNMLTransitionRarelyWeightedSet
    Implements IPNMLTransitionWeightedSet

#Region " Champs "
    Private _weighted As New PNMLTransitionWeightedSet()
    Private _unweighted As New PNMLTransitions()
#End Region

#Region " Méthodes "


    Public Function GetEnumerator() As IPNMLTransitionEnumerator Implements IPNMLTransitionEnumerable.GetEnumerator
        Return _unweighted.AndThen(_weighted).GetEnumerator()
    End Function

    Public Sub AddWeightedSet(ByVal ws As IPNMLTransitionWeightedSetRO) Implements IPNMLTransitionWeightedSet.AddWeightedSet
        For Each elem As PNMLTransition In ws
            ' Weights are added, so adding 0.5 to a transition already at 0.5 gives 1.0 and moves
            ' it into the list.
            SetWeight(elem, Weight(elem) + ws.Weight(elem))
        Next
    End Sub

    Public Sub Clear() Implements IPNMLTransitionWeightedSet.Clear
        _weighted.Clear()
        _unweighted.Clear()
    End Sub

    ''' <summary>
    ''' Only an exact 1.0 goes to the list, and setting 0 on the inner set removes it there. Any
    ''' other value takes the transition off the list, and the inner set drops weights of zero or
    ''' less.
    ''' </summary>
    Public Sub SetWeight(ByVal elem As PNMLTransition, ByVal w As Double) Implements IPNMLTransitionWeightedSet.SetWeight
        Select Case w
            Case 1.0
                _unweighted.Add(elem)
                _weighted.SetWeight(elem, 0.0)
            Case Else
                _unweighted.Remove(elem)
                _weighted.SetWeight(elem, w)
        End Select
    End Sub

    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLTransition Implements IPNMLTransitionWeightedSetRO.Any
        ' Chooses a store by its share of the total, then draws again inside that store. Example:
        ' three weight-1 transitions and one of weight 2 give a total of 5. A draw of 0.5 gives
        ' 2.5, which is below 3, so one of the three is picked uniformly.
        If ((gen.NextDouble * TotalWeight) < _unweighted.Count) Then
            Return _unweighted.Any(gen)
        End If
        Return _weighted.Any(gen)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLTransitionWeightedSetRO.IsEmpty
        If Not _unweighted.IsEmpty Then Return False
        If Not _weighted.IsEmpty Then Return False

        Return True
    End Function

#End Region

#Region " Propriétés "

    Public ReadOnly Property TotalWeight() As Double Implements IPNMLTransitionWeightedSetRO.TotalWeight
        Get
            Return _unweighted.Count + _weighted.TotalWeight
        End Get
    End Property

    Public Function Weight(ByVal elem As PNMLTransition) As Double Implements IPNMLTransitionWeightedSetRO.Weight
        Dim r As Double = _weighted.Weight(elem)
        If r = 0.0 AndAlso _unweighted.Contains(elem) Then
            r = 1.0
        End If
        Return r
    End Function

#End Region
End Class
End Namespace
