' Defines the collection types used across the Petri-net model: growable sequences of objects,
' page place arcs and pages, plus a bag that counts places. Each element kind repeats one pattern:
' an abstract enumerable offers lazy Only/WithAll/AndThen views, and an ArrayList-backed sequence
' class derives from it. A duplicate-free set, a plain stack and a cursor-based undo/redo stack
' derive from the sequence. Every mutation in the sequence layer goes through the overridable Add
' and Remove, so each subclass's rules also apply to AddRange and RemoveRange. The place bag keeps
' a Hashtable of positive counts alongside a running total that SetCount keeps in step.
Option Strict On

Imports PNMLUtilities

Namespace PNML.Collections

#Region "Helpers"
 
#Region " Helpers for accepting a sequence of objects "
 
  ''' <summary>
  ''' Base for any sequence of PNMLObject that can hand out an enumerator; subclasses supply
  ''' GetEnumerator and inherit the chaining operations. Each chaining call asks for one enumerator
  ''' at the moment it runs and wraps it, so no elements are read until the result is enumerated.
  ''' </summary>
  Public MustInherit Class PNMLObjectEnumerable
    Implements IPNMLObjectEnumerable
  
    Public MustOverride Function GetEnumerator() As IPNMLObjectEnumerator _
        Implements IPNMLObjectEnumerable.GetEnumerator

    Public Sub New()
    End Sub
    
    ''' <summary>
    ''' Lazy filter: elements for which crit returns False are skipped during enumeration, and crit
    ''' runs once per element each time MoveNext reaches it.
    ''' </summary>
    Public Function Only(ByVal crit As PNMLObjectPredicate) As PNMLObjectEnumerable
      Return New PNMLObjectEnumerableFromEnumerator _
             (New PNMLObjectSelector(GetEnumerator(), crit))
    End Function

    ''' <summary>
    ''' Lazy map: the transformer is applied when Current is read, not when the view is built, so
    ''' the source sequence itself is left unchanged.
    ''' </summary>
    Public Function WithAll(ByVal modified As PNMLObjectTransformer) As PNMLObjectEnumerable
      Return New PNMLObjectEnumerableFromEnumerator _
             (New PNMLObjectMapper(GetEnumerator(), modified))
    End Function

    ''' <summary>
    ''' Lazy concatenation: all elements of this sequence, then all of another, with no
    ''' de-duplication between the two.
    ''' </summary>
    Public Function AndThen(ByVal another As IPNMLObjectEnumerable) As PNMLObjectEnumerable
      Return New PNMLObjectEnumerableFromEnumerator _
             (New PNMLObjectTwoEnumerators(GetEnumerator(), another.GetEnumerator()))
    End Function

    ''' <summary>
    ''' Adapts one already-created enumerator to the enumerable shape so the chaining calls can be
    ''' stacked, for example seq.Only(a).WithAll(b).
    ''' </summary>
    Private Class PNMLObjectEnumerableFromEnumerator
      Inherits PNMLObjectEnumerable

      Private _enumerator As IPNMLObjectEnumerator

      Public Sub New(ByVal enumerator As IPNMLObjectEnumerator)
        _enumerator = enumerator
      End Sub

      ''' <summary>
      ''' Returns the same enumerator instance on every call, so a chained view is consumed by one
      ''' pass; walking it again needs that enumerator to be Reset.
      ''' </summary>
      Public Overrides Function GetEnumerator() As IPNMLObjectEnumerator
        Return _enumerator
      End Function

    End Class ' PNMLObjectEnumerableFromEnumerator class

    ''' <summary>
    ''' Enumerator that forwards only the source elements accepted by the predicate; Current simply
    ''' reads the source, which already points at an accepted element after a True MoveNext.
    ''' </summary>
    Private Class PNMLObjectSelector
      Implements IPNMLObjectEnumerator

      Private _enumerator As IPNMLObjectEnumerator
      Private _crit As PNMLObjectPredicate

      Public Sub New(ByVal enumerator As IPNMLObjectEnumerator, ByVal crit As PNMLObjectPredicate)
        _enumerator = enumerator
        _crit = crit
      End Sub

      Public ReadOnly Property Current() As PNMLObject _
             Implements IPNMLObjectEnumerator.Current
        Get
          Return _enumerator.Current
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLObjectEnumerator.MoveNext
        ' Advances the source until crit accepts an element or the source ends; with sources [x,
        ' y, z] where only z passes, one call consumes all three and returns True on z.
        Do While _enumerator.MoveNext()
          If _crit.Invoke(Current) Then
            Return True
          End If
        Loop
        Return False
      End Function

      Public Sub Reset() Implements IPNMLObjectEnumerator.Reset
        _enumerator.Reset()
      End Sub

    End Class ' PNMLObjectSelector class

    ''' <summary>
    ''' Enumerator that passes MoveNext and Reset through and changes only what Current returns.
    ''' </summary>
    Private Class PNMLObjectMapper
      Implements IPNMLObjectEnumerator

      Private _enumerator As IPNMLObjectEnumerator
      Private _modified As PNMLObjectTransformer

      Public Sub New(ByVal enumerator As IPNMLObjectEnumerator, ByVal modified As PNMLObjectTransformer)
        _enumerator = enumerator
        _modified = modified
      End Sub

      Public ReadOnly Property Current() As PNMLObject _
             Implements IPNMLObjectEnumerator.Current
        Get
          ' The transformer runs on every read of Current, so reading Current twice for one
          ' element calls it twice and may yield two different objects.
          Return _modified.Invoke(_enumerator.Current)
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLObjectEnumerator.MoveNext
        Return _enumerator.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLObjectEnumerator.Reset
        _enumerator.Reset()
      End Sub

    End Class ' PNMLObjectMapper class

    ''' <summary>
    ''' Enumerator that walks first to its end and then switches to second; _current is whichever of
    ''' the two is active.
    ''' </summary>
    Private Class PNMLObjectTwoEnumerators
      Implements IPNMLObjectEnumerator

      Private _first As IPNMLObjectEnumerator
      Private _second As IPNMLObjectEnumerator
      Private _current As IPNMLObjectEnumerator

      Public Sub New(ByVal first As IPNMLObjectEnumerator, ByVal second As IPNMLObjectEnumerator)
        _first = first
        _second = second
        _current = _first
      End Sub

      Public ReadOnly Property Current() As PNMLObject _
             Implements IPNMLObjectEnumerator.Current
        Get
          Return _current.Current
        End Get
      End Property

      ''' <summary>
      ''' With first = [a] and second = [b]: calls 1 and 2 return a then, after first ends, switch
      ''' and return b; call 3 fails on second and, because _current is no longer first, returns
      ''' False without switching again.
      ''' </summary>
      Public Function MoveNext() As Boolean _
             Implements IPNMLObjectEnumerator.MoveNext
        If _current.MoveNext() Then
          Return True
        ElseIf Not _current Is _first Then
          Return False
        End If
        _current = _second
        Return _current.MoveNext()
      End Function

      ''' <summary>
      ''' Both halves are reset and first becomes active again, so a new pass replays first before
      ''' second.
      ''' </summary>
      Public Sub Reset() Implements IPNMLObjectEnumerator.Reset
        _first.Reset()
        _second.Reset()
        _current = _first
      End Sub

    End Class ' PNMLObjectTwoEnumerators class

  End Class '  PNMLObjectEnumerable class

#End Region ' Helpers for accepting a sequence of objects

#Region " Helpers for accepting a sequence of page place arcs "

  ''' <summary>
  ''' Same lazy Only/WithAll/AndThen scheme as the object version, typed for PNMLPagePlaceArc; each
  ''' chained view wraps one enumerator taken when the call is made and is single-pass.
  ''' </summary>
  Public MustInherit Class PNMLPagePlaceArcEnumerable
    Implements IPNMLPagePlaceArcEnumerable

    Public MustOverride Function GetEnumerator() As IPNMLPagePlaceArcEnumerator _
        Implements IPNMLPagePlaceArcEnumerable.GetEnumerator

    Public Sub New()
    End Sub

    Public Function Only(ByVal crit As PNMLPagePlaceArcPredicate) As PNMLPagePlaceArcEnumerable
      Return New PNMLPagePlaceArcEnumerableFromEnumerator _
             (New PNMLPagePlaceArcSelector(GetEnumerator(), crit))
    End Function

    Public Function WithAll(ByVal modified As PNMLPagePlaceArcTransformer) As PNMLPagePlaceArcEnumerable
      Return New PNMLPagePlaceArcEnumerableFromEnumerator _
             (New PNMLPagePlaceArcMapper(GetEnumerator(), modified))
    End Function

    Public Function AndThen(ByVal another As IPNMLPagePlaceArcEnumerable) As PNMLPagePlaceArcEnumerable
      Return New PNMLPagePlaceArcEnumerableFromEnumerator _
             (New PNMLPagePlaceArcTwoEnumerators(GetEnumerator(), another.GetEnumerator()))
    End Function

    ''' <summary>
    ''' Hands back its one stored enumerator on every call, so the chained arc view is consumed by a
    ''' single walk.
    ''' </summary>
    Private Class PNMLPagePlaceArcEnumerableFromEnumerator
      Inherits PNMLPagePlaceArcEnumerable

      Private _enumerator As IPNMLPagePlaceArcEnumerator

      Public Sub New(ByVal enumerator As IPNMLPagePlaceArcEnumerator)
        _enumerator = enumerator
      End Sub

      Public Overrides Function GetEnumerator() As IPNMLPagePlaceArcEnumerator
        Return _enumerator
      End Function

    End Class ' PNMLPagePlaceArcEnumerableFromEnumerator class

    Private Class PNMLPagePlaceArcSelector
      Implements IPNMLPagePlaceArcEnumerator

      Private _enumerator As IPNMLPagePlaceArcEnumerator
      Private _crit As PNMLPagePlaceArcPredicate

      Public Sub New(ByVal enumerator As IPNMLPagePlaceArcEnumerator, ByVal crit As PNMLPagePlaceArcPredicate)
        _enumerator = enumerator
        _crit = crit
      End Sub

      Public ReadOnly Property Current() As PNMLPagePlaceArc _
             Implements IPNMLPagePlaceArcEnumerator.Current
        Get
          Return _enumerator.Current
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLPagePlaceArcEnumerator.MoveNext
        ' Skips arcs rejected by the predicate; returns False only once the source is exhausted.
        Do While _enumerator.MoveNext()
          If _crit.Invoke(Current) Then
            Return True
          End If
        Loop
        Return False
      End Function

      Public Sub Reset() Implements IPNMLPagePlaceArcEnumerator.Reset
        _enumerator.Reset()
      End Sub

    End Class ' PNMLPagePlaceArcSelector class

    Private Class PNMLPagePlaceArcMapper
      Implements IPNMLPagePlaceArcEnumerator

      Private _enumerator As IPNMLPagePlaceArcEnumerator
      Private _modified As PNMLPagePlaceArcTransformer

      Public Sub New(ByVal enumerator As IPNMLPagePlaceArcEnumerator, ByVal modified As PNMLPagePlaceArcTransformer)
        _enumerator = enumerator
        _modified = modified
      End Sub

      Public ReadOnly Property Current() As PNMLPagePlaceArc _
             Implements IPNMLPagePlaceArcEnumerator.Current
        Get
          ' Transformer is invoked on each read of Current, not once per arc.
          Return _modified.Invoke(_enumerator.Current)
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLPagePlaceArcEnumerator.MoveNext
        Return _enumerator.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLPagePlaceArcEnumerator.Reset
        _enumerator.Reset()
      End Sub

    End Class ' PNMLPagePlaceArcMapper class

    Private Class PNMLPagePlaceArcTwoEnumerators
      Implements IPNMLPagePlaceArcEnumerator

      Private _first As IPNMLPagePlaceArcEnumerator
      Private _second As IPNMLPagePlaceArcEnumerator
      Private _current As IPNMLPagePlaceArcEnumerator

      Public Sub New(ByVal first As IPNMLPagePlaceArcEnumerator, ByVal second As IPNMLPagePlaceArcEnumerator)
        _first = first
        _second = second
        _current = _first
      End Sub

      Public ReadOnly Property Current() As PNMLPagePlaceArc _
             Implements IPNMLPagePlaceArcEnumerator.Current
        Get
          Return _current.Current
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLPagePlaceArcEnumerator.MoveNext
        ' Once _current has moved to the second enumerator, a failed MoveNext there ends the whole
        ' sequence.
        If _current.MoveNext() Then
          Return True
        ElseIf Not _current Is _first Then
          Return False
        End If
        _current = _second
        Return _current.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLPagePlaceArcEnumerator.Reset
        _first.Reset()
        _second.Reset()
        _current = _first
      End Sub

    End Class ' PNMLPagePlaceArcTwoEnumerators class

  End Class '  PNMLPagePlaceArcEnumerable class

#End Region ' Helpers for accepting a sequence of page place arcs

#Region " Helpers for accepting a sequence of pages "

  ''' <summary>
  ''' Page version of the same lazy filter, map and concatenation scheme; views built from it are
  ''' single-pass as well.
  ''' </summary>
  Public MustInherit Class PNMLPageEnumerable
    Implements IPNMLPageEnumerable

    Public MustOverride Function GetEnumerator() As IPNMLPageEnumerator _
        Implements IPNMLPageEnumerable.GetEnumerator

    Public Sub New()
    End Sub

    Public Function Only(ByVal crit As PNMLPagePredicate) As PNMLPageEnumerable
      Return New PNMLPageEnumerableFromEnumerator _
             (New PNMLPageSelector(GetEnumerator(), crit))
    End Function

    Public Function WithAll(ByVal modified As PNMLPageTransformer) As PNMLPageEnumerable
      Return New PNMLPageEnumerableFromEnumerator _
             (New PNMLPageMapper(GetEnumerator(), modified))
    End Function

    Public Function AndThen(ByVal another As IPNMLPageEnumerable) As PNMLPageEnumerable
      Return New PNMLPageEnumerableFromEnumerator _
             (New PNMLPageTwoEnumerators(GetEnumerator(), another.GetEnumerator()))
    End Function

    ''' <summary>
    ''' Returns the stored page enumerator itself, not a fresh one.
    ''' </summary>
    Private Class PNMLPageEnumerableFromEnumerator
      Inherits PNMLPageEnumerable

      Private _enumerator As IPNMLPageEnumerator

      Public Sub New(ByVal enumerator As IPNMLPageEnumerator)
        _enumerator = enumerator
      End Sub

      Public Overrides Function GetEnumerator() As IPNMLPageEnumerator
        Return _enumerator
      End Function

    End Class ' PNMLPageEnumerableFromEnumerator class

    Private Class PNMLPageSelector
      Implements IPNMLPageEnumerator

      Private _enumerator As IPNMLPageEnumerator
      Private _crit As PNMLPagePredicate

      Public Sub New(ByVal enumerator As IPNMLPageEnumerator, ByVal crit As PNMLPagePredicate)
        _enumerator = enumerator
        _crit = crit
      End Sub

      Public ReadOnly Property Current() As PNMLPage _
             Implements IPNMLPageEnumerator.Current
        Get
          Return _enumerator.Current
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLPageEnumerator.MoveNext
        ' Loops past pages rejected by crit; Current then reflects the accepted page.
        Do While _enumerator.MoveNext()
          If _crit.Invoke(Current) Then
            Return True
          End If
        Loop
        Return False
      End Function

      Public Sub Reset() Implements IPNMLPageEnumerator.Reset
        _enumerator.Reset()
      End Sub

    End Class ' PNMLPageSelector class

    Private Class PNMLPageMapper
      Implements IPNMLPageEnumerator

      Private _enumerator As IPNMLPageEnumerator
      Private _modified As PNMLPageTransformer

      Public Sub New(ByVal enumerator As IPNMLPageEnumerator, ByVal modified As PNMLPageTransformer)
        _enumerator = enumerator
        _modified = modified
      End Sub

      Public ReadOnly Property Current() As PNMLPage _
             Implements IPNMLPageEnumerator.Current
        Get
          Return _modified.Invoke(_enumerator.Current)
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLPageEnumerator.MoveNext
        Return _enumerator.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLPageEnumerator.Reset
        _enumerator.Reset()
      End Sub

    End Class ' PNMLPageMapper class

    Private Class PNMLPageTwoEnumerators
      Implements IPNMLPageEnumerator

      Private _first As IPNMLPageEnumerator
      Private _second As IPNMLPageEnumerator
      Private _current As IPNMLPageEnumerator

      Public Sub New(ByVal first As IPNMLPageEnumerator, ByVal second As IPNMLPageEnumerator)
        _first = first
        _second = second
        _current = _first
      End Sub

      Public ReadOnly Property Current() As PNMLPage _
             Implements IPNMLPageEnumerator.Current
        Get
          Return _current.Current
        End Get
      End Property

      Public Function MoveNext() As Boolean _
             Implements IPNMLPageEnumerator.MoveNext
        ' Pages of the first sequence come first; the switch to the second happens only once, when
        ' the first is exhausted.
        If _current.MoveNext() Then
          Return True
        ElseIf Not _current Is _first Then
          Return False
        End If
        _current = _second
        Return _current.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLPageEnumerator.Reset
        _first.Reset()
        _second.Reset()
        _current = _first
      End Sub

    End Class ' PNMLPageTwoEnumerators class

  End Class '  PNMLPageEnumerable class

