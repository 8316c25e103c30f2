' Provides arc collections: an abstract enumerable with lazy filtering, mapping and concatenation,
' plus list-backed sequences with set, undo-stack and stack behaviour. Only, WithAll and AndThen
' each take an enumerator from their source when called and wrap it, so no arc is tested or
' transformed until the result is enumerated. PNMLArcSequence stores arcs in an ArrayList behind
' an overridable Add, and AddRange and Clone go through that Add, so each subclass's insertion
' rule also governs bulk additions. PNMLArcUpStack keeps a cursor into its list, so popped arcs
' can be restored with Unpop until the next Add.
Imports System.Collections
Imports PNMLUtilities


Namespace PNML.Collections
Public MustInherit Class PNMLArcEnumerable
    Implements IPNMLArcEnumerable

''' <summary>
''' Returns the one enumerator it was built with on every call, so a second pass over a wrapped
''' enumerable resumes where the first stopped unless Reset is called.
''' </summary>
Private Class PNMLArcEnumerableFromEnumerator
	Inherits PNML.Collections.PNMLArcEnumerable
	Private _enumerator As IPNMLArcEnumerator

	Public Sub New(ByVal enumerator As IPNMLArcEnumerator)
		_enumerator = enumerator
	End Sub

	Public Overrides Function GetEnumerator() As IPNMLArcEnumerator
		Return _enumerator
	End Function
End Class

Private Class PNMLArcSelector
	Implements IPNMLArcEnumerator

	Public Sub New(ByVal enumerator As IPNMLArcEnumerator, ByVal crit As PNMLArcPredicate)
		_enumerator = enumerator
		_crit = crit
	End Sub
	Private _enumerator As IPNMLArcEnumerator
	Private _crit As PNMLArcPredicate

    Public ReadOnly Property Current() As PNML.PNMLArc Implements IPNMLArcEnumerator.Current
        Get
            Return _enumerator.Current
        End Get
    End Property

	Function MoveNext() As Boolean Implements IPNMLArcEnumerator.MoveNext
		' Skips arcs until the predicate accepts one, so Current then holds an accepted arc; when
		' the source runs out it returns False.
		While _enumerator.MoveNext()
            If _crit.Invoke(Me.Current) Then
				Return True
			End If
		End While
		Return False
	End Function

	Sub Reset() Implements IPNMLArcEnumerator.Reset
		_enumerator.Reset()
	End Sub
End Class

Private Class PNMLArcMapper
	Implements IPNMLArcEnumerator

	Public Sub New(ByVal enumerator As IPNMLArcEnumerator, ByVal modified As PNMLArcTransformer)
		_enumerator = enumerator
		_modified = modified
	End Sub
	Private _enumerator As IPNMLArcEnumerator
	Private _modified As PNMLArcTransformer

    Public ReadOnly Property Current() As PNML.PNMLArc Implements IPNMLArcEnumerator.Current
        Get
            ' The transformer runs on every read of Current, so reading Current twice calls the
            ' transformer twice.
            Return _modified.Invoke(_enumerator.Current)
        End Get
    End Property

	Function MoveNext() As Boolean Implements IPNMLArcEnumerator.MoveNext
		Return _enumerator.MoveNext()
	End Function

	Sub Reset() Implements IPNMLArcEnumerator.Reset
		_enumerator.Reset()
	End Sub
End Class

Private Class PNMLArcTwoEnumerators
	Implements IPNMLArcEnumerator

	Public Sub New(ByVal first As IPNMLArcEnumerator, ByVal second As IPNMLArcEnumerator)
		_first = first
		_second = second
		_current = _first
	End Sub
	Private _first As IPNMLArcEnumerator
	Private _second As IPNMLArcEnumerator
	Private _current As IPNMLArcEnumerator

    Public ReadOnly Property Current() As PNMLArc Implements IPNMLArcEnumerator.Current
        Get
            Return _current.Current
        End Get
    End Property

	Function MoveNext() As Boolean Implements IPNMLArcEnumerator.MoveNext
		' Switches to the second enumerator only once, when the first is exhausted; after that,
		' every call asks only the second enumerator.
		If _current.MoveNext Then
			Return True
		Else
			If _current Is _first Then
				_current = _second
				Return _current.MoveNext
			Else
				Return False
			End If
		End If
	End Function

	Sub Reset() Implements IPNMLArcEnumerator.Reset
		_first.Reset()
		_second.Reset()
		_current = _first
	End Sub
