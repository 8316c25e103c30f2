' Provides PNMLHalfFiring collections that share one ArrayList held by PNMLHalfFiringSequence,
' whose Add skips Nothing and deleted half firings. PNMLHalfFirings adds set behaviour,
' PNMLHalfFiringStack removes from the end, and PNMLHalfFiringUpStack keeps a cursor so that
' undone half firings can be redone until the next Add. Bulk operations and Clone call the
' overridable Add and Remove, so every subclass keeps its own rules for them. The abstract base
' PNMLHalfFiringEnumerable offers lazy Only, WithAll and AndThen views, each built on an
' enumerator taken when the view is created.
Imports System.Collections


Namespace PNML.Collections
    Public Class PNMLHalfFirings
        Inherits PNMLHalfFiringSequence

        ' implementation of a set class that is subclassed from the 
        ' PNMLHalfFiringSequence class

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub Add(ByVal value As PNMLHalfFiring)
            ' does not add the argument if it is already in the collection
            If Not Contains(value) Then
                ' The base Add still applies its own Nothing and Deleted checks after this
                ' membership test.
                MyBase.Add(value)
            End If
        End Sub


    End Class


    ''' <summary>
    ''' An undoable stack of half firings. The field current is a cursor into list. Pop and Unpop
    ''' move only the cursor; a later Add discards the entries at or above it.
    ''' </summary>
    Public Class PNMLHalfFiringUpStack
        Inherits PNMLHalfFiringSequence
        Implements IPNMLHalfFiringUpStack

        ''' <summary>
        ''' The number of entries below the cursor, always between 0 and list.Count. After four adds
        ''' it is 4. Two Pops return the fourth and then the third half firing and leave it at 2. An
        ''' Unpop then returns the third again and sets it to 3.
        ''' </summary>
        Dim current As Integer

        Public Sub New()
            MyBase.New()
            current = 0
        End Sub

        Public Overrides Sub Add(ByVal value As PNMLHalfFiring)
            ' Entries are removed from the end downward so lower indices keep their meaning.
            ' Example: with 4 entries and current 1, indices 3, 2 and 1 go, leaving 1 before the
            ' append.
            Dim i As Integer
            ' always pushes the new half firing at the top of the up stack
            For i = list.Count - 1 To current Step -1
                ' Calling RemoveAt instead of the overridden Remove keeps current unchanged while
                ' the entries above it are dropped.
                RemoveAt(i)    ' for hiding the parent implementation
            Next
            ' A Nothing or deleted value is not appended, yet the truncation above has already
            ' happened.
            MyBase.Add(value)   ' for hiding the parent implementation
            ' Moving the cursor to the end makes the new half firing the next one Pop returns, and
            ' leaves nothing to Unpop.
            current = list.Count
        End Sub

        Public Function Pop() As PNMLHalfFiring Implements IPNMLHalfFiringStack.Pop
            ' Nothing comes back when no entry lies below the cursor.
            If IsEmpty() OrElse current <= 0 Then Return Nothing
            current -= 1
            Return CType(list(current), PNMLHalfFiring)
        End Function

        Public Function Unpop() As PNMLHalfFiring Implements IPNMLHalfFiringUpStack.Unpop
            ' There is nothing to redo when the cursor is already at the end, as it is after any
            ' Add.
            If IsEmpty() OrElse current >= list.Count Then Return Nothing
            current += 1
            ' The entry returned is list(old current), the one the last Pop returned: with current
            ' 0 after undoing everything, Unpop yields the first half firing and sets current to
            ' 1.
            Return CType(list(current - 1), PNMLHalfFiring)
        End Function

        ' Removing an entry below the cursor moves the cursor down.
        Public Overrides Sub Remove(ByVal value As PNMLHalfFiring)
            ' IndexOf and the base Remove both act on the first occurrence, so the cursor follows
            ' the entry really deleted. Example: with four entries and current 3, removing the
            ' second sets current to 2, so the next Pop still returns the same half firing as
            ' before.
            Dim i As Integer = list.IndexOf(value)
            If i >= 0 AndAlso i < current Then current -= 1
            MyBase.Remove(value)
        End Sub

    End Class

    Public Class PNMLHalfFiringStack
        Inherits PNMLHalfFiringSequence
        Implements IPNMLHalfFiringStack

        Public Sub New()
            MyBase.New()
        End Sub


        Public Function Pop() As PNMLHalfFiring Implements IPNMLHalfFiringStack.Pop
            ' Entries are appended at the end, so Pop gives the newest half firing, or Nothing
            ' when the stack is empty.
            If IsEmpty() Then Return Nothing
            Dim n As Integer = list.Count - 1
            Dim i As PNMLHalfFiring = CType(list(n), PNMLHalfFiring)
            ' Removal by index takes the last slot even if an equal half firing appears earlier.
            RemoveAt(n)
            Return i
        End Function


    End Class


    Public Class PNMLHalfFiringSequence
        Inherits PNMLHalfFiringEnumerable
        Implements IPNMLHalfFiringsCountable

        ' implementation of a sequence of PNMLHalfFirings

        Private m_list As New ArrayList
        ''' <summary>
        ''' The subclasses and the nested enumerator all work on this one ArrayList.
        ''' </summary>
        Protected Friend ReadOnly Property list() As ArrayList
            Get
                Return m_list
            End Get
        End Property

        Public Overridable Overloads Sub Add(ByVal value As PNMLHalfFiring) Implements IPNMLHalfFiringsCountable.Add
            ' Repeated values are accepted here; PNMLHalfFirings is the subclass that filters
            ' them.
            If value Is Nothing OrElse value.Deleted Then Return
            list.Add(value)
        End Sub

        'When this sequence is emptied, it is simply cleared
        Public Sub Emptied(ByVal value As PNMLHalfFiring) Implements IPNMLHalfFiringsCountable.gotEmptied
            ' The value passed in is ignored and every entry is cleared.
            Me.Clear()
        End Sub

        Public Overridable Overloads Sub Remove(ByVal value As PNMLHalfFiring) Implements IPNMLHalfFiringsCountable.Remove
            ' ArrayList.Remove deletes the first equal entry and leaves the list unchanged when
            ' there is none.
            list.Remove(value)
        End Sub

        Protected Friend Overloads Sub RemoveAt(ByVal i As Integer)
            list.RemoveAt(i)
        End Sub

        Public ReadOnly Property One() As PNMLHalfFiring Implements IPNMLHalfFiringsCountable.One
            Get
                ' Returns the first half firing GetEnumerator yields, or Nothing for an empty
                ' sequence.
                For Each t As PNMLHalfFiring In Me
                    Return t
                Next
                Return Nothing
            End Get
        End Property

        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLHalfFiring Implements IPNMLHalfFiringsCountable.Any
            Select Case list.Count
                Case 0
                    Return Nothing
                Case 1
                    Return CType(list(0), PNMLHalfFiring)
                Case Else
                    ' Example: with 5 half firings, a draw of 0.3 gives Floor(1.5) = 1, the second
                    ' entry; with 0 or 1 entries no draw is made.
                    Dim i As Integer = Math.Floor(gen.NextDouble * list.Count)
                    Return CType(list(i), PNMLHalfFiring)
            End Select
        End Function


        Public Function Contains(ByVal value As PNMLHalfFiring) As Boolean Implements IPNMLHalfFiringsCountable.Contains
            Return list.Contains(value)
        End Function

        Public Function IsEmpty() As Boolean Implements IPNMLHalfFiringsCountable.IsEmpty
            Return list.Count = 0
        End Function

        Public Function IsSingleton() As Boolean Implements IPNMLHalfFiringsCountable.IsSingleton
            Return list.Count = 1
        End Function

        Public Function Count() As Integer Implements IPNMLHalfFiringsCountable.Count
            Return list.Count
        End Function

        Public Overloads Sub AddRange(ByVal items As IPNMLHalfFiringEnumerable) Implements IPNMLHalfFiringsCountable.AddRange
            Dim i As PNMLHalfFiring
            For Each i In items
                ' Goes through the overridable Add, so duplicate filtering in PNMLHalfFirings and
                ' cursor truncation in the up stack apply to each item.
                Add(i)
            Next
        End Sub

        Public Overloads Sub RemoveRange(ByVal items As IPNMLHalfFiringEnumerable) Implements IPNMLHalfFiringsCountable.RemoveRange
            Dim i As PNMLHalfFiring
            For Each i In items
                ' items must be a different collection from this one, because removing from the
                ' list invalidates its own ArrayList enumerator. On an up stack each item also
                ' shifts the cursor where needed.
                Remove(i)
            Next
        End Sub

        Public Function Clone() As PNMLHalfFirings Implements IPNMLHalfFiringsCountable.Clone
            Clone = New PNMLHalfFirings
            ' The result is always a set, so repeated entries appear once: A, B, A clones to A, B.
            Clone.AddRange(Me)
        End Function

        Public Overridable Overloads Sub Clear() Implements IPNMLHalfFiringsCountable.Clear
            list.Clear()
        End Sub

        Public Overrides Function GetEnumerator() As IPNMLHalfFiringEnumerator
            ' A new enumerator is made for each call, starting at the first entry of the live
            ' list.
            Return New PNMLHalfFiringEnumeratorFromElements(Me)
        End Function

        Private Class PNMLHalfFiringEnumeratorFromElements
            Implements IPNMLHalfFiringEnumerator
            ' enumerates halffirings in the list

            Private uEnumerator As IEnumerator

            Sub New(ByVal nodes As PNMLHalfFiringSequence)
                ' The enumerator reads the sequence's list directly; modifying it mid-walk makes
                ' the ArrayList enumerator fail.
                uEnumerator = nodes.list.GetEnumerator
            End Sub

            Public Overridable Function MoveNext() As Boolean Implements IPNMLHalfFiringEnumerator.MoveNext
                Return uEnumerator.MoveNext
            End Function

            Public Sub Reset() Implements IPNMLHalfFiringEnumerator.Reset
                uEnumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As PNMLHalfFiring Implements IPNMLHalfFiringEnumerator.Current
                Get
                    Return CType(uEnumerator.Current, PNMLHalfFiring)
                End Get
            End Property
        End Class
    End Class

    Public MustInherit Class PNMLHalfFiringEnumerable
        Implements IPNMLHalfFiringEnumerable

        ' this class provides the following methods expressed in a declarative style:
        ' - PNMLHalfFiringEnumerable Only(PNMLHalfFiringPredicate crit)
        ' - PNMLHalfFiringEnumerable WithAll(PNMLHalfFiringTransformer modified) 
        ' - PNMLHalfFiringEnumerable AndThen(IPNMLHalfFiringEnumerable another)  

        Public MustOverride Function GetEnumerator() As IPNMLHalfFiringEnumerator Implements IPNMLHalfFiringEnumerable.GetEnumerator

        Public Function Only(ByVal crit As PNMLHalfFiringPredicate) As PNMLHalfFiringEnumerable
            ' The predicate is evaluated lazily during MoveNext. The view always returns the same
            ' enumerator, so it is consumed by one walk unless Reset is used.
            Return New PNMLHalfFiringEnumerableFromEnumerator( _
               New PNMLHalfFiringSelector(GetEnumerator, crit))
        End Function

        Public Function WithAll(ByVal modified As PNMLHalfFiringTransformer) As PNMLHalfFiringEnumerable
            ' The transformer is called on each read of Current, and its result is not cached.
            Return New PNMLHalfFiringEnumerableFromEnumerator( _
               New PNMLHalfFiringMapper(GetEnumerator, modified))
        End Function

        Public Function AndThen(ByVal another As IPNMLHalfFiringEnumerable) As PNMLHalfFiringEnumerable
            ' Both enumerators are created now; the other collection is read only after this one
            ' is exhausted.
            Return New PNMLHalfFiringEnumerableFromEnumerator( _
               New PNMLHalfFiringTwoEnumerators(GetEnumerator, another.GetEnumerator))
        End Function

        Private Class PNMLHalfFiringEnumerableFromEnumerator
            Inherits PNMLHalfFiringEnumerable
            Private _enumerator As IPNMLHalfFiringEnumerator
            Public Sub New(ByVal enumerator As IPNMLHalfFiringEnumerator)
                MyBase.New()
                _enumerator = enumerator
            End Sub
            Public Overrides Function GetEnumerator() As IPNMLHalfFiringEnumerator
                Return _enumerator
            End Function
        End Class

        Private Class PNMLHalfFiringSelector
            ' enumerates the halffirings in a given enumator that satisfy the bool func in argument

            Implements IPNMLHalfFiringEnumerator
            Private _enumerator As IPNMLHalfFiringEnumerator
            Private _crit As PNMLHalfFiringPredicate
            Public Sub New(ByVal enumerator As IPNMLHalfFiringEnumerator, _
                           ByVal crit As PNMLHalfFiringPredicate)
                MyBase.New()
                _enumerator = enumerator
                _crit = crit
            End Sub
            Public ReadOnly Property Current As PNMLHalfFiring Implements IPNMLHalfFiringEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLHalfFiringEnumerator.MoveNext
                While _enumerator.MoveNext
                    ' Advances the source until crit accepts its current half firing, and returns
                    ' False when the source is exhausted.
                    If _crit(Me.Current) Then Return True
                End While
                Return False
            End Function
            Public Sub Reset() Implements IPNMLHalfFiringEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        Private Class PNMLHalfFiringMapper
            ' enumerates the modified nodes in a given enumator using the function in argument

            Implements IPNMLHalfFiringEnumerator
            Private _enumerator As IPNMLHalfFiringEnumerator
            Private _modified As PNMLHalfFiringTransformer
            Public Sub New(ByVal enumerator As IPNMLHalfFiringEnumerator, _
                           ByVal modified As PNMLHalfFiringTransformer)
                MyBase.New()
                _enumerator = enumerator
                _modified = modified
            End Sub
            Public ReadOnly Property Current As PNMLHalfFiring Implements IPNMLHalfFiringEnumerator.Current
                Get
                    ' Each read calls the transformer again, even at the same position.
                    Return _modified(_enumerator.Current)
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLHalfFiringEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLHalfFiringEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        Private Class PNMLHalfFiringTwoEnumerators
            Implements IPNMLHalfFiringEnumerator

            ' enumerates the nodes in the first enumator then those in the second
            Private _first, _second, _current As IPNMLHalfFiringEnumerator
            Public Sub New(ByVal first As IPNMLHalfFiringEnumerator, _
                           ByVal second As IPNMLHalfFiringEnumerator)
                MyBase.New()
                _first = first
                _second = second
                ' The first source is active until it runs out.
                _current = _first
            End Sub
            Public ReadOnly Property Current As PNMLHalfFiring Implements IPNMLHalfFiringEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLHalfFiringEnumerator.MoveNext
                If _current.MoveNext Then Return True
                ' Only the first source hands over, so exhausting the second ends the walk for
                ' good. Example: sources yielding X, Y and then Z give X, Y, Z, then False on
                ' every later call.
                If _current Is _first Then
                    _current = _second
                    Return _current.MoveNext()
                End If
                Return False
            End Function
            Public Sub Reset() Implements IPNMLHalfFiringEnumerator.Reset
                _first.Reset()
                _second.Reset()
                ' Both sources rewind and the first becomes active again, so the chain restarts
                ' from its beginning.
                _current = _first
            End Sub
        End Class
    End Class


End Namespace