#End Region ' Helpers for accepting a sequence of pages

#End Region ' Helpers

#Region "  Sequences of PNML objects"

  ''' <summary>
  ''' Set-like sequence: an object already present, by ArrayList.Contains and so by Equals, is not
  ''' added again, on top of the base class's refusal of Nothing and deleted objects.
  ''' </summary>
  Public Class PNMLObjects
    Inherits PNMLObjectSequence

    Public Sub New()
    End Sub

    Public Overrides Sub Add(ByVal value As PNMLObject)
      ' The membership test is a linear scan, so adding n objects one by one costs on the order of
      ' n squared comparisons.
      If Not Contains(value) Then
        MyBase.Add(value)
      End If
    End Sub

  End Class

#End Region

#Region "  Stacks of PNML objects"

  ''' <summary>
  ''' Last-in first-out stack over the base sequence; items are pushed with the inherited Add.
  ''' </summary>
  Public Class PNMLObjectStack
    Inherits PNMLObjectSequence
    Implements IPNMLObjectStack

    Public Sub New()
    End Sub

    Public Function Pop() As PNMLObject Implements IPNMLObjectStack.Pop
      ' Since the base Add never stores Nothing, a Nothing result from Pop means the stack was
      ' empty.
      If IsEmpty() Then
        Return Nothing
      End If
      ' The top is the last list entry; it is read before RemoveAt so that it can still be
      ' returned.
      Dim i As Integer = list.Count - 1
      Dim next_ As PNMLObject = CType(list(i), PNMLObject)
      RemoveAt(i)
      Return next_
    End Function

  End Class

  ''' <summary>
  ''' Undo/redo history: the list holds every entry and current is a cursor, with entries below it
  ''' considered done and those at or above it undone. For example with [a, b, c] and current 3, Pop
  ''' gives c (current 2), Pop gives b (current 1), Unpop gives b (current 2); Add(d) then drops c
  ''' and yields [a, b, d] with current 3.
  ''' </summary>
  Public Class PNMLObjectUpStack
    Inherits PNMLObjectSequence
    Implements IPNMLObjectUpStack

    ''' <summary>
    ''' Number of entries below the cursor; kept between 0 and the list count by the methods of this
    ''' class.
    ''' </summary>
    Private current As Integer = 0

    Public Sub New()
    End Sub

    Public Overrides Sub Add(ByVal value As PNMLObject)
      ' Entries at or above the cursor are removed before the new value is appended,
      ' walking downward so that the indices still to be removed do not shift.
      For i As Integer = (List.Count - 1) To current Step -1
        RemoveAt(i)
      Next
      ' Truncation happens even when the base Add then refuses a Nothing or deleted value, and the
      ' cursor is still moved to the end of the shortened list.
      MyBase.Add(value)
      ' Moving the cursor to the end makes every entry count as done, so nothing can be redone
      ' after a new Add.
      current = List.Count
    End Sub

    ''' <summary>
    ''' Moves the cursor down one and returns the entry it passes; nothing is removed, so Unpop can
    ''' bring it back.
    ''' </summary>
    Public Function Pop() As PNMLObject Implements IPNMLObjectStack.Pop
      If IsEmpty() OrElse current <= 0 Then
        Return Nothing
      End If
      current = current - 1
      Return CType(List(current), PNMLObject)
    End Function

    ''' <summary>
    ''' Moves the cursor up one and returns the entry just stepped over, which is the one the last
    ''' Pop returned; Nothing when the cursor is already at the top.
    ''' </summary>
    Public Function Unpop() As PNMLObject Implements IPNMLObjectUpStack.Unpop
      If IsEmpty() OrElse current >= List.Count Then
        Return Nothing
      End If
      current = current + 1
      Return CType(List(current - 1), PNMLObject)
    End Function

    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLObject)
      ' IndexOf finds the first match, the same entry that the base Remove deletes, so the cursor
      ' moves only when that entry sat below it.
      Dim i As Integer = List.IndexOf(value)
      If i >= 0 AndAlso i < current Then current -= 1
      MyBase.Remove(value)
    End Sub

  End Class

#End Region

#Region "  Base sequence of PNML objects"

  ''' <summary>
  ''' Base sequence for PNMLObject: an ArrayList in insertion order that allows duplicates and
  ''' refuses Nothing and deleted objects on Add, with counting, random picking, bulk add and
  ''' remove, and a copy into a duplicate-free PNMLObjects.
  ''' </summary>
  Public Class PNMLObjectSequence
    Inherits PNMLObjectEnumerable
    Implements IPNMLObjectsCountable

    ''' <summary>
    ''' Holds the elements as untyped references, so every read casts back to PNMLObject.
    ''' </summary>
    Private m_list As ArrayList

    Public Sub New()
      m_list = New ArrayList
    End Sub

    ''' <summary>
    ''' Exposed to subclasses and to code in the same assembly so the stacks can index and truncate
    ''' the list directly; the name ignores case, so list and List are the same member.
    ''' </summary>
    Protected Friend ReadOnly Property list() As ArrayList
      Get
        Return m_list
      End Get
    End Property

    ''' <summary>
    ''' Nothing and objects that report Deleted() are silently ignored, so the list only ever holds
    ''' live, non-null objects at the time they were added.
    ''' </summary>
    Public Overridable Sub Add(ByVal value As PNMLObject) Implements IPNMLObjectsCountable.Add
      If value Is Nothing Then
        Return
      End If
      If value.Deleted() Then
        Return
      End If
      list.Add(value)
    End Sub

    ''' <summary>
    ''' Removes the first equal entry only; a value not present is ignored, and a duplicate stays in
    ''' the list.
    ''' </summary>
    Public Overridable Sub Remove(ByVal value As PNMLObject) Implements IPNMLObjectsCountable.Remove
      list.Remove(value)
    End Sub

    Protected Friend Sub RemoveAt(ByVal i As Integer)
      list.RemoveAt(i)
    End Sub

    ''' <summary>
    ''' Returns the first element in list order, or Nothing when empty, by starting an enumeration
    ''' and leaving it at the first element.
    ''' </summary>
    Public ReadOnly Property One() As PNMLObject Implements IPNMLObjectsCountable.One
      Get
        Dim e As PNMLObject
        For Each e In Me
          Return e
        Next
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Picks an element uniformly at random; the empty and single-element cases return without
    ''' reading the generator, so they consume no random value.
    ''' </summary>
    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLObject Implements IPNMLObjectsCountable.Any
      Select Case list.Count
        Case 0
          Return Nothing
        Case 1
          Return CType(list(0), PNMLObject)
        Case Else
          ' The draw is expected in [0, 1), so the index runs from 0 to Count-1; with 4 elements a
          ' draw of 0.7 gives Floor(2.8) = 2.
          Dim i As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
          Return CType(list(i), PNMLObject)
      End Select
    End Function

    Public Function Contains(ByVal value As PNMLObject) As Boolean Implements IPNMLObjectsCountable.Contains
      Return list.Contains(value)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLObjectsCountable.IsEmpty
      Return list.Count = 0
    End Function

    Public Function IsSingleton() As Boolean Implements IPNMLObjectsCountable.IsSingleton
      Return list.Count = 1
    End Function

    Public Function Count() As Integer Implements IPNMLObjectsCountable.Count
      Return list.Count
    End Function

    ''' <summary>
    ''' Each element goes through the overridable Add, so a PNMLObjects target drops duplicates and
    ''' an up-stack truncates its redo part; items must not be this sequence itself, because
    ''' changing the ArrayList under its own enumerator throws.
    ''' </summary>
    Public Sub AddRange(ByVal items As IPNMLObjectEnumerable) Implements IPNMLObjectsCountable.AddRange
      Dim e As PNMLObject
      For Each e In items
        Add(e)
      Next
    End Sub

    ''' <summary>
    ''' Each element goes through the overridable Remove, removing one occurrence per enumerated
    ''' item; as with AddRange, passing this same sequence would change the list while it is being
    ''' enumerated.
    ''' </summary>
    Public Sub RemoveRange(ByVal items As IPNMLObjectEnumerable) Implements IPNMLObjectsCountable.RemoveRange
      Dim e As PNMLObject
      For Each e In items
        Remove(e)
      Next
    End Sub

    ''' <summary>
    ''' Builds a new duplicate-free PNMLObjects holding the same object references, so a list with a
    ''' repeated entry clones to a shorter one, and objects deleted since insertion are dropped.
    ''' </summary>
    Public Function Clone() As PNMLObjects Implements IPNMLObjectsCountable.Clone
      Dim result As New PNMLObjects
      result.AddRange(Me)
      Return result
    End Function

    Public Overridable Sub Clear() Implements IPNMLObjectsCountable.Clear
      list.Clear()
    End Sub

    ''' <summary>
    ''' Each call makes a new enumerator over the live list, so the sequence itself can be walked
    ''' many times, unlike the chained views.
    ''' </summary>
    Public Overrides Function GetEnumerator() As IPNMLObjectEnumerator
      Return New PNMLObjectEnumeratorFromElements(Me)
    End Function

    ''' <summary>
    ''' Typed wrapper around the ArrayList enumerator; changing the list while it is active makes
    ''' the next MoveNext throw.
    ''' </summary>
    Private Class PNMLObjectEnumeratorFromElements
      Implements IPNMLObjectEnumerator

      Private uEnumerator As IEnumerator

      Public Sub New(ByVal nodes As PNMLObjectSequence)
        uEnumerator = nodes.list.GetEnumerator()
      End Sub

      Public Overridable Function MoveNext() As Boolean Implements IPNMLObjectEnumerator.MoveNext
        Return uEnumerator.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLObjectEnumerator.Reset
        uEnumerator.Reset()
      End Sub

      Public ReadOnly Property Current() As PNMLObject _
             Implements IPNMLObjectEnumerator.Current
        Get
          Return CType(uEnumerator.Current, PNMLObject)
        End Get
      End Property
    End Class

  End Class

#End Region

#Region "  Sequences of page place arcs"

  ''' <summary>
  ''' Duplicate-free sequence of page place arcs; Add ignores an arc that is already present by
  ''' Equals.
  ''' </summary>
  Public Class PNMLPagePlaceArcs
    Inherits PNMLPagePlaceArcSequence

    Public Sub New()
    End Sub

    Public Overrides Sub Add(ByVal value As PNMLPagePlaceArc)
      If Not Contains(value) Then
        MyBase.Add(value)
      End If
    End Sub

  End Class

#End Region

#Region "  Stacks of page place arcs"

  ''' <summary>
  ''' Stack of arcs whose Pop removes and returns the last arc added, or Nothing when empty.
  ''' </summary>
  Public Class PNMLPagePlaceArcStack
    Inherits PNMLPagePlaceArcSequence
    Implements IPNMLPagePlaceArcStack

    Public Sub New()
    End Sub

    Public Function Pop() As PNMLPagePlaceArc Implements IPNMLPagePlaceArcStack.Pop
      If IsEmpty() Then
        Return Nothing
      End If
      ' Reads the top arc before removing it so it can still be returned.
      Dim i As Integer = list.Count - 1
      Dim next_ As PNMLPagePlaceArc = CType(list(i), PNMLPagePlaceArc)
      RemoveAt(i)
      Return next_
    End Function

  End Class

  ''' <summary>
  ''' Undo/redo stack of arcs using the same cursor rules as the object version: Pop and Unpop move
  ''' the cursor without removing arcs, and Add discards everything at or above the cursor.
  ''' </summary>
  Public Class PNMLPagePlaceArcUpStack
    Inherits PNMLPagePlaceArcSequence
    Implements IPNMLPagePlaceArcUpStack

    Private current As Integer = 0

    Public Sub New()
    End Sub

    Public Overrides Sub Add(ByVal value As PNMLPagePlaceArc)
      ' Removes from the top down to the cursor so the indices still to be removed stay valid.
      For i As Integer = (List.Count - 1) To current Step -1
        RemoveAt(i)
      Next
      MyBase.Add(value)
      current = List.Count
    End Sub

    Public Function Pop() As PNMLPagePlaceArc Implements IPNMLPagePlaceArcStack.Pop
      If IsEmpty() OrElse current <= 0 Then
        Return Nothing
      End If
      current = current - 1
      Return CType(List(current), PNMLPagePlaceArc)
    End Function

    Public Function Unpop() As PNMLPagePlaceArc Implements IPNMLPagePlaceArcUpStack.Unpop
      If IsEmpty() OrElse current >= List.Count Then
        Return Nothing
      End If
      current = current + 1
      Return CType(List(current - 1), PNMLPagePlaceArc)
    End Function

    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLPagePlaceArc)
      Dim i As Integer = List.IndexOf(value)
      ' The cursor drops only when the removed arc was below it, keeping it pointed at the same
      ' remaining arcs.
      If i >= 0 AndAlso i < current Then current -= 1
      MyBase.Remove(value)
    End Sub

  End Class

