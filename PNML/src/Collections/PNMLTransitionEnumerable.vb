' Lazy views over sources of transitions. Only keeps the items a predicate accepts, WithAll
' applies a transformer, and AndThen reads one source after another. Each method takes the source
' enumerator when it is called and wraps it. The wrapper sits in an enumerable whose GetEnumerator
' always returns that same wrapper, so all users of a view share one position. Predicates and
' transformers are called during MoveNext and Current, not when the view is built.
Imports PNML

Namespace PNML.Collections
Public MustInherit Class PNMLTransitionEnumerable
    Implements IPNMLTransitionEnumerable
    Public MustOverride Function GetEnumerator() As IPNMLTransitionEnumerator Implements IPNMLTransitionEnumerable.GetEnumerator

    ''' <summary>
    ''' Calls chain by nesting wrappers, and each wrapper sends MoveNext, Current and Reset to the
    ''' enumerator it holds.
    ''' </summary>
    Public Function Only(ByVal crit As PNMLTransitionPredicate) As PNMLTransitionEnumerable
        Return New PNMLTransitionEnumerableFromEnumerator(New PNMLTransitionSelector(GetEnumerator, crit))
    End Function

    Public Function WithAll(ByVal modified As PNMLTransitionTransformer) As PNMLTransitionEnumerable
        Return New PNMLTransitionEnumerableFromEnumerator(New PNMLTransitionMapper(GetEnumerator, modified))
    End Function

    ''' <summary>
    ''' Both enumerators are obtained here, at the moment AndThen is called.
    ''' </summary>
    Public Function AndThen(ByVal another As IPNMLTransitionEnumerable) As PNMLTransitionEnumerable
        Return New PNMLTransitionEnumerableFromEnumerator(New PNMLTransitionTwoEnumerators(GetEnumerator, another.GetEnumerator))
    End Function


    Private Class PNMLTransitionEnumerableFromEnumerator
        Inherits PNMLTransitionEnumerable
        Private _enumerator As IPNMLTransitionEnumerator

        Public Sub New(ByVal enumerator As IPNMLTransitionEnumerator)
            _enumerator = enumerator
        End Sub

        ''' <summary>
        ''' The same enumerator object is handed out each time, so a second walk resumes where the
        ''' first ended unless Reset is called.
        ''' </summary>
        Public Overrides Function GetEnumerator() As IPNMLTransitionEnumerator
            Return _enumerator
        End Function
    End Class


    Private Class PNMLTransitionSelector
        Implements IPNMLTransitionEnumerator

        Private _enumerator As IPNMLTransitionEnumerator, _crit As PNMLTransitionPredicate

        Public Sub New(ByVal enumerator As IPNMLTransitionEnumerator, ByVal crit As PNMLTransitionPredicate)
            _enumerator = enumerator
            _crit = crit
        End Sub

        Public ReadOnly Property Current() As PNMLTransition _
            Implements IPNMLTransitionEnumerator.Current
            Get
                Return _enumerator.Current
            End Get
        End Property

        ''' <summary>
        ''' Advances the source until the predicate holds; Current then shows the source's current
        ''' item. Example: for T1, T2, T3 with only T3 accepted, one call consumes all three and
        ''' returns True, and the next returns False.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IPNMLTransitionEnumerator.MoveNext
            Do While _enumerator.MoveNext
                If _crit.Invoke(Current) Then
                    Return True
                End If
            Loop
            Return False
        End Function

        Public Sub Reset() Implements IPNMLTransitionEnumerator.Reset
            _enumerator.Reset()
        End Sub
    End Class


    Private Class PNMLTransitionMapper
        Implements IPNMLTransitionEnumerator

        Private _enumerator As IPNMLTransitionEnumerator, _modified As PNMLTransitionTransformer
        Public Sub New(ByVal enumerator As IPNMLTransitionEnumerator, ByVal modified As PNMLTransitionTransformer)
            _enumerator = enumerator
            _modified = modified
        End Sub

        Public ReadOnly Property Current() As PNMLTransition _
            Implements IPNMLTransitionEnumerator.Current
            Get
                ' The transformer is applied again on every read of Current.
                Return _modified.Invoke(_enumerator.Current)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IPNMLTransitionEnumerator.MoveNext
            Return _enumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IPNMLTransitionEnumerator.Reset
            _enumerator.Reset()
        End Sub
    End Class


    Private Class PNMLTransitionTwoEnumerators
        Implements IPNMLTransitionEnumerator
        Private _first As IPNMLTransitionEnumerator, _second As IPNMLTransitionEnumerator
        Private _current As IPNMLTransitionEnumerator

        Public Sub New(ByVal first As IPNMLTransitionEnumerator, ByVal second As IPNMLTransitionEnumerator)
            _first = first
            _second = second
            _current = _first
        End Sub

        Public ReadOnly Property Current() As PNMLTransition _
            Implements IPNMLTransitionEnumerator.Current
            Get
                Return _current.Current
            End Get
        End Property

        ''' <summary>
        ''' Moves to the second source only after the first returns False, and a False while reading
        ''' the second ends the walk. Example: with first [t] and second [] the calls return True,
        ''' then False.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IPNMLTransitionEnumerator.MoveNext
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
        ''' Resets both sources and goes back to the first, so both are replayed in order.
        ''' </summary>
        Public Sub Reset() Implements IPNMLTransitionEnumerator.Reset
            _first.Reset()
            _second.Reset()
            _current = _first
        End Sub
    End Class
End Class
End Namespace
