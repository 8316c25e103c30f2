' Provides PNMLCase collections over one ArrayList held by PNMLCaseSequence, which skips Nothing
' and deleted cases on Add. Each subclass changes only Add or Remove, or adds Pop: PNMLCases
' refuses duplicates, PNMLCaseStack pops from the end, and PNMLCaseUpStack moves a cursor so that
' popped cases can be restored. AddRange, RemoveRange and Clone call the overridable Add and
' Remove, so each subclass's rules also hold for bulk calls. PNMLCaseEnumerable, the base, builds
' lazy filtered, mapped and concatenated views around an enumerator taken at call time.
Imports System.Collections

Namespace PNML.Collections
    Public Class PNMLCases
        Inherits PNMLCaseSequence

        ' implementation of a set class that is subclassed from the 
        ' PNMLCaseSequence class

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub Add(ByVal value As PNMLCase)
            ' does not add the argument if it is already in the collection
            If Not Contains(value) Then
                ' MyBase.Add still skips Nothing and deleted cases, so both the set check and the
                ' base check apply.
                MyBase.Add(value)
            End If
        End Sub


    End Class


 

    ''' <summary>
    ''' An undoable stack. The field current is a cursor into list. Pop and Unpop only move the
    ''' cursor. Entries stay in the list until a later Add drops those at or above it.
    ''' </summary>
    Public Class PNMLCaseUpStack
        Inherits PNMLCaseSequence
        Implements IPNMLCaseUpStack

        ''' <summary>
        ''' Counts the entries below the cursor and ranges from 0 to list.Count. After adding A, B
        ''' and C it is 3. A Pop makes it 2 and returns C, and an Unpop makes it 3 again and returns
        ''' C.
        ''' </summary>
        Dim current As Integer

        Public Sub New()
            MyBase.New()
            current = 0
        End Sub

        Public Overrides Sub Add(ByVal value As PNMLCase)
            ' Entries are removed from the end downward so the indices still to visit stay valid.
            ' Example: with 5 entries and current 2, indices 4, 3 and 2 are removed, and the new
            ' case becomes the third entry.
            Dim i As Integer
            ' always pushes the new case at the top of the up stack
            For i = list.Count - 1 To current Step -1
                ' RemoveAt bypasses the overridden Remove, so the cursor is not decremented for
                ' each discarded entry.
                RemoveAt(i)    ' for hiding the parent implementation
            Next
            ' If MyBase.Add skips value because it is Nothing or deleted, the entries above the
            ' cursor are still gone and the cursor ends on the new top.
            MyBase.Add(value)   ' for hiding the parent implementation
            ' With the cursor on top, the next Pop returns the case just added and Unpop returns
            ' Nothing.
            current = list.Count
        End Sub

        Public Function Pop() As PNMLCase Implements IPNMLCaseStack.Pop
            ' Nothing comes back when no entry lies below the cursor.
            If IsEmpty() OrElse current <= 0 Then Return Nothing
            current -= 1
            Return CType(list(current), PNMLCase)
        End Function

        Public Function Unpop() As PNMLCase Implements IPNMLCaseUpStack.Unpop
            ' At the top, including straight after an Add, there is nothing left to redo.
            If IsEmpty() OrElse current >= list.Count Then Return Nothing
            current += 1
            ' Unpop returns the entry at the old cursor, which is the one the previous Pop
            ' returned: with A, B, C and current 1, Unpop gives B and sets current to 2.
            Return CType(list(current - 1), PNMLCase)
        End Function

        ' Removing an entry below the cursor moves the cursor down.
        Public Overrides Sub Remove(ByVal value As PNMLCase)
            ' IndexOf finds the first match, the same entry the base Remove deletes, so the cursor
            ' moves for the entry actually removed. Example: with A, B, C and current 2, removing
            ' A sets current to 1, and the next Pop still returns B.
            Dim i As Integer = list.IndexOf(value)
            If i >= 0 AndAlso i < current Then current -= 1
            MyBase.Remove(value)
        End Sub

    End Class

    Public Class PNMLCaseStack
        Inherits PNMLCaseSequence
        Implements IPNMLCaseStack

        Public Sub New()
            MyBase.New()
        End Sub


        Public Function Pop() As PNMLCase Implements IPNMLCaseStack.Pop
            ' Add appends at the end, so Pop takes the most recently added case; an empty stack
            ' gives Nothing.
            If IsEmpty() Then Return Nothing
            Dim n As Integer = list.Count - 1
            Dim i As PNMLCase = CType(list(n), PNMLCase)
            ' Removing by index takes the last entry itself, even when an equal case sits earlier
            ' in the list.
            RemoveAt(n)
            Return i
        End Function


    End Class

    Public Class PNMLCaseSequence
        Inherits PNMLCaseEnumerable
        Implements IPNMLCasesCountable

        ' implementation of a sequence of PNMLCases

        Private m_list As New ArrayList
        ''' <summary>
        ''' Subclasses and the nested enumerator all reach the same ArrayList through this property.
        ''' </summary>
        Protected Friend ReadOnly Property list() As ArrayList
            Get
                Return m_list
            End Get
        End Property

        Public Overridable Overloads Sub Add(ByVal value As PNMLCase) Implements IPNMLCasesCountable.Add
            ' Duplicates are allowed here; only PNMLCases refuses them.
            If value Is Nothing OrElse value.Deleted Then Return
            list.Add(value)
        End Sub

        'When this sequence is emptied, it is simply cleared
        Public Sub Emptied(ByVal value As PNMLCase) Implements IPNMLCasesCountable.gotEmptied
            ' The argument is not used; the whole sequence is cleared.
            Me.Clear()
        End Sub

        Public Overridable Overloads Sub Remove(ByVal value As PNMLCase) Implements IPNMLCasesCountable.Remove
            ' Only the first matching entry goes, and an absent value leaves the list unchanged.
            list.Remove(value)
        End Sub

        Protected Friend Overloads Sub RemoveAt(ByVal i As Integer)
            list.RemoveAt(i)
        End Sub

        Public ReadOnly Property One() As PNMLCase Implements IPNMLCasesCountable.One
            Get
                ' Goes through GetEnumerator, so it returns the first case in enumeration order,
                ' or Nothing when the sequence is empty.
                For Each t As PNMLCase In Me
                    Return t
                Next
                Return Nothing
            End Get
        End Property

        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLCase Implements IPNMLCasesCountable.Any
            Select Case list.Count
                Case 0
                    Return Nothing
                Case 1
                    Return CType(list(0), PNMLCase)
                Case Else
                    ' With 3 cases, a draw of 0.5 gives Floor(1.5) = 1, the second case; with 0 or
                    ' 1 cases gen is not used.
                    Dim i As Integer = Math.Floor(gen.NextDouble * list.Count)
                    Return CType(list(i), PNMLCase)
            End Select
        End Function


        Public Function Contains(ByVal value As PNMLCase) As Boolean Implements IPNMLCasesCountable.Contains
            Return list.Contains(value)
        End Function

        Public Function IsEmpty() As Boolean Implements IPNMLCasesCountable.IsEmpty
            Return list.Count = 0
        End Function

        Public Function IsSingleton() As Boolean Implements IPNMLCasesCountable.IsSingleton
            Return list.Count = 1
        End Function

        Public Function Count() As Integer Implements IPNMLCasesCountable.Count
            Return list.Count
        End Function

        Public Overloads Sub AddRange(ByVal items As IPNMLCaseEnumerable) Implements IPNMLCasesCountable.AddRange
            Dim i As PNMLCase
            ' Each item passes through the overridable Add, so a PNMLCases target skips duplicates
            ' and a PNMLCaseUpStack target first truncates above its cursor.
            For Each i In items
                Add(i)
            Next
        End Sub

        Public Overloads Sub RemoveRange(ByVal items As IPNMLCaseEnumerable) Implements IPNMLCasesCountable.RemoveRange
            Dim i As PNMLCase
            ' items must not enumerate this same sequence, because the ArrayList enumerator stops
            ' working once Remove changes the list. Each removal goes through the overridable
            ' Remove, so an up stack adjusts its cursor for each item.
            For Each i In items
                Remove(i)
            Next
        End Sub

        Public Function Clone() As PNMLCases Implements IPNMLCasesCountable.Clone
            ' The clone is always a PNMLCases, so duplicates collapse: a sequence A, A, B clones
            ' to A, B.
            Clone = New PNMLCases
            Clone.AddRange(Me)
        End Function

        Public Overridable Overloads Sub Clear() Implements IPNMLCasesCountable.Clear
            list.Clear()
        End Sub

        Public Overrides Function GetEnumerator() As IPNMLCaseEnumerator
            ' Each call makes a fresh enumerator over the live list, so repeated For Each loops
            ' each start at the first case.
            Return New PNMLCaseEnumeratorFromElements(Me)
        End Function

        Private Class PNMLCaseEnumeratorFromElements
            Implements IPNMLCaseEnumerator
            ' enumerates cases in the list

            Private uEnumerator As IEnumerator

            Sub New(ByVal nodes As PNMLCaseSequence)
                ' Reads the live list; changing the sequence during enumeration makes the
                ' ArrayList enumerator fail.
                uEnumerator = nodes.list.GetEnumerator
            End Sub

            Public Overridable Function MoveNext() As Boolean Implements IPNMLCaseEnumerator.MoveNext
                Return uEnumerator.MoveNext
            End Function

            Public Sub Reset() Implements IPNMLCaseEnumerator.Reset
                uEnumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As PNMLCase Implements IPNMLCaseEnumerator.Current
                Get
                    Return CType(uEnumerator.Current, PNMLCase)
                End Get
            End Property
        End Class
    End Class

    Public MustInherit Class PNMLCaseEnumerable
        Implements IPNMLCaseEnumerable

        ' this class provides the following methods expressed in a declarative style:
        ' - PNMLCaseEnumerable Only(PNMLCasePredicate crit)
        ' - PNMLCaseEnumerable WithAll(PNMLCaseTransformer modified) 
        ' - PNMLCaseEnumerable AndThen(IPNMLCaseEnumerable another)  

        Public MustOverride Function GetEnumerator() As IPNMLCaseEnumerator Implements IPNMLCaseEnumerable.GetEnumerator

        Public Function Only(ByVal crit As PNMLCasePredicate) As PNMLCaseEnumerable
            ' GetEnumerator is taken now, but crit runs only as MoveNext advances. The returned
            ' enumerable hands out that single enumerator, so it can be walked once unless Reset
            ' is called.
            Return New PNMLCaseEnumerableFromEnumerator( _
               New PNMLCaseSelector(GetEnumerator, crit))
        End Function

        Public Function WithAll(ByVal modified As PNMLCaseTransformer) As PNMLCaseEnumerable
            ' modified runs on every read of Current, not once per element, so reading Current
            ' twice calls it twice.
            Return New PNMLCaseEnumerableFromEnumerator( _
               New PNMLCaseMapper(GetEnumerator, modified))
        End Function

        Public Function AndThen(ByVal another As IPNMLCaseEnumerable) As PNMLCaseEnumerable
            ' Both enumerators are taken immediately; the second is used only after the first is
            ' exhausted.
            Return New PNMLCaseEnumerableFromEnumerator( _
               New PNMLCaseTwoEnumerators(GetEnumerator, another.GetEnumerator))
        End Function

        Private Class PNMLCaseEnumerableFromEnumerator
            Inherits PNMLCaseEnumerable
            Private _enumerator As IPNMLCaseEnumerator
            Public Sub New(ByVal enumerator As IPNMLCaseEnumerator)
                MyBase.New()
                _enumerator = enumerator
            End Sub
            Public Overrides Function GetEnumerator() As IPNMLCaseEnumerator
                Return _enumerator
            End Function
        End Class

        Private Class PNMLCaseSelector
            ' enumerates the cases in a given enumator that satisfy the bool func in argument

            Implements IPNMLCaseEnumerator
            Private _enumerator As IPNMLCaseEnumerator
            Private _crit As PNMLCasePredicate
            Public Sub New(ByVal enumerator As IPNMLCaseEnumerator, _
                           ByVal crit As PNMLCasePredicate)
                MyBase.New()
                _enumerator = enumerator
                _crit = crit
            End Sub
            Public ReadOnly Property Current As PNMLCase Implements IPNMLCaseEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLCaseEnumerator.MoveNext
                While _enumerator.MoveNext
                    ' Me.Current is the source's current case, so the predicate sees each case
                    ' once as the loop advances. The result is False once the source runs out.
                    If _crit(Me.Current) Then Return True
                End While
                Return False
            End Function
            Public Sub Reset() Implements IPNMLCaseEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        Private Class PNMLCaseMapper
            ' enumerates the modified nodes in a given enumator using the function in argument

            Implements IPNMLCaseEnumerator
            Private _enumerator As IPNMLCaseEnumerator
            Private _modified As PNMLCaseTransformer
            Public Sub New(ByVal enumerator As IPNMLCaseEnumerator, _
                           ByVal modified As PNMLCaseTransformer)
                MyBase.New()
                _enumerator = enumerator
                _modified = modified
            End Sub
            Public ReadOnly Property Current As PNMLCase Implements IPNMLCaseEnumerator.Current
                Get
                    ' The transformer runs on each read, and its result is not kept.
                    Return _modified(_enumerator.Current)
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLCaseEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLCaseEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        Private Class PNMLCaseTwoEnumerators
            Implements IPNMLCaseEnumerator

            ' enumerates the nodes in the first enumator then those in the second
            Private _first, _second, _current As IPNMLCaseEnumerator
            Public Sub New(ByVal first As IPNMLCaseEnumerator, _
                           ByVal second As IPNMLCaseEnumerator)
                MyBase.New()
                _first = first
                _second = second
                ' Enumeration starts on the first source.
                _current = _first
            End Sub
            Public ReadOnly Property Current As PNMLCase Implements IPNMLCaseEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLCaseEnumerator.MoveNext
                If _current.MoveNext Then Return True
                ' The switch happens at most once. When the first source runs out, MoveNext moves
                ' on to the second; when the second runs out too, it keeps returning False.
                ' Example: a first source yielding A and a second yielding B and C give A, B, C,
                ' then False.
                If _current Is _first Then
                    _current = _second
                    Return _current.MoveNext()
                End If
                Return False
            End Function
            Public Sub Reset() Implements IPNMLCaseEnumerator.Reset
                _first.Reset()
                _second.Reset()
                ' Resetting both sources and pointing back at the first lets the whole chain be
                ' walked again.
                _current = _first
            End Sub
        End Class
    End Class

End Namespace
