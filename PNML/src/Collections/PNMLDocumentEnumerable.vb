' Gives document enumerables lazy, chainable views: Only filters, WithAll maps and AndThen
' concatenates. Each one wraps this object's enumerator in a private enumerator class, then in a
' private enumerable that returns it. Nothing is read until the resulting enumerator's MoveNext is
' called, so the source is walked at that time, not when the view is built. Each wrapper forwards
' Reset down the chain, so rewinding the outer enumerator rewinds the source too.
Imports PNML
Imports PNML.Collections
Namespace PNML.Collections
Public Delegate Function PNMLDocumentTransformer(ByVal value As PNMLDocument) As PNMLDocument
#Region "Converting Enumerable"
Public Delegate Function PNMLDocumentPredicate(ByVal value As PNMLDocument) As Boolean
Public MustInherit Class PNMLDocumentEnumerable

    Implements IPNMLDocumentEnumerable

    Public MustOverride Function GetEnumerator() As IPNMLDocumentEnumerator Implements IPNMLDocumentEnumerable.GetEnumerator

    ''' <summary>
    ''' Yields only the documents for which crit returns True; the source enumerator is obtained now
    ''' but advanced only later.
    ''' </summary>
    Public Function Only(ByVal crit As PNMLDocumentPredicate) As PNMLDocumentEnumerable
        Return New PNMLDocumentEnumerableFromEnumerator(New PNMLDocumentSelector(GetEnumerator(), crit))
    End Function 'Only

    Public Function WithAll(ByVal modified As PNMLDocumentTransformer) As PNMLDocumentEnumerable
        Return New PNMLDocumentEnumerableFromEnumerator(New PNMLDocumentMapper(GetEnumerator(), modified))
    End Function 'WithAll

    ''' <summary>
    ''' Documents of this enumerable come first, then those of another; both enumerators are
    ''' obtained here, when the view is built.
    ''' </summary>
    Public Function AndThen(ByVal another As IPNMLDocumentEnumerable) As PNMLDocumentEnumerable
        Return New PNMLDocumentEnumerableFromEnumerator(New PNMLDocumentTwoEnumerators(GetEnumerator(), another.GetEnumerator()))
    End Function 'AndThen

    ''' <summary>
    ''' Wraps a ready enumerator so the combinators can return a PNMLDocumentEnumerable and be
    ''' chained further.
    ''' </summary>
    Private Class PNMLDocumentEnumerableFromEnumerator

        Inherits PNMLDocumentEnumerable

        Private _enumerator As IPNMLDocumentEnumerator


        Public Sub New(ByVal enumerator As IPNMLDocumentEnumerator)
            _enumerator = enumerator
        End Sub 'New


        Public Overrides Function GetEnumerator() As IPNMLDocumentEnumerator
            Return _enumerator
        End Function 'GetEnumerator

    End Class 'PNMLDocumentEnumerableFromEnumerator

    Private Class PNMLDocumentSelector

        Implements IPNMLDocumentEnumerator

        Private _enumerator As IPNMLDocumentEnumerator

        Private _crit As PNMLDocumentPredicate


        Public Sub New(ByVal enumerator As IPNMLDocumentEnumerator, ByVal crit As PNMLDocumentPredicate)
            _enumerator = enumerator
            _crit = crit
        End Sub 'New


        Public ReadOnly Property Current() As PNMLDocument Implements IPNMLDocumentEnumerator.Current
            Get
                Return _enumerator.Current
            End Get
        End Property 'Current

        ''' <summary>
        ''' Advances the source until an element passes the predicate; Current then reads that same
        ''' source position, so nothing is buffered. Example: source a, b, c with crit accepting
        ''' only c: the first call skips a and b and returns True on c, and the next call returns
        ''' False.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IPNMLDocumentEnumerator.MoveNext
            Do While _enumerator.MoveNext()
                If _crit(Current) Then
                    Return True
                End If
            Loop
            Return False
        End Function 'MoveNext


        Public Sub Reset() Implements IPNMLDocumentEnumerator.Reset
            _enumerator.Reset()
        End Sub 'Reset

    End Class 'PNMLDocumentSelector

    Private Class PNMLDocumentMapper

        Implements IPNMLDocumentEnumerator

        Private _enumerator As IPNMLDocumentEnumerator

        Private _modified As PNMLDocumentTransformer


        Public Sub New(ByVal enumerator As IPNMLDocumentEnumerator, ByVal modified As PNMLDocumentTransformer)
            _enumerator = enumerator
            _modified = modified
        End Sub 'New


        Public ReadOnly Property Current() As PNMLDocument Implements IPNMLDocumentEnumerator.Current
            Get
                ' The transformer runs on every read of Current, not once per element, so reading
                ' Current twice calls it twice.
                Return _modified(_enumerator.Current)
            End Get
        End Property 'Current

        Public Function MoveNext() As Boolean Implements IPNMLDocumentEnumerator.MoveNext
            Return _enumerator.MoveNext()
        End Function 'MoveNext


        Public Sub Reset() Implements IPNMLDocumentEnumerator.Reset
            _enumerator.Reset()
        End Sub 'Reset

    End Class 'PNMLDocumentMapper

    ''' <summary>
    ''' Concatenates two enumerators by switching _current from the first to the second once the
    ''' first is exhausted.
    ''' </summary>
    Private Class PNMLDocumentTwoEnumerators

        Implements IPNMLDocumentEnumerator

        Dim _first As IPNMLDocumentEnumerator

        Dim _second As IPNMLDocumentEnumerator

        Dim _current As IPNMLDocumentEnumerator


        Public Sub New(ByVal first As IPNMLDocumentEnumerator, ByVal second As IPNMLDocumentEnumerator)
            _first = first
            _second = second
            _current = _first
        End Sub 'New


        Public ReadOnly Property Current() As PNMLDocument Implements IPNMLDocumentEnumerator.Current
            Get
                Return _current.Current
            End Get
        End Property 'Current

        ''' <summary>
        ''' When the first runs out, the same call moves on to the second, so an empty first yields
        ''' the second's elements directly; after the second is exhausted it keeps returning False
        ''' because _current is no longer _first.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IPNMLDocumentEnumerator.MoveNext
            If _current.MoveNext() Then Return True
            If _current Is _first Then
                _current = _second
                Return _current.MoveNext()
            End If
            Return False
        End Function 'MoveNext


        ''' <summary>
        ''' Both sources are rewound and reading restarts with the first.
        ''' </summary>
        Public Sub Reset() Implements IPNMLDocumentEnumerator.Reset
            _first.Reset()
            _second.Reset()
            _current = _first
        End Sub 'Reset

    End Class 'PNMLDocumentTwoEnumerators

End Class 'PNMLDocumentEnumerable
#End Region 'Converting Enumerable
End Namespace
