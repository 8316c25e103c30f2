' Supports weighted random choice among PNMLRefOrPlace elements. PNMLRefOrPlaceWeightedSet keeps a
' Hashtable of strictly positive Double weights and chooses by walking cumulative sums.
' PNMLRefOrPlaceRarelyWeightedSet keeps elements of weight exactly 1 in a duplicate-free list and
' all other weights in an inner weighted set. Its SetWeight moves each element so that it sits in
' only one of the two stores. Its Any first picks a store in proportion to that store's share of
' the total weight, then picks inside that store.
Imports System
Imports System.Collections
Imports PNML

Namespace PNML.Collections

    ' PNMLRefOrPlaceWeightedSets are IPNMLRefOrPlaceWeightedSets implemented with hashtables and weights
    Public NotInheritable Class PNMLRefOrPlaceWeightedSet : Implements IPNMLRefOrPlaceWeightedSet

        Public Sub New()
            _weights = New Hashtable
        End Sub

        ''' <summary>
        ''' Only positive weights are stored, so having no keys means every weight is zero.
        ''' </summary>
        Public Function IsEmpty() As Boolean Implements IPNMLRefOrPlaceWeightedSetRO.IsEmpty
            Return _weights.Count = 0
        End Function

        Public Sub Clear() Implements IPNMLRefOrPlaceWeightedSet.Clear
            _weights = New Hashtable
        End Sub

        ''' <summary>
        ''' An absent element weighs 0.0.
        ''' </summary>
        Public Function Weight(ByVal elem As PNMLRefOrPlace) As Double Implements IPNMLRefOrPlaceWeightedSetRO.Weight
            If _weights.ContainsKey(elem) Then
                Return DirectCast(_weights(elem), Double)
            Else
                Return 0.0
            End If
        End Function

        ''' <summary>
        ''' The old entry is removed first because Hashtable.Add throws on an existing key. A weight
        ''' of zero or below therefore deletes the element.
        ''' </summary>
        Public Sub SetWeight(ByVal elem As PNMLRefOrPlace, ByVal w As Double) Implements IPNMLRefOrPlaceWeightedSet.SetWeight
            If _weights.Contains(elem) Then _weights.Remove(elem)
            If w > 0.0 Then _weights.Add(elem, w)
        End Sub

        ''' <summary>
        ''' Recomputed by a full pass on every read, so its cost grows with the number of elements.
        ''' </summary>
        Public ReadOnly Property TotalWeight() As Double Implements IPNMLRefOrPlaceWeightedSetRO.TotalWeight
            Get
                Dim total As Double = 0.0
                Dim elem As PNMLRefOrPlace
                For Each elem In Me
                    total += Me.Weight(elem)
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Scales a draw by the total weight and returns the first element whose running sum
        ''' reaches it. With a=1, b=3 and a draw of 0.5, the target is 2: a gives 1, which is below
        ''' the target, and b gives 4, which reaches it, so b is returned.
        ''' </summary>
        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLRefOrPlace Implements IPNMLRefOrPlaceWeightedSetRO.Any
            Dim target As Double = gen.NextDouble * Me.TotalWeight
            Dim accumulated As Double = 0.0
            Dim elem As PNMLRefOrPlace
            For Each elem In Me
                accumulated += Me.Weight(elem)
                If accumulated >= target Then Return elem
            Next
            ' Reached when the set is empty, because the target is then 0 and the loop has no
            ' elements to walk.
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds the other set's weight to this set's weight for each element, using SetWeight so
        ''' that non-positive sums are deleted.
        ''' </summary>
        Public Sub AddWeightedSet(ByVal ws As IPNMLRefOrPlaceWeightedSetRO) Implements IPNMLRefOrPlaceWeightedSet.AddWeightedSet
            For Each elem As PNMLRefOrPlace In ws
                Me.SetWeight(elem, Me.Weight(elem) + ws.Weight(elem))
            Next
        End Sub

        Public Function GetEnumerator() As IPNMLRefOrPlaceEnumerator Implements IPNMLRefOrPlaceEnumerable.GetEnumerator
            Return New PNMLRefOrPlaceEnumerator(Me)
        End Function

        ''' <summary>
        ''' Yields the Hashtable keys, so each weighted element appears once.
        ''' </summary>
        Private Class PNMLRefOrPlaceEnumerator : Implements IPNMLRefOrPlaceEnumerator
            Protected _uEnumerator As IEnumerator

            Public Sub New(ByVal pb As PNMLRefOrPlaceWeightedSet)
                _uEnumerator = pb._weights.GetEnumerator
            End Sub

            Public Overridable Function MoveNext() As Boolean Implements IPNMLRefOrPlaceEnumerator.MoveNext
                Return _uEnumerator.MoveNext
            End Function

            Public Sub Reset() Implements IPNMLRefOrPlaceEnumerator.Reset
                _uEnumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As PNMLRefOrPlace Implements IPNMLRefOrPlaceEnumerator.Current
                Get
                    Return DirectCast(CType(_uEnumerator.Current, DictionaryEntry).Key, PNMLRefOrPlace)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Maps each element to its weight as a boxed Double, and holds only weights above zero.
        ''' </summary>
        Private _weights As Hashtable

    End Class

    ''' <summary>
    ''' An element never sits in both _weighted and _unweighted, because SetWeight clears it from
    ''' one store whenever it places it in the other.
    ''' </summary>
    Public NotInheritable Class PNMLRefOrPlaceRarelyWeightedSet : Implements IPNMLRefOrPlaceWeightedSet
        ' For example, element weights are usually 1
        ' You do not want to waste time with them
        ' This is useful not only in memory but in time: so implementation should be carefully done here
        Private _weighted As New PNMLRefOrPlaceWeightedSet
        ''' <summary>
        ''' Every element in this list has an implied weight of 1, and the list's Add ignores
        ''' duplicates.
        ''' </summary>
        Private _unweighted As New PNMLRefOrPlaces


        ''' <summary>
        ''' Yields the unit-weight elements first, then the weighted ones, lazily through AndThen.
        ''' </summary>
        Public Function GetEnumerator() As IPNMLRefOrPlaceEnumerator Implements IPNMLRefOrPlaceEnumerable.GetEnumerator
            Return (_unweighted.AndThen(_weighted)).GetEnumerator
        End Function

        ''' <summary>
        ''' Sums each weight through SetWeight, so a sum that lands exactly on 1.0 moves the element
        ''' into the unit-weight list.
        ''' </summary>
        Public Sub AddWeightedSet(ByVal ws As IPNMLRefOrPlaceWeightedSetRO) Implements IPNMLRefOrPlaceWeightedSet.AddWeightedSet
            For Each elem As PNMLRefOrPlace In ws
                Me.SetWeight(elem, Me.Weight(elem) + ws.Weight(elem))
            Next
        End Sub

        Public Sub Clear() Implements IPNMLRefOrPlaceWeightedSet.Clear
            Me._weighted.Clear()
            Me._unweighted.Clear()
        End Sub

        ''' <summary>
        ''' Compares exactly with 1.0. Weight 1 places the element in the list and clears it from
        ''' the weighted store. Any other value removes it from the list and stores the value, and
        ''' the inner set drops weights of zero or below. For example, SetWeight(a,1) then
        ''' SetWeight(a,2.5) moves a out of the list into _weighted with weight 2.5.
        ''' </summary>
        Public Sub SetWeight(ByVal elem As PNMLRefOrPlace, ByVal w As Double) Implements IPNMLRefOrPlaceWeightedSet.SetWeight
            Select Case w
                Case 1.0
                    Me._unweighted.Add(elem)
                    Me._weighted.SetWeight(elem, 0)
                Case Else
                    Me._unweighted.Remove(elem)
                    Me._weighted.SetWeight(elem, w)
            End Select
        End Sub

        ''' <summary>
        ''' The list is chosen with probability equal to the number of unit elements divided by the
        ''' total weight. With 3 unit elements and b=2, the total is 5: a draw of 0.5 gives 2.5,
        ''' which is below 3, so a uniform pick from the list follows. A draw of 0.8 gives 4, so b
        ''' is chosen through the weighted set. Each step consumes a separate draw from gen.
        ''' </summary>
        Public Function Any(ByVal gen As pnmlutilities.IUniform01RandomGenerator) As PNMLRefOrPlace Implements IPNMLRefOrPlaceWeightedSetRO.Any
            If gen.NextDouble * Me.TotalWeight < Me._unweighted.Count Then
                Return Me._unweighted.Any(gen)
            Else
                Return Me._weighted.Any(gen)
            End If
        End Function

        Public Function IsEmpty() As Boolean Implements IPNMLRefOrPlaceWeightedSetRO.IsEmpty
            If Me._unweighted.IsEmpty AndAlso Me._weighted.IsEmpty Then
                Return True
            Else
                Return False
            End If
        End Function

        Public ReadOnly Property TotalWeight() As Double Implements IPNMLRefOrPlaceWeightedSetRO.TotalWeight
            Get
                ' Each unit-weight element contributes exactly 1.
                Return Me._unweighted.Count + Me._weighted.TotalWeight()
            End Get
        End Property

        ''' <summary>
        ''' A zero from the weighted store can still mean weight 1, because unit-weight elements are
        ''' kept only in the list.
        ''' </summary>
        Public Function Weight(ByVal elem As PNMLRefOrPlace) As Double Implements IPNMLRefOrPlaceWeightedSetRO.Weight
            Weight = Me._weighted.Weight(elem)
            If Weight = 0.0 Then
                If Me._unweighted.Contains(elem) Then
                    Weight = 1.0
                End If
            End If
        End Function

    End Class


End Namespace
