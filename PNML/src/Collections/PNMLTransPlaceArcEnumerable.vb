' Builds lazy views over sources of transition-place arcs. Only filters with a predicate, WithAll
' passes each arc through a transformer, and AndThen joins two sources end to end. Each call takes
' the source enumerator at once and wraps it in a private enumerator. That enumerator is then held
' by an enumerable that hands back the same instance every time. Predicates and transformers run
' only while the view is walked, and walking a view a second time continues from where the last
' walk stopped unless Reset is called first.
Imports PNML

Namespace PNML.Collections
Public MustInherit Class PNMLTransPlaceArcEnumerable
    Implements IPNMLTransPlaceArcEnumerable
    Public MustOverride Function GetEnumerator() As IPNMLTransPlaceArcEnumerator Implements IPNMLTransPlaceArcEnumerable.GetEnumerator

    ''' <summary>
    ''' Views nest. For example, x.Only(p).WithAll(f) puts a mapper over a selector over the
    ''' enumerator of x, and each layer passes MoveNext, Current and Reset down to the one below.
    ''' </summary>
    Public Function Only(ByVal crit As PNMLTransPlaceArcPredicate) As PNMLTransPlaceArcEnumerable
        Return New PNMLTransPlaceArcEnumerableFromEnumerator(New PNMLTransPlaceArcSelector(GetEnumerator, crit))
    End Function

    Public Function WithAll(ByVal modified As PNMLTransPlaceArcTransformer) As PNMLTransPlaceArcEnumerable
        Return New PNMLTransPlaceArcEnumerableFromEnumerator(New PNMLTransPlaceArcMapper(GetEnumerator, modified))
    End Function

    ''' <summary>
    ''' The enumerator of another is also taken now, so both sources are captured when AndThen runs.
    ''' </summary>
    Public Function AndThen(ByVal another As IPNMLTransPlaceArcEnumerable) As PNMLTransPlaceArcEnumerable
        Return New PNMLTransPlaceArcEnumerableFromEnumerator(New PNMLTransPlaceArcTwoEnumerators(GetEnumerator, another.GetEnumerator))
    End Function


    ''' <summary>
    ''' GetEnumerator returns the stored enumerator instead of a new one, so every caller of a view
    ''' shares one position.
    ''' </summary>
    Private Class PNMLTransPlaceArcEnumerableFromEnumerator
        Inherits PNMLTransPlaceArcEnumerable
        Private _enumerator As IPNMLTransPlaceArcEnumerator

        Public Sub New(ByVal enumerator As IPNMLTransPlaceArcEnumerator)
            _enumerator = enumerator
        End Sub

        Public Overrides Function GetEnumerator() As IPNMLTransPlaceArcEnumerator
            Return _enumerator
        End Function
    End Class


    Private Class PNMLTransPlaceArcSelector
        Implements IPNMLTransPlaceArcEnumerator

        Private _enumerator As IPNMLTransPlaceArcEnumerator, _crit As PNMLTransPlaceArcPredicate

        Public Sub New(ByVal enumerator As IPNMLTransPlaceArcEnumerator, ByVal crit As PNMLTransPlaceArcPredicate)
            _enumerator = enumerator
            _crit = crit
        End Sub

        Public ReadOnly Property Current() As PNMLTransPlaceArc _
            Implements IPNMLTransPlaceArcEnumerator.Current
            Get
                Return _enumerator.Current
            End Get
        End Property

        ''' <summary>
        ''' Skips source arcs until the predicate accepts one, and Current then reads that arc from
        ''' the source. Example: with source A, B, C and only B accepted, the first call consumes A
        ''' and stops on B with True, and the second consumes C and returns False.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IPNMLTransPlaceArcEnumerator.MoveNext
            Do While _enumerator.MoveNext
                If _crit.Invoke(Current) Then
                    Return True
                End If
            Loop
            Return False
        End Function

        Public Sub Reset() Implements IPNMLTransPlaceArcEnumerator.Reset
            _enumerator.Reset()
        End Sub
    End Class


    Private Class PNMLTransPlaceArcMapper
        Implements IPNMLTransPlaceArcEnumerator

        Private _enumerator As IPNMLTransPlaceArcEnumerator, _modified As PNMLTransPlaceArcTransformer
        Public Sub New(ByVal enumerator As IPNMLTransPlaceArcEnumerator, ByVal modified As PNMLTransPlaceArcTransformer)
            _enumerator = enumerator
            _modified = modified
        End Sub

        ''' <summary>
        ''' The transformer runs on every read of Current, not once per arc, so reading Current
        ''' twice calls it twice.
        ''' </summary>
        Public ReadOnly Property Current() As PNMLTransPlaceArc _
            Implements IPNMLTransPlaceArcEnumerator.Current
            Get
                Return _modified.Invoke(_enumerator.Current)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IPNMLTransPlaceArcEnumerator.MoveNext
            Return _enumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IPNMLTransPlaceArcEnumerator.Reset
            _enumerator.Reset()
        End Sub
    End Class


    Private Class PNMLTransPlaceArcTwoEnumerators
        Implements IPNMLTransPlaceArcEnumerator
        Private _first As IPNMLTransPlaceArcEnumerator, _second As IPNMLTransPlaceArcEnumerator
        Private _current As IPNMLTransPlaceArcEnumerator

        Public Sub New(ByVal first As IPNMLTransPlaceArcEnumerator, ByVal second As IPNMLTransPlaceArcEnumerator)
            _first = first
            _second = second
            _current = _first
        End Sub

        Public ReadOnly Property Current() As PNMLTransPlaceArc _
            Implements IPNMLTransPlaceArcEnumerator.Current
            Get
                Return _current.Current
            End Get
        End Property

        ''' <summary>
        ''' When the first source runs out, the second takes over, and a False from the second is
        ''' final. Example: if the first yields a and the second yields b, the calls return True
        ''' (a), True (b), then False.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IPNMLTransPlaceArcEnumerator.MoveNext
            If _current.MoveNext Then
                Return True
            ElseIf _current Is _first Then
                _current = _second
                Return _current.MoveNext
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Both sources are reset and reading restarts on the first, so a new walk replays first
        ''' then second.
        ''' </summary>
        Public Sub Reset() Implements IPNMLTransPlaceArcEnumerator.Reset
            _first.Reset()
            _second.Reset()
            _current = _first
        End Sub
    End Class
End Class
End Namespace
