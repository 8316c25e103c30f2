' Counts how often each transition occurs, as a multiset. A Hashtable holds only positive counts,
' and _totalCount mirrors their sum; every change goes through SetCount, which keeps the two in
' step. Enumeration yields each distinct transition once, in Hashtable order.
Namespace PNML.Collections

Public NotInheritable Class PNMLTransitionBag
    Implements IPNMLTransitionBag
    Private _counts As New Hashtable
    Private _totalCount As Integer = 0

    Public Function IsEmpty() As Boolean Implements IPNMLTransitionBagRO.IsEmpty
        Return (_counts.Count = 0)
    End Function
    Public Sub Clear() Implements IPNMLTransitionBag.Clear
        ' A fresh Hashtable replaces the old one, so an enumerator obtained earlier keeps walking
        ' the old contents.
        _counts = New Hashtable
        _totalCount = 0
    End Sub
    Public ReadOnly Property TotalCount() As Integer Implements IPNMLTransitionBagRO.TotalCount
        Get
            Return _totalCount
        End Get
    End Property
    Public Function Count(ByVal elem As PNMLTransition) As Integer Implements IPNMLTransitionBagRO.Count
        If _counts.Contains(elem) Then
            Return DirectCast(_counts(elem), Integer)
        Else
            Return 0
        End If
    End Function
    Public Sub SetCount(ByVal elem As PNMLTransition, ByVal n As Integer) Implements IPNMLTransitionBag.SetCount
        ' Negative counts clamp to 0, and the total moves by the difference: going from 3 to 1
        ' subtracts 2. A zero count removes the key, which is why IsEmpty can simply test the key
        ' count.
        If n < 0 Then n = 0
        _totalCount += (n - Count(elem))
        If n = 0 AndAlso _counts.Contains(elem) Then _counts.Remove(elem)
        If n > 0 Then _counts(elem) = n
    End Sub

    Public Sub AddBag(ByVal bag As IPNMLTransitionBagRO) Implements IPNMLTransitionBag.AddBag
        ' For each element of bag, adds bag's count to this bag's current count.
        For Each elem As PNMLTransition In bag
            SetCount(elem, Count(elem) + bag.Count(elem))
        Next
    End Sub

    Public Function GetEnumerator() As IPNMLTransitionEnumerator Implements IPNMLTransitionEnumerable.GetEnumerator
        Return New PNMLTransitionEnumerator(Me)
    End Function

    Private Function IEquals(ByVal bag As IPNMLTransitionBagRO) As Boolean Implements IPNMLTransitionBagRO.Equals
        Return Me.Equals(bag)
    End Function
    Overloads Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf (obj) Is IPNMLTransitionBagRO Then Return False
        Dim bag As IPNMLTransitionBagRO = CType(obj, IPNMLTransitionBagRO)
        ' First pass: every element here must have the same count in bag, and non0Elements counts
        ' them. Second pass: each non-zero element of bag subtracts one, so an extra element in
        ' bag drives the counter below zero. {a:2} against {a:2, b:1} ends at -1 and returns
        ' False.
        Dim non0Elements As Integer = 0
        For Each elem As PNMLTransition In Me
            Dim mm As Integer = Me.Count(elem)
            Dim mm2 As Integer = bag.Count(elem)
            If mm <> mm2 Then Return False
            If mm > 0 Then non0Elements += 1
        Next
        For Each elem As PNMLTransition In bag
            Dim i As Integer = bag.Count(elem)
            If i > 0 Then non0Elements -= 1
            If non0Elements < 0 Then Return False
        Next
        Return True
    End Function

    Private Class PNMLTransitionEnumerator
        Implements IPNMLTransitionEnumerator

        ' enumerates elements of a PlaceBag
        '  a regular NonrecursiveEnumerator, but the type of Current is adjusted
        Protected _uEnumerator As IEnumerator

        Public Sub New(ByVal pb As PNMLTransitionBag)
            _uEnumerator = pb._counts.GetEnumerator()
        End Sub

        Public Overridable Function MoveNext() As Boolean Implements IPNMLTransitionEnumerator.MoveNext
            Return _uEnumerator.MoveNext()
        End Function
        Public Sub Reset() Implements IPNMLTransitionEnumerator.Reset
            _uEnumerator.Reset()

        End Sub
        Public ReadOnly Property Current() As PNMLTransition Implements IPNMLTransitionEnumerator.Current
            Get
                ' Hashtable entries arrive as DictionaryEntry values, and Current exposes the key,
                ' which is the transition.
                Return CType(CType(_uEnumerator.Current, DictionaryEntry).Key, PNMLTransition)
            End Get
        End Property

    End Class
End Class
End Namespace
