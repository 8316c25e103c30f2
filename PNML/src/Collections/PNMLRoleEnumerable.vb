' Adds lazy filter, map and concatenate operations to any enumerable of PNMLRole values. Each
' operation obtains a fresh enumerator from the source when it is called, wraps it in a decorator,
' and returns an enumerable whose GetEnumerator hands back that same decorator every time.
' Elements are tested or transformed only as MoveNext and Current are called. The result therefore
' supports one pass unless Reset is called, and operations can be chained on top of each other.
Imports System

Namespace PNML.Collections

    Public MustInherit Class PNMLRoleEnumerable : Implements IPNMLRoleEnumerable

        Public MustOverride Function GetEnumerator() As IPNMLRoleEnumerator Implements _
            IPNMLRoleEnumerable.GetEnumerator


        ''' <summary>
        ''' The source position is captured now, and crit runs per element during iteration.
        ''' </summary>
        Public Function Only(ByVal crit As PNMLRolePredicate) As PNMLRoleEnumerable
            Return New PNMLRoleEnumerableFromEnumerator( _
                    New PNMLRoleSelector(Me.GetEnumerator, crit))
        End Function

        ''' <summary>
        ''' The transformer is called on every read of Current, not once per element.
        ''' </summary>
        Public Function WithAll(ByVal modified As PNMLRoleTransformer) As PNMLRoleEnumerable
            Return New PNMLRoleEnumerableFromEnumerator( _
                    New PNMLRoleMapper(Me.GetEnumerator, modified))
        End Function

        ''' <summary>
        ''' Yields this enumerable's roles and then those of another, with both enumerators obtained
        ''' now.
        ''' </summary>
        Public Function AndThen(ByVal another As IPNMLRoleEnumerable) As PNMLRoleEnumerable
            Return New PNMLRoleEnumerableFromEnumerator( _
                    New PNMLRoleTwoEnumerators(Me.GetEnumerator, another.GetEnumerator))
        End Function

        ' Very useful but clearly it is a wrapper

        Private Class PNMLRoleEnumerableFromEnumerator : Inherits PNMLRoleEnumerable

            ''' <summary>
            ''' Wraps an enumerator that has already been built, giving it the chaining operations
            ''' of the base class.
            ''' </summary>
            Public Sub New(ByVal enumerator As IPNMLRoleEnumerator)
                MyBase.New()
                _enumerator = enumerator
            End Sub

            ''' <summary>
            ''' Returns the same instance on each call, so a second pass needs Reset first.
            ''' </summary>
            Public Overrides Function GetEnumerator() As IPNMLRoleEnumerator
                Return _enumerator
            End Function

            Private _enumerator As IPNMLRoleEnumerator

        End Class

        ' subclass for select

        Private Class PNMLRoleSelector : Implements IPNMLRoleEnumerator

            ''' <summary>
            ''' Lets through only the roles for which crit returns True.
            ''' </summary>
            Public Sub New(ByVal enumerator As IPNMLRoleEnumerator, ByVal crit As PNMLRolePredicate)
                _enumerator = enumerator
                _crit = crit
            End Sub

            public ReadOnly Property Current() As PNMLRole Implements IPNMLRoleEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property

            ''' <summary>
            ''' Advances the inner enumerator until crit accepts its current role. Returns False
            ''' once the inner enumerator is exhausted.
            ''' </summary>
            public Function MoveNext() As Boolean Implements IPNMLRoleEnumerator.MoveNext
                Do While _enumerator.MoveNext()
                    If _crit(Me.Current) Then Return True
                Loop
                Return False
            End Function

            public Sub Reset() Implements IPNMLRoleEnumerator.Reset
                _enumerator.Reset()
            End Sub

            Private _enumerator As IPNMLRoleEnumerator
            Private _crit As PNMLRolePredicate

        End Class

        ' subclass for mapper

        Private Class PNMLRoleMapper : Implements IPNMLRoleEnumerator

            ''' <summary>
            ''' Presents each inner role through the transformer. The count and the order are
            ''' unchanged.
            ''' </summary>
            Public Sub New(enumerator As IPNMLRoleEnumerator, modified As PNMLRoleTransformer)
                _enumerator = enumerator
                _modified = modified
            End Sub

            public ReadOnly Property Current() As PNMLRole Implements IPNMLRoleEnumerator.Current
                Get
                    Return _modified(_enumerator.Current)
                End Get
            End Property

            public Function MoveNext() As Boolean Implements IPNMLRoleEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function

            public Sub Reset() Implements IPNMLRoleEnumerator.Reset
                _enumerator.Reset
            End Sub

            Private _enumerator As IPNMLRoleEnumerator
            Private _modified As PNMLRoleTransformer

        End Class

        ' Subclass for composer

        Private Class PNMLRoleTwoEnumerators : Implements IPNMLRoleEnumerator

            ''' <summary>
            ''' Starts on first. _current marks whichever of the two is being read.
            ''' </summary>
            Public Sub New(first As IPNMLRoleEnumerator, second As IPNMLRoleEnumerator)
                _first = first
                _second = second
                _current = _first
            End Sub

            public ReadOnly Property Current() As PNMLRole Implements IPNMLRoleEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property

            ''' <summary>
            ''' Switches to second only once, when first is exhausted. With first [r] and second
            ''' [s], the calls give r, then s, then False.
            ''' </summary>
            public Function MoveNext() As Boolean Implements IPNMLRoleEnumerator.MoveNext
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
            ''' Rewinds both parts and makes first active again, ready for a fresh pass.
            ''' </summary>
            public Sub Reset() Implements IPNMLRoleEnumerator.Reset
                _first.Reset()
                _second.Reset()
                _current = _first
            End Sub

            Private _first As IPNMLRoleEnumerator
            Private _second As IPNMLRoleEnumerator
            Private _current As IPNMLRoleEnumerator

        End Class


    End Class


End Namespace