End Class

''' <summary>
''' Combinators chain, e.g. Only(p).WithAll(t) yields t applied to each arc that passes p, in source
''' order.
''' </summary>
Public Function Only(ByVal crit As PNMLArcPredicate) As PNMLArcEnumerable
	Return New PNMLArcEnumerableFromEnumerator(New PNMLArcSelector(Me.GetEnumerator(), crit))
End Function

Public Function WithAll(ByVal modified As PNMLArcTransformer) As PNMLArcEnumerable
	Return New PNMLArcEnumerableFromEnumerator(New PNMLArcMapper(Me.GetEnumerator(), modified))
End Function

Public Function AndThen(ByVal another As IPNMLArcEnumerable) As PNMLArcEnumerable
	Return New PNMLArcEnumerableFromEnumerator(New PNMLArcTwoEnumerators(Me.GetEnumerator(), another.GetEnumerator()))
End Function

Public MustOverride Function GetEnumerator() As IPNMLArcEnumerator Implements IPNMLArcEnumerable.GetEnumerator
End Class

Public Class PNMLArcSequence
	Inherits PNML.Collections.PNMLArcEnumerable
	Implements IPNMLArcsCountable

Private Class PNMLArcEnumeratorFromElements
	Implements IPNMLArcEnumerator

	Private uEnumerator As System.Collections.IEnumerator

	Public Sub New(ByVal nodes As PNMLArcSequence)
		' Wraps the ArrayList's own enumerator, which throws InvalidOperationException if the list
		' changes during enumeration, so loops must not Add or Remove on the same sequence.
		uEnumerator = nodes.list.GetEnumerator()
	End Sub

	Overridable Function MoveNext() As Boolean Implements IPNMLArcEnumerator.MoveNext
		Return uEnumerator.MoveNext()
	End Function

	Sub Reset() Implements IPNMLArcEnumerator.Reset
		uEnumerator.Reset()
	End Sub

    Public ReadOnly Property Current() As PNML.PNMLArc Implements IPNMLArcEnumerator.Current
        Get
            Return CType(uEnumerator.Current, PNML.PNMLArc)
        End Get
    End Property
End Class
Public Sub New()
	_list = New ArrayList()
End Sub

Private _list As ArrayList

Protected Friend ReadOnly Property list() As ArrayList
    Get
        Return _list
    End Get
End Property

Overridable Sub Add(ByVal value As PNMLArc) Implements IPNMLArcsCountable.Add
	' Nothing and arcs reporting Deleted are silently dropped, so Count can be less than the
	' number of Add calls.
	If value Is Nothing Then
		Return
	End If
	If value.Deleted() Then
		Return
	End If
	list.Add(value)
End Sub

Overridable Sub Remove(ByVal value As PNMLArc) Implements IPNMLArcsCountable.Remove
	' ArrayList.Remove deletes only the first equal entry and does nothing if there is none.
	list.Remove(value)
End Sub

REM internal sub RemoveAt for inherited collection
Protected Friend Sub RemoveAt(ByVal i As Integer)
    list.RemoveAt(i)
End Sub

Public ReadOnly Property One() As PNMLArc Implements IPNMLArcsCountable.One
    Get
        Dim arc As PNMLArc
        Dim enumerator As IPNMLArcEnumerator = GetEnumerator()
        ' Returns the first arc in enumeration order, or Nothing when the sequence is empty.
        While (enumerator.MoveNext())
            arc = enumerator.Current
            Return arc
        End While
        Return Nothing
    End Get
End Property

Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLArc Implements IPNMLArcsCountable.Any
    Select Case list.Count
        Case 0
            Return Nothing
        Case 1
            Return CType(list(0), PNMLArc)
        Case Else
            ' If NextDouble returns a value in [0, 1), the product stays below Count, e.g. Count 4
            ' and 0.6 give Floor(2.4) = 2; the single-element case never calls the generator.
            Dim k As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
            Return CType(list(k), PNMLArc)
    End Select
End Function

Public Function Contains(ByVal value As PNMLArc) As Boolean Implements IPNMLArcsCountable.Contains
    Return list.Contains(value)
End Function

Public Function IsEmpty() As Boolean Implements IPNMLArcsCountable.IsEmpty
    Return list.Count = 0
End Function

Public Function IsSingleton() As Boolean Implements IPNMLArcsCountable.IsSingleton
    Return list.Count = 1