#End Region

#Region "  Base sequence of page place arcs"

  ''' <summary>
  ''' ArrayList-backed sequence of arcs with the same rules as the object sequence: insertion order,
  ''' duplicates allowed, Nothing and deleted arcs refused.
  ''' </summary>
  Public Class PNMLPagePlaceArcSequence
    Inherits PNMLPagePlaceArcEnumerable
    Implements IPNMLPagePlaceArcsCountable

    Private m_list As ArrayList

    Public Sub New()
      m_list = New ArrayList
    End Sub

    Protected Friend ReadOnly Property list() As ArrayList
      Get
        Return m_list
      End Get
    End Property

    ''' <summary>
    ''' Null and deleted arcs are skipped without error.
    ''' </summary>
    Public Overridable Sub Add(ByVal value As PNMLPagePlaceArc) Implements IPNMLPagePlaceArcsCountable.Add
      If value Is Nothing Then
        Return
      End If
      If value.Deleted() Then
        Return
      End If
      list.Add(value)
    End Sub

    Public Overridable Sub Remove(ByVal value As PNMLPagePlaceArc) Implements IPNMLPagePlaceArcsCountable.Remove
      list.Remove(value)
    End Sub

    Protected Friend Sub RemoveAt(ByVal i As Integer)
      list.RemoveAt(i)
    End Sub

    Public ReadOnly Property One() As PNMLPagePlaceArc Implements IPNMLPagePlaceArcsCountable.One
      Get
        Dim e As PNMLPagePlaceArc
        For Each e In Me
          Return e
        Next
        Return Nothing
      End Get
    End Property

    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLPagePlaceArc Implements IPNMLPagePlaceArcsCountable.Any
      Select Case list.Count
        Case 0
          Return Nothing
        Case 1
          Return CType(list(0), PNMLPagePlaceArc)
        Case Else
          ' Scales a draw in [0, 1) to an index from 0 to Count-1; with 3 arcs a draw of 0.5
          ' selects index 1.
          Dim i As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
          Return CType(list(i), PNMLPagePlaceArc)
      End Select
    End Function

    Public Function Contains(ByVal value As PNMLPagePlaceArc) As Boolean Implements IPNMLPagePlaceArcsCountable.Contains
      Return list.Contains(value)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLPagePlaceArcsCountable.IsEmpty
      Return list.Count = 0
    End Function

    Public Function IsSingleton() As Boolean Implements IPNMLPagePlaceArcsCountable.IsSingleton
      Return list.Count = 1
    End Function

    Public Function Count() As Integer Implements IPNMLPagePlaceArcsCountable.Count
      Return list.Count
    End Function

    Public Sub AddRange(ByVal items As IPNMLPagePlaceArcEnumerable) Implements IPNMLPagePlaceArcsCountable.AddRange
      Dim e As PNMLPagePlaceArc
      For Each e In items
        Add(e)
      Next
    End Sub

    Public Sub RemoveRange(ByVal items As IPNMLPagePlaceArcEnumerable) Implements IPNMLPagePlaceArcsCountable.RemoveRange
      Dim e As PNMLPagePlaceArc
      For Each e In items
        Remove(e)
      Next
    End Sub

    ''' <summary>
    ''' The copy is a PNMLPagePlaceArcs, so duplicate arcs collapse to one and the arcs themselves
    ''' are shared, not copied.
    ''' </summary>
    Public Function Clone() As PNMLPagePlaceArcs Implements IPNMLPagePlaceArcsCountable.Clone
      Dim result As New PNMLPagePlaceArcs
      result.AddRange(Me)
      Return result
    End Function

    Public Overridable Sub Clear() Implements IPNMLPagePlaceArcsCountable.Clear
      list.Clear()
    End Sub

    ''' <summary>
    ''' A new enumerator over the live list on each call, so the sequence can be enumerated
    ''' repeatedly.
    ''' </summary>
    Public Overrides Function GetEnumerator() As IPNMLPagePlaceArcEnumerator
      Return New PNMLPagePlaceArcEnumeratorFromElements(Me)
    End Function

    Private Class PNMLPagePlaceArcEnumeratorFromElements
      Implements IPNMLPagePlaceArcEnumerator

      Private uEnumerator As IEnumerator

      Public Sub New(ByVal nodes As PNMLPagePlaceArcSequence)
        uEnumerator = nodes.list.GetEnumerator()
      End Sub

      Public Overridable Function MoveNext() As Boolean Implements IPNMLPagePlaceArcEnumerator.MoveNext
        Return uEnumerator.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLPagePlaceArcEnumerator.Reset
        uEnumerator.Reset()
      End Sub

      Public ReadOnly Property Current() As PNMLPagePlaceArc _
             Implements IPNMLPagePlaceArcEnumerator.Current
        Get
          Return CType(uEnumerator.Current, PNMLPagePlaceArc)
        End Get
      End Property
    End Class

  End Class

#End Region

#Region "  Sequences of pages"

  ''' <summary>
  ''' Duplicate-free sequence of pages; a page already present by Equals is not added again.
  ''' </summary>
  Public Class PNMLPages
    Inherits PNMLPageSequence

    Public Sub New()
    End Sub

    Public Overrides Sub Add(ByVal value As PNMLPage)
      If Not Contains(value) Then
        MyBase.Add(value)
      End If
    End Sub

  End Class

