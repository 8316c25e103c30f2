' Adds lazy filtering, mapping and concatenation to any enumerable of PNMLTask values. Each
' operation takes an enumerator from the source when it is called, wraps it in a decorator, and
' returns an enumerable whose GetEnumerator always returns that one decorator. Work happens only
' as MoveNext and Current are called. The result can be iterated once unless Reset is called, and
' operations can be stacked on one another.
Imports System

Namespace PNML.Collections

    Public MustInherit Class PNMLTaskEnumerable : Implements IPNMLTaskEnumerable

        Public MustOverride Function GetEnumerator() As IPNMLTaskEnumerator Implements _
            IPNMLTaskEnumerable.GetEnumerator


        ''' <summary>
        ''' The source enumerator is taken now, and crit is evaluated per element during iteration.
        ''' </summary>
        Public Function Only(ByVal crit As PNMLTaskPredicate) As PNMLTaskEnumerable
            Return New PNMLTaskEnumerableFromEnumerator( _
                    New PNMLTaskSelector(Me.GetEnumerator, crit))
        End Function

        ''' <summary>
        ''' The transformer is invoked on each read of Current, so repeated reads repeat the call.
        ''' </summary>
        Public Function WithAll(ByVal modified As PNMLTaskTransformer) As PNMLTaskEnumerable
            Return New PNMLTaskEnumerableFromEnumerator( _
                    New PNMLTaskMapper(Me.GetEnumerator, modified))
        End Function

        ''' <summary>
        ''' Yields this enumerable's tasks followed by those of another, with both enumerators
        ''' obtained at this point.
        ''' </summary>
        Public Function AndThen(ByVal another As IPNMLTaskEnumerable) As PNMLTaskEnumerable
            Return New PNMLTaskEnumerableFromEnumerator( _
                    New PNMLTaskTwoEnumerators(Me.GetEnumerator, another.GetEnumerator))
        End Function

        ' Very useful but clearly it is a wrapper

        Private Class PNMLTaskEnumerableFromEnumerator : Inherits PNMLTaskEnumerable

            ''' <summary>
            ''' Gives an existing enumerator the chaining operations of the base class.
            ''' </summary>
            Public Sub New(ByVal enumerator As IPNMLTaskEnumerator)
                MyBase.New()
                _enumerator = enumerator
            End Sub

            ''' <summary>
            ''' The same instance is returned every time, so a second For Each resumes rather than
            ''' restarting.
            ''' </summary>
            Public Overrides Function GetEnumerator() As IPNMLTaskEnumerator
                Return _enumerator
            End Function

            Private _enumerator As IPNMLTaskEnumerator

        End Class

        ' subclass for select

        Private Class PNMLTaskSelector : Implements IPNMLTaskEnumerator

            ''' <summary>
            ''' Passes on only the tasks that crit accepts.
            ''' </summary>
            Public Sub New(ByVal enumerator As IPNMLTaskEnumerator, ByVal crit As PNMLTaskPredicate)
                _enumerator = enumerator
                _crit = crit
            End Sub

            public ReadOnly Property Current() As PNMLTask Implements IPNMLTaskEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property

            ''' <summary>
            ''' Keeps advancing until crit returns True for the current task, and returns False when
            ''' the inner enumerator runs out.
            ''' </summary>
            public Function MoveNext() As Boolean Implements IPNMLTaskEnumerator.MoveNext
                Do While _enumerator.MoveNext()
                    If _crit(Me.Current) Then Return True
                Loop
                Return False
            End Function

            public Sub Reset() Implements IPNMLTaskEnumerator.Reset
                _enumerator.Reset()
            End Sub

            Private _enumerator As IPNMLTaskEnumerator
            Private _crit As PNMLTaskPredicate

        End Class

        ' subclass for mapper

        Private Class PNMLTaskMapper : Implements IPNMLTaskEnumerator

            ''' <summary>
            ''' Presents each inner task through the transformer, keeping the count and order of the
            ''' source.
            ''' </summary>
            Public Sub New(enumerator As IPNMLTaskEnumerator, modified As PNMLTaskTransformer)
                _enumerator = enumerator
                _modified = modified
            End Sub

            public ReadOnly Property Current() As PNMLTask Implements IPNMLTaskEnumerator.Current
                Get
                    Return _modified(_enumerator.Current)
                End Get
            End Property

            public Function MoveNext() As Boolean Implements IPNMLTaskEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function

            public Sub Reset() Implements IPNMLTaskEnumerator.Reset
                _enumerator.Reset
            End Sub

            Private _enumerator As IPNMLTaskEnumerator
            Private _modified As PNMLTaskTransformer

        End Class

        ' Subclass for composer

        Private Class PNMLTaskTwoEnumerators : Implements IPNMLTaskEnumerator

            ''' <summary>
            ''' Begins with first. _current identifies the active enumerator.
            ''' </summary>
            Public Sub New(first As IPNMLTaskEnumerator, second As IPNMLTaskEnumerator)
                _first = first
                _second = second
                _current = _first
            End Sub

            public ReadOnly Property Current() As PNMLTask Implements IPNMLTaskEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property

            ''' <summary>
            ''' Falls through to second exactly once, when first is done. With first [] and second
            ''' [t], the first call gives t and the next gives False.
            ''' </summary>
            public Function MoveNext() As Boolean Implements IPNMLTaskEnumerator.MoveNext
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
            ''' Resets both enumerators and makes first active again.
            ''' </summary>
            public Sub Reset() Implements IPNMLTaskEnumerator.Reset
                _first.Reset()
                _second.Reset()
                _current = _first
            End Sub

            Private _first As IPNMLTaskEnumerator
            Private _second As IPNMLTaskEnumerator
            Private _current As IPNMLTaskEnumerator

        End Class


    End Class


End Namespace