End Function

Public Function Count() As Integer Implements IPNMLArcsCountable.Count
    Return list.Count
End Function

Public Sub AddRange(ByVal items As IPNMLArcEnumerable) Implements IPNMLArcsCountable.AddRange
    Dim arc As PNMLArc
    Dim enumerator As IPNMLArcEnumerator = items.GetEnumerator()
    While (enumerator.MoveNext())
        arc = enumerator.Current
        ' Goes through the overridable Add, so a PNMLArcs target skips duplicates and every target
        ' skips Nothing and deleted arcs.
        Add(arc)
    End While
End Sub

Public Sub RemoveRange(ByVal items As IPNMLArcEnumerable) Implements IPNMLArcsCountable.RemoveRange
    Dim arc As PNMLArc
    Dim enumerator As IPNMLArcEnumerator = items.GetEnumerator()
    While (enumerator.MoveNext())
        arc = enumerator.Current
        Remove(arc)
    End While
End Sub

Public Function Clone() As PNMLArcs Implements IPNMLArcsCountable.Clone
    ' The copy is always a PNMLArcs, whatever the runtime type of this sequence, so duplicate arcs
    ' collapse to one and a stack cursor is not carried over.
    Dim res As New PNMLArcs()
    res.AddRange(Me)
    Return res
End Function

Public Overridable Overloads Sub Clear() Implements IPNMLArcsCountable.Clear
    list.Clear()
End Sub

Public Overloads Overrides Function GetEnumerator() As IPNMLArcEnumerator
    Return New PNMLArcEnumeratorFromElements(Me)
End Function

End Class


Public Class PNMLArcs
	Inherits PNML.Collections.PNMLArcSequence

    Public Overrides Sub Add(ByVal value As PNMLArc)
        ' Membership uses ArrayList.Contains, i.e. Equals on the arcs, which makes this a set that
        ' keeps insertion order.
        If Me.Contains(value) Then Return
        MyBase.Add(value)
    End Sub
End Class

Public Class PNMLArcUpStack
	Inherits PNML.Collections.PNMLArcSequence
	Implements IPNMLArcUpStack

    ''' <summary>
    ''' Entries below the cursor form the live stack; entries at or above it are popped arcs that
    ''' Unpop can restore.
    ''' </summary>
    Dim current As Integer = 0

    Public Overrides Sub Add(ByVal value As PNMLArc)
        ' Discards popped entries first. Example: a,b,c with cursor 1 after two Pops becomes a,d
        ' with cursor 2 when d is added. The truncation and cursor update happen even when the
        ' base Add rejects the value.
        For i As Integer = list.Count - 1 To current Step -1
            RemoveAt(i)
        Next
        MyBase.Add(value)
        current = list.Count
    End Sub

    Public Function Pop() As PNMLArc Implements IPNMLArcStack.Pop
        ' Only moves the cursor down; the arc stays in the list for Unpop.
        If IsEmpty() OrElse current <= 0 Then
            Return Nothing
        Else
            current -= 1
            Return CType(list(current), PNMLArc)
        End If
    End Function

    Public Function Unpop() As PNMLArc Implements IPNMLArcUpStack.Unpop
        ' Returns Nothing when no popped arc remains above the cursor.
        If IsEmpty() OrElse current >= list.Count Then
            Return Nothing
        Else
            Dim elem As PNMLArc = CType(list(current), PNMLArc)
            current += 1
            Return elem
        End If
    End Function

    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLArc)
        ' IndexOf finds the same first occurrence that the base Remove deletes, so the cursor
        ' adjustment matches the entry actually removed.
        Dim i As Integer = list.IndexOf(value)
        If i >= 0 AndAlso i < current Then current -= 1
        MyBase.Remove(value)
    End Sub

End Class


Public Class PNMLArcStack
	Inherits PNML.Collections.PNMLArcSequence
	Implements IPNMLArcStack

    Public Function Pop() As PNMLArc Implements IPNMLArcStack.Pop
        If IsEmpty() Then
            Return Nothing
        Else
            ' The list end is the stack top, and the arc is removed from the list, so unlike
            ' PNMLArcUpStack it cannot be restored.
            Dim pos As Integer = list.Count - 1
            Dim elem As PNMLArc = CType(list(pos), PNMLArc)
            RemoveAt(pos)
            Return elem
        End If
    End Function

End Class

End Namespace