#End Region

#Region "  Stacks of pages"

  ''' <summary>
  ''' Page stack; Pop removes and returns the most recently added page, or Nothing when empty.
  ''' </summary>
  Public Class PNMLPageStack
    Inherits PNMLPageSequence
    Implements IPNMLPageStack

    Public Sub New()
    End Sub

    Public Function Pop() As PNMLPage Implements IPNMLPageStack.Pop
      If IsEmpty() Then
        Return Nothing
      End If
      Dim i As Integer = list.Count - 1
      Dim next_ As PNMLPage = CType(list(i), PNMLPage)
      RemoveAt(i)
      Return next_
    End Function

  End Class

  ''' <summary>
  ''' Undo/redo history of pages with the same cursor rules: Add truncates above the cursor, Pop and
  ''' Unpop only move it.
  ''' </summary>
  Public Class PNMLPageUpStack
    Inherits PNMLPageSequence
    Implements IPNMLPageUpStack

    Private current As Integer = 0

    Public Sub New()
    End Sub

    Public Overrides Sub Add(ByVal value As PNMLPage)
      ' Deletes top down so earlier indices in the range do not shift before they are removed.
      For i As Integer = (List.Count - 1) To current Step -1
        RemoveAt(i)
      Next
      MyBase.Add(value)
      current = List.Count
    End Sub

    Public Function Pop() As PNMLPage Implements IPNMLPageStack.Pop
      If IsEmpty() OrElse current <= 0 Then
        Return Nothing
      End If
      current = current - 1
      Return CType(List(current), PNMLPage)
    End Function

    Public Function Unpop() As PNMLPage Implements IPNMLPageUpStack.Unpop
      If IsEmpty() OrElse current >= List.Count Then
        Return Nothing
      End If
      current = current + 1
      Return CType(List(current - 1), PNMLPage)
    End Function

    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLPage)
      Dim i As Integer = List.IndexOf(value)
      ' Adjusts the cursor before the base removal, while IndexOf can still find the page.
      If i >= 0 AndAlso i < current Then current -= 1
      MyBase.Remove(value)
    End Sub

  End Class

#End Region

#Region "  Base sequence of pages"

  ''' <summary>
  ''' ArrayList-backed page sequence: insertion order, duplicates allowed, Nothing and deleted pages
  ''' refused on Add.
  ''' </summary>
  Public Class PNMLPageSequence
    Inherits PNMLPageEnumerable
    Implements IPNMLPagesCountable

    Private m_list As ArrayList

    Public Sub New()
      m_list = New ArrayList
    End Sub

    Protected Friend ReadOnly Property list() As ArrayList
      Get
        Return m_list
      End Get
    End Property

    Public Overridable Sub Add(ByVal value As PNMLPage) Implements IPNMLPagesCountable.Add
      If value Is Nothing Then
        Return
      End If
      If value.Deleted() Then
        Return
      End If
      list.Add(value)
    End Sub

    Public Overridable Sub Remove(ByVal value As PNMLPage) Implements IPNMLPagesCountable.Remove
      list.Remove(value)
    End Sub

    Protected Friend Sub RemoveAt(ByVal i As Integer)
      list.RemoveAt(i)
    End Sub

    Public ReadOnly Property One() As PNMLPage Implements IPNMLPagesCountable.One
      Get
        Dim e As PNMLPage
        For Each e In Me
          Return e
        Next
        Return Nothing
      End Get
    End Property

    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLPage Implements IPNMLPagesCountable.Any
      Select Case list.Count
        Case 0
          Return Nothing
        Case 1
          Return CType(list(0), PNMLPage)
        Case Else
          ' Index from Floor(draw * Count); with 5 pages a draw of 0.99 gives index 4, the last
          ' page.
          Dim i As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
          Return CType(list(i), PNMLPage)
      End Select
    End Function

    Public Function Contains(ByVal value As PNMLPage) As Boolean Implements IPNMLPagesCountable.Contains
      Return list.Contains(value)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLPagesCountable.IsEmpty
      Return list.Count = 0
    End Function

    Public Function IsSingleton() As Boolean Implements IPNMLPagesCountable.IsSingleton
      Return list.Count = 1
    End Function

    Public Function Count() As Integer Implements IPNMLPagesCountable.Count
      Return list.Count
    End Function

    Public Sub AddRange(ByVal items As IPNMLPageEnumerable) Implements IPNMLPagesCountable.AddRange
      Dim e As PNMLPage
      For Each e In items
        Add(e)
      Next
    End Sub

    Public Sub RemoveRange(ByVal items As IPNMLPageEnumerable) Implements IPNMLPagesCountable.RemoveRange
      Dim e As PNMLPage
      For Each e In items
        Remove(e)
      Next
    End Sub

    ''' <summary>
    ''' Copies into a PNMLPages, collapsing duplicate pages while keeping the same page references.
    ''' </summary>
    Public Function Clone() As PNMLPages Implements IPNMLPagesCountable.Clone
      Dim result As New PNMLPages
      result.AddRange(Me)
      Return result
    End Function

    Public Overridable Sub Clear() Implements IPNMLPagesCountable.Clear
      list.Clear()
    End Sub

    Public Overrides Function GetEnumerator() As IPNMLPageEnumerator
      Return New PNMLPageEnumeratorFromElements(Me)
    End Function

    Private Class PNMLPageEnumeratorFromElements
      Implements IPNMLPageEnumerator

      Private uEnumerator As IEnumerator

      Public Sub New(ByVal nodes As PNMLPageSequence)
        uEnumerator = nodes.list.GetEnumerator()
      End Sub

      Public Overridable Function MoveNext() As Boolean Implements IPNMLPageEnumerator.MoveNext
        Return uEnumerator.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLPageEnumerator.Reset
        uEnumerator.Reset()
      End Sub

      Public ReadOnly Property Current() As PNMLPage _
             Implements IPNMLPageEnumerator.Current
        Get
          Return CType(uEnumerator.Current, PNMLPage)
        End Get
      End Property
    End Class

  End Class

