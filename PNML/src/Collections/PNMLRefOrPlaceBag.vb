' Keeps a multiset of PNMLRefOrPlace values in a Hashtable that maps each element to a positive
' Integer count, along with a running total of all counts. SetCount is the one write path: AddBag
' goes through it, and it keeps both the table and the total up to date. A key is dropped when its
' count reaches zero, so emptiness, enumeration and equality only ever see elements that are
' present. Enumeration yields each distinct element once, in Hashtable order, through a private
' enumerator that reads the table's keys.
Imports System
Imports System.Collections

Namespace PNML.Collections

    ' PNMLRefOrPlaceBags are IPNMLRefOrPlaceBags implemented with hashtables and counts
    Public NotInheritable Class PNMLRefOrPlaceBag : Implements IPNMLRefOrPlaceBag


        Public Sub New()
            _counts = New Hashtable
            _totalCount = 0
        End Sub

        ''' <summary>
        ''' Only positive counts are stored, so having no keys means every element counts zero.
        ''' </summary>
        public Function IsEmpty() As Boolean Implements IPNMLRefOrPlaceBagRO.IsEmpty
            Return _counts.Count = 0
        End Function

        public Sub Clear() Implements IPNMLRefOrPlaceBag.Clear
            _counts = New Hashtable
            _totalCount = 0
        End Sub

        ''' <summary>
        ''' Adjusted by SetCount on each change rather than summed on read.
        ''' </summary>
        public ReadOnly Property TotalCount() As Integer Implements IPNMLRefOrPlaceBagRO.TotalCount
            Get
                Return _totalCount
            End Get
        End Property

        ''' <summary>
        ''' An absent element counts zero instead of raising an error.
        ''' </summary>
        public Function Count(ByVal elem As PNMLRefOrPlace) As Integer Implements IPNMLRefOrPlaceBagRO.Count
            If _counts.Contains(elem) Then
                Return DirectCast(_counts(elem), Integer)
            Else
                Return 0
            End If
        End Function

        public Sub SetCount(ByVal elem As PNMLRefOrPlace, ByVal n As Integer) Implements IPNMLRefOrPlaceBag.SetCount
            ' A negative request is treated as zero, which removes the element.
            If n < 0 Then n = 0
            ' The old count is read before any write, so the total moves by the difference:
            ' raising a count from 3 to 5 adds 2, and setting it to -4 (treated as 0) subtracts 3.
            _totalCount += n - Me.Count(elem)
            ' Removing the key at zero keeps the rule that stored counts are positive.
            If n = 0 AndAlso _counts.Contains(elem) Then _counts.Remove(elem)
            If n > 0 Then _counts(elem) = n
        End Sub

        ''' <summary>
        ''' Adds the other bag's count for each of its distinct elements to this bag's count, so
        ''' {a:1} plus {a:2, b:1} gives {a:3, b:1}.
        ''' </summary>
        public Sub AddBag(ByVal bag As IPNMLRefOrPlaceBagRO) Implements IPNMLRefOrPlaceBag.AddBag
            For Each elem As PNMLRefOrPlace In bag
                Me.SetCount(elem, Me.Count(elem) + bag.Count(elem))
            Next
        End Sub

        public Function GetEnumerator() As IPNMLRefOrPlaceEnumerator Implements IPNMLRefOrPlaceEnumerable.GetEnumerator
            Return New PNMLRefOrPlaceEnumerator(Me)
        End Function

        ''' <summary>
        ''' Routes the interface's equality check to the public count-by-count comparison.
        ''' </summary>
        Private Function EqualsBag(ByVal bag As IPNMLRefOrPlaceBagRO) As Boolean Implements IPNMLRefOrPlaceBagRO.Equals
            Return Me.Equals(bag)
        End Function

        ' Two bags are equal when every element has the same count in both
        Public Shadows Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is IPNMLRefOrPlaceBagRO Then
                Return False
            End If
            Dim bag As IPNMLRefOrPlaceBagRO = DirectCast(obj, IPNMLRefOrPlaceBagRO)
            ' distinct counts this bag's elements with a positive count, so the second loop can
            ' find elements that exist only in the other bag.
            Dim distinct As Integer = 0
            Dim n As Integer
            ' Every element here must have the same count in the other bag.
            For Each elem As PNMLRefOrPlace In Me
                n = Me.Count(elem)
                If n <> bag.Count(elem) Then Return False
                If n > 0 Then distinct += 1
            Next
            ' Each positive element of the other bag uses up one matched element; going below zero
            ' means it has extra elements. For example, with this bag {a:2} and the other {a:2,
            ' b:1}, distinct is 1, a brings it to 0 and b to -1, so the result is False.
            For Each elem As PNMLRefOrPlace In bag
                If bag.Count(elem) > 0 Then distinct -= 1
                If distinct < 0 Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Walks the owning bag's Hashtable directly, so each key, that is each distinct element,
        ''' comes out once.
        ''' </summary>
        Private Class PNMLRefOrPlaceEnumerator : Implements IPNMLRefOrPlaceEnumerator
            Protected _uEnumerator As IEnumerator

            Public Sub New(ByVal pb As PNMLRefOrPlaceBag)
                _uEnumerator = pb._counts.GetEnumerator
            End Sub

            public Overridable Function MoveNext() As Boolean Implements IPNMLRefOrPlaceEnumerator.MoveNext
                Return _uEnumerator.MoveNext
            End Function

            public Sub Reset() Implements IPNMLRefOrPlaceEnumerator.Reset
                _uEnumerator.Reset
            End Sub

            public ReadOnly Property Current() As PNMLRefOrPlace Implements IPNMLRefOrPlaceEnumerator.Current
                Get
                    ' Hashtable entries come back as DictionaryEntry, and the element is the key,
                    ' not the count.
                    Return DirectCast(DirectCast(_uEnumerator.Current, DictionaryEntry).Key, PNMLRefOrPlace)
                End Get
            End Property

        End Class


        ''' <summary>
        ''' Maps each element to its Integer count, which is always above zero.
        ''' </summary>
        Private _counts As Hashtable
        ''' <summary>
        ''' Sum of all counts, kept in step with _counts by SetCount and Clear.
        ''' </summary>
        Private _totalCount As Integer

    End Class

End Namespace
