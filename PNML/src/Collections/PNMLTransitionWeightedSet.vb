' Maps transitions to positive Double weights in a Hashtable and draws transitions with
' probability proportional to weight. Enumeration yields the keys in the Hashtable's own order.
' TotalWeight and Any both rescan every entry through that enumeration.
Imports PNML
Imports PNMLUtilities

Namespace PNML.Collections
Public NotInheritable Class PNMLTransitionWeightedSet
    Implements IPNMLTransitionWeightedSet

#Region " Champs "
    Private _weights As Hashtable = New Hashtable()
#End Region
#Region " Méthodes "

    Public Function IsEmpty() As Boolean Implements IPNMLTransitionWeightedSetRO.IsEmpty
        Return _weights.Count = 0
    End Function

    Public Sub Clear() Implements IPNMLTransitionWeightedSet.Clear
        ' A new table replaces the old one, so an enumerator made earlier keeps walking the old
        ' entries.
        _weights = New Hashtable()
    End Sub

    Public Function Weight(ByVal elem As PNMLTransition) As Double Implements IPNMLTransitionWeightedSetRO.Weight
        If _weights.ContainsKey(elem) Then
            Return CType(_weights(elem), Double)
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' A weight of zero or less removes the entry instead of storing it. Every key present
    ''' therefore has a positive weight, and Weight returns 0.0 for anything absent.
    ''' </summary>
    Public Sub SetWeight(ByVal elem As PNMLTransition, ByVal w As Double) Implements IPNMLTransitionWeightedSet.SetWeight
        If _weights.Contains(elem) Then
            _weights.Remove(elem)
        End If
        If w > 0.0 Then
            _weights.Add(elem, w)
        End If
    End Sub

    Public ReadOnly Property TotalWeight() As Double Implements IPNMLTransitionWeightedSetRO.TotalWeight
        Get
            Dim total As Double = 0.0
            For Each wt As PNMLTransition In Me
                total += Weight(wt)
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' Roulette selection: r is a fraction of the total, and the first transition whose running sum
    ''' reaches r is returned. Example: with weights 1 and 3 in that order and a draw of 0.5, r = 2;
    ''' the running sum is 1, then 4, so the second is chosen. When the set is empty the total is 0,
    ''' the loop never runs, and the result is Nothing.
    ''' </summary>
    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLTransition Implements IPNMLTransitionWeightedSetRO.Any
        Dim r As Double = gen.NextDouble * TotalWeight
        Dim total As Double = 0.0
        For Each wt As PNMLTransition In Me
            total += Weight(wt)
            If total >= r Then
                Return wt
            End If
        Next
        Return Nothing
    End Function


    Public Sub AddWeightedSet(ByVal ws As IPNMLTransitionWeightedSetRO) Implements IPNMLTransitionWeightedSet.AddWeightedSet
        For Each elem As PNMLTransition In ws
            SetWeight(elem, Weight(elem) + ws.Weight(elem))
        Next
    End Sub

    Public Function GetEnumerator() As IPNMLTransitionEnumerator Implements IPNMLTransitionEnumerable.GetEnumerator
        Return New PNMLTransitionEnumerator(Me)
    End Function
#End Region

    Private Class PNMLTransitionEnumerator
        Implements IPNMLTransitionEnumerator
        Protected _uEnumerator As IEnumerator

        Public Sub New(ByVal pb As PNMLTransitionWeightedSet)
            _uEnumerator = pb._weights.GetEnumerator
        End Sub

        Public Overridable Function MoveNext() As Boolean Implements IPNMLTransitionEnumerator.MoveNext
            Return _uEnumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IPNMLTransitionEnumerator.Reset
            _uEnumerator.Reset()
        End Sub

        Public ReadOnly Property Current() As PNMLTransition Implements IPNMLTransitionEnumerator.Current
            Get
                Return CType(CType(_uEnumerator.Current, DictionaryEntry).Key, PNMLTransition)
            End Get
        End Property
    End Class
End Class
End Namespace
