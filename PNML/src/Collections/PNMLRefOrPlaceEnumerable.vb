' Provides lazy filter, map and concatenate operations for any enumerable of PNMLRefOrPlace
' values. Each operation takes a fresh enumerator from the source at call time, wraps it in a
' decorator enumerator, and then wraps that in a private enumerable whose GetEnumerator returns
' that same instance every time. No element is tested or transformed until MoveNext or Current is
' called. Because the enumerator instance is shared, a result can be walked only once unless Reset
' is called between passes, and results can be chained, for example Only followed by WithAll.
Imports System

Namespace PNML.Collections

    Public MustInherit Class PNMLRefOrPlaceEnumerable : Implements IPNMLRefOrPlaceEnumerable

        Public MustOverride Function GetEnumerator() As IPNMLRefOrPlaceEnumerator Implements _
            IPNMLRefOrPlaceEnumerable.GetEnumerator


        ''' <summary>
        ''' The source enumerator is obtained now, and crit is applied element by element during
        ''' iteration.
        ''' </summary>
        Function Only(ByVal crit As PNMLRefOrPlacePredicate) As PNMLRefOrPlaceEnumerable
            Return New PNMLRefOrPlaceEnumerableFromEnumerator( _
                    New PNMLRefOrPlaceSelector(Me.GetEnumerator, crit))
        End Function

        ''' <summary>
        ''' The transformer runs on each read of Current, so reading Current twice calls it twice.
        ''' </summary>
        Function WithAll(ByVal modified As PNMLRefOrPlaceTransformer) As PNMLRefOrPlaceEnumerable
            Return New PNMLRefOrPlaceEnumerableFromEnumerator( _
                    New PNMLRefOrPlaceMapper(Me.GetEnumerator, modified))
        End Function

        ''' <summary>
        ''' Both enumerators are obtained now; the elements of this enumerable come first, then
        ''' those of another.
        ''' </summary>
        Function AndThen(ByVal another As IPNMLRefOrPlaceEnumerable) As PNMLRefOrPlaceEnumerable
            Return New PNMLRefOrPlaceEnumerableFromEnumerator( _
                    New PNMLRefOrPlaceTwoEnumerators(Me.GetEnumerator, another.GetEnumerator))
        End Function

        ' Very useful but clearly it is a wrapper

        Private Class PNMLRefOrPlaceEnumerableFromEnumerator : Inherits PNMLRefOrPlaceEnumerable

            ''' <summary>
            ''' Holds an enumerator that has already been built, so the enumerable behaves as a
            ''' single-pass view over it.
            ''' </summary>
            Public Sub New(ByVal enumerator As IPNMLRefOrPlaceEnumerator)
                MyBase.New()
                _enumerator = enumerator
            End Sub

            ''' <summary>
            ''' Returns the stored instance, not a new one, so a second For Each continues from
            ''' where the first stopped.
            ''' </summary>
            Public Overrides Function GetEnumerator() As IPNMLRefOrPlaceEnumerator
                Return _enumerator
            End Function

            Private _enumerator As IPNMLRefOrPlaceEnumerator

        End Class

        ' subclass for select

        Private Class PNMLRefOrPlaceSelector : Implements IPNMLRefOrPlaceEnumerator

            ''' <summary>
            ''' Filters the inner enumerator, letting through only the elements for which crit
            ''' returns True.
            ''' </summary>
            Public Sub New(ByVal enumerator As IPNMLRefOrPlaceEnumerator, ByVal crit As PNMLRefOrPlacePredicate)
                _enumerator = enumerator
                _crit = crit
            End Sub

            public ReadOnly Property Current() As PNMLRefOrPlace Implements IPNMLRefOrPlaceEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property

            ''' <summary>
            ''' Skips forward past rejected elements. crit reads Current, which is the inner
            ''' enumerator's position. Returns False once the inner enumerator runs out.
            ''' </summary>
            public Function MoveNext() As Boolean Implements IPNMLRefOrPlaceEnumerator.MoveNext
                Do While _enumerator.MoveNext()
                    If _crit(Me.Current) Then Return True
                Loop
                Return False
            End Function

            public Sub Reset() Implements IPNMLRefOrPlaceEnumerator.Reset
                _enumerator.Reset()
            End Sub

            Private _enumerator As IPNMLRefOrPlaceEnumerator
            Private _crit As PNMLRefOrPlacePredicate

        End Class

        ' subclass for mapper

        Private Class PNMLRefOrPlaceMapper : Implements IPNMLRefOrPlaceEnumerator

            ''' <summary>
            ''' Presents each inner element passed through the transformer, without changing the
            ''' number of elements or their order.
            ''' </summary>
            Public Sub New(enumerator As IPNMLRefOrPlaceEnumerator, modified As PNMLRefOrPlaceTransformer)
                _enumerator = enumerator
                _modified = modified
            End Sub

            public ReadOnly Property Current() As PNMLRefOrPlace Implements IPNMLRefOrPlaceEnumerator.Current
                Get
                    Return _modified(_enumerator.Current)
                End Get
            End Property

            public Function MoveNext() As Boolean Implements IPNMLRefOrPlaceEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function

            public Sub Reset() Implements IPNMLRefOrPlaceEnumerator.Reset
                _enumerator.Reset
            End Sub

            Private _enumerator As IPNMLRefOrPlaceEnumerator
            Private _modified As PNMLRefOrPlaceTransformer

        End Class

        ' Subclass for composer

        Private Class PNMLRefOrPlaceTwoEnumerators : Implements IPNMLRefOrPlaceEnumerator

            ''' <summary>
            ''' Iteration starts on first, and _current records which enumerator is active.
            ''' </summary>
            Public Sub New(first As IPNMLRefOrPlaceEnumerator, second As IPNMLRefOrPlaceEnumerator)
                _first = first
                _second = second
                _current = _first
            End Sub

            public ReadOnly Property Current() As PNMLRefOrPlace Implements IPNMLRefOrPlaceEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property

            ''' <summary>
            ''' When first runs out, the enumerator switches to second once and advances it. With
            ''' first [a] and second [b], the calls give a, then b (after the switch), then False,
            ''' because _current is no longer first.
            ''' </summary>
            public Function MoveNext() As Boolean Implements IPNMLRefOrPlaceEnumerator.MoveNext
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
            ''' Both parts are reset so that the next pass starts again at the head of first.
            ''' </summary>
            public Sub Reset() Implements IPNMLRefOrPlaceEnumerator.Reset
                _first.Reset()
                _second.Reset()
                _current = _first
            End Sub

            Private _first As IPNMLRefOrPlaceEnumerator
            Private _second As IPNMLRefOrPlaceEnumerator
            Private _current As IPNMLRefOrPlaceEnumerator

        End Class


    End Class


End Namespace