#End Region

  ''' <summary>
  ''' Multiset of places: each place maps to a positive count, and a place whose count reaches zero
  ''' is removed from the table. _totalCount is kept equal to the sum of all counts by SetCount, the
  ''' only method that changes a count.
  ''' </summary>
  Public NotInheritable Class PNMLPlaceBag
    Implements IPNMLPlaceBag

    ''' <summary>
    ''' Maps each place to its count, stored boxed as Integer; zero counts are never kept.
    ''' </summary>
    Private _counts As Hashtable
    Private _totalCount As Integer

    Public Sub New()
      _counts = New Hashtable
      _totalCount = 0
    End Sub

#Region "  IPNMLPlaceBagRO METHODS"
    ''' <summary>
    ''' Checking the key count is enough because SetCount removes a place as soon as its count
    ''' reaches zero.
    ''' </summary>
    Public Function IsEmpty() As Boolean Implements IPNMLPlaceBagRO.IsEmpty
      Return _counts.Count = 0
    End Function

    ''' <summary>
    ''' Replaces the table rather than clearing it, so an enumerator already taken keeps walking the
    ''' old contents.
    ''' </summary>
    Public Sub Clear() Implements IPNMLPlaceBagWO.Clear
      _counts = New Hashtable
      _totalCount = 0
    End Sub

    Public ReadOnly Property TotalCount() As Integer _
           Implements IPNMLPlaceBagRO.TotalCount
      Get
        Return _totalCount
      End Get
    End Property

    ''' <summary>
    ''' A place that is absent, including one set to zero earlier, reports 0.
    ''' </summary>
    Public Function Count(ByVal elem As PNMLPlace) As Integer Implements IPNMLPlaceBagRO.Count
      If _counts.Contains(elem) Then
        Return CInt(_counts(elem))
      End If
      Return 0
    End Function

    ''' <summary>
    ''' Negative requests are treated as zero, and the total moves by the difference from the old
    ''' count; with p at 3, SetCount(p, 5) adds 2 to the total, then SetCount(p, -1) subtracts 5 and
    ''' removes p.
    ''' </summary>
    Public Sub SetCount(ByVal elem As PNMLPlace, ByVal n As Integer) Implements IPNMLPlaceBag.SetCount
      If n < 0 Then n = 0
      _totalCount = _totalCount + (n - Count(elem))
      If (n = 0) AndAlso _counts.Contains(elem) Then
        _counts.Remove(elem)
      End If
      If n > 0 Then
        _counts(elem) = n
      End If
    End Sub

    ''' <summary>
    ''' Adds the other bag's count for each place it contains to this bag's count; places only in
    ''' this bag are unchanged.
    ''' </summary>
    Public Sub AddBag(ByVal bag As IPNMLPlaceBagRO) Implements IPNMLPlaceBag.AddBag
      Dim e As PNMLPlace
      For Each e In bag
        SetCount(e, Count(e) + bag.Count(e))
      Next
    End Sub

    Public Function GetEnumerator() As IPNMLPlaceEnumerator _
           Implements IPNMLPlaceBagRO.GetEnumerator
      Return New PNMLPlaceEnumerator(Me)
    End Function

    ''' <summary>
    ''' Interface equality delegates to the Object override so both paths compare the same way.
    ''' </summary>
    Private Function EqualsIPNMLPlaceBagRO(ByVal bag As IPNMLPlaceBagRO) As Boolean Implements IPNMLPlaceBagRO.Equals
      Return Equals(bag)
    End Function

    ''' <summary>
    ''' Two bags are equal when every place has the same count in both. The first loop checks this
    ''' bag's places and counts them in z; the second subtracts one for each positive place in the
    ''' other bag and fails if that bag has more. For example, {p:2} against {p:2, q:1} gives z = 1,
    ''' then p brings it to 0 and q to -1, so the result is False.
    ''' </summary>
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
      If Not TypeOf obj Is IPNMLPlaceBagRO Then
        Return False
      End If
      Dim bag As IPNMLPlaceBagRO = CType(obj, IPNMLPlaceBagRO)
      Dim z As Integer = 0
      Dim m As Integer
      Dim p As PNMLPlace
      For Each p In Me
        m = Count(p)
        If m <> bag.Count(p) Then
          Return False
        End If
        If m > 0 Then
          z = z + 1
        End If
      Next
      Dim r As PNMLPlace
      For Each r In bag
        If bag.Count(r) > 0 Then z = z - 1
        If z < 0 Then
          Return False
        End If
      Next
      Return True
    End Function
#End Region
#Region "      IPNMLPlaceBag METHODS"
    ''' <summary>
    ''' Enumerates the distinct places in the bag, each once regardless of its count, in the
    ''' Hashtable's own order.
    ''' </summary>
    Private Class PNMLPlaceEnumerator
      Implements IPNMLPlaceEnumerator

      Protected _uEnumerator As IEnumerator
      Public Sub New(ByVal pb As PNMLPlaceBag)
        ' Binds to the table present at construction; a later Clear swaps in a new table that this
        ' enumerator does not see.
        _uEnumerator = pb._counts.GetEnumerator()
      End Sub

      Public Overridable Function MoveNext() As Boolean Implements IPNMLPlaceEnumerator.MoveNext
        Return _uEnumerator.MoveNext()
      End Function

      Public Sub Reset() Implements IPNMLPlaceEnumerator.Reset
        _uEnumerator.Reset()
      End Sub

      Public ReadOnly Property Current() As PNMLPlace _
             Implements IPNMLPlaceEnumerator.Current
        Get
          ' Each Hashtable entry is a DictionaryEntry whose key is the place; the count in its
          ' value is not exposed here.
          Return CType(CType(_uEnumerator.Current, DictionaryEntry).Key, _
                       PNMLPlace)
        End Get
      End Property
    End Class
#End Region
  End Class

End Namespace
