' Builds the typed collections for net elements and for nets, with the same group of classes
' written once for each element type. Each abstract enumerable offers Only, WithAll and AndThen.
' These call GetEnumerator at once, wrap that enumerator in a filtering, mapping or chaining
' enumerator, and return it through a one-enumerator adapter so the calls can be chained. Each
' sequence stores its entries in an ArrayList and enumerates that list directly. The set, stack
' and up-stack classes derive from it and change only how Add, Remove and Pop treat the list. The
' up-stack keeps popped entries in the list above an integer cursor, so Unpop can bring them back
' until the next Add discards them.
Namespace PNML.Collections

#Region "Collections.  Not in iso diagrams."

#Region "PNMLNetElementEnumerable"
  ''' <summary>
  ''' Subclasses supply GetEnumerator, and everything else here is built on it. The combinators take
  ''' one enumerator from GetEnumerator when they are called, not when the result is walked, so each
  ''' returned enumerable is tied to that single enumerator.
  ''' </summary>
  Public MustInherit Class PNMLNetElementEnumerable
    Implements IPNMLNetElementEnumerable

    Public MustOverride Function GetEnumerator _
                            ( _
                             ) As IPNMLNetElementEnumerator _
             Implements IPNMLNetElementEnumerable.GetEnumerator

    Public Sub New()
    End Sub 'New

#Region "Enumerator manipulators."
#Region "Only(crit)"

    ''' <summary>
    ''' Lets a single enumerator stand as an enumerable, so the result of Only, WithAll or AndThen
    ''' can itself be filtered, mapped or chained. GetEnumerator returns the same stored instance on
    ''' every call, so all callers share its position and only Reset rewinds it.
    ''' </summary>
    Private Class PNMLNetElementEnumerableFromEnumerator
      Inherits PNMLNetElementEnumerable

      Private _enumerator As IPNMLNetElementEnumerator

      Public Sub New( _
        ByVal enumerator As IPNMLNetElementEnumerator _
        )
        _enumerator = enumerator
      End Sub 'New

      Public Overrides Function GetEnumerator _
             ( _
             ) As IPNMLNetElementEnumerator
        Return _enumerator
      End Function 'GetEnumerator

    End Class 'PNMLNetElementEnumerableFromEnumerator

    ''' <summary>
    ''' Filtering enumerator: it yields only the elements of the wrapped enumerator for which the
    ''' predicate returns True.
    ''' </summary>
    Private Class PNMLNetElementSelector
      Implements IPNMLNetElementEnumerator

      Private _enumerator As IPNMLNetElementEnumerator
      Private _crit As PNMLNetElementPredicate

      Public Sub New( _
        ByVal enumerator As IPNMLNetElementEnumerator, _
        ByVal crit As PNMLNetElementPredicate _
        )
        _enumerator = enumerator
        _crit = crit
      End Sub 'New

      Public ReadOnly Property Current As PNMLNetElement _
                     Implements IPNMLNetElementEnumerator.Current
        Get
          ' Passes the wrapped enumerator's current element through without testing it again; it
          ' is meaningful only after MoveNext has returned True.
          Return _enumerator.Current
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNetElementEnumerator.MoveNext
        ' Advances the wrapped enumerator until the predicate accepts an element or the source
        ' runs out. For example, over e1, e2, e3 with only e2 accepted, the first call tests e1
        ' and e2 and returns True at e2; the second call tests e3 and returns False.
        Do While _enumerator.MoveNext()
          ' Current here reads the wrapped enumerator's element, so within one pass the predicate
          ' sees each source element once.
          If _crit(Current) Then Return True
        Loop
        Return False
      End Function 'MoveNext

      Public Sub Reset() Implements IPNMLNetElementEnumerator.Reset
        _enumerator.Reset()
      End Sub 'Reset

    End Class 'PNMLNetElementSelector

    ''' <summary>
    ''' The predicate is not called until the result is enumerated. When this is a sequence, its
    ''' ArrayList enumerator is already created here, so changing the sequence before the result is
    ''' walked makes MoveNext throw InvalidOperationException.
    ''' </summary>
    Public Function Only(ByVal crit As PNMLNetElementPredicate _
           ) As PNMLNetElementEnumerable

      Return New PNMLNetElementEnumerableFromEnumerator(New _
            PNMLNetElementSelector(GetEnumerator(), crit))

    End Function 'Only                    
#End Region 'Only(crit)
#Region "WithMapped(modified)"

    ''' <summary>
    ''' Mapping enumerator: it yields the transformer's result for each source element, one for one.
    ''' </summary>
    Private Class PNMLNetElementMapper
      Implements IPNMLNetElementEnumerator

      Private _enumerator As IPNMLNetElementEnumerator
      Private _modified As PNMLNetElementTransformer

      Public Sub New( _
        ByVal enumerator As IPNMLNetElementEnumerator, _
        ByVal modified As PNMLNetElementTransformer _
        )
        _enumerator = enumerator
        _modified = modified
      End Sub 'New

      Public ReadOnly Property Current As PNMLNetElement _
                     Implements IPNMLNetElementEnumerator.Current
        Get
          ' The transformer runs on every read of Current, so reading Current twice at one
          ' position calls it twice.
          Return _modified(_enumerator.Current)
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNetElementEnumerator.MoveNext
        ' Moves in step with the source, so the mapped sequence has exactly as many items as the
        ' source.
        Return _enumerator.MoveNext()
      End Function 'MoveNext


      Public Sub Reset() Implements IPNMLNetElementEnumerator.Reset
        _enumerator.Reset()
      End Sub 'Reset

    End Class 'PNMLNetElementMapper

    ''' <summary>
    ''' Returns a view in which each element is passed through modified as it is read; no entry of
    ''' the underlying list is replaced.
    ''' </summary>
    Public Function WithAll(ByVal modified As PNMLNetElementTransformer _
           ) As PNMLNetElementEnumerable

      Return New PNMLNetElementEnumerableFromEnumerator(New _
            PNMLNetElementMapper(GetEnumerator(), modified))

    End Function 'WithAll                    
#End Region 'WithMapped(modified)
#Region "AndThen(another)"

    ''' <summary>
    ''' Chaining enumerator: it yields every element of the first enumerator and then every element
    ''' of the second.
    ''' </summary>
    Private Class PNMLNetElementTwoEnumerators
      Implements IPNMLNetElementEnumerator

      Private _first As IPNMLNetElementEnumerator
      Private _second As IPNMLNetElementEnumerator
      ''' <summary>
      ''' Points at _first until _first is exhausted, then at _second; only Reset points it back at
      ''' _first.
      ''' </summary>
      Private _current As IPNMLNetElementEnumerator

      Public Sub New( _
                    ByVal first As IPNMLNetElementEnumerator, _
                    ByVal second As IPNMLNetElementEnumerator _
                    )
        _first = first
        _second = second
        _current = _first
      End Sub 'New

      Public ReadOnly Property Current As PNMLNetElement _
                     Implements IPNMLNetElementEnumerator.Current
        Get
          Return _current.Current
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNetElementEnumerator.MoveNext
        ' When _first runs out, the switch to _second and its first MoveNext happen in the same
        ' call, so the caller sees no empty step between the two parts. Once _current is _second,
        ' its result alone decides, and False comes back when it is exhausted too.
        If _current.MoveNext() Then Return True
        If _current Is _first Then
          _current = _second
          Return _current.MoveNext()
        End If
        Return False
      End Function 'MoveNext

      Public Sub Reset() Implements IPNMLNetElementEnumerator.Reset
        ' Both parts are rewound, since the first may have been run out and the second partly
        ' walked.
        _first.Reset()
        _second.Reset()
        _current = _first
      End Sub 'Reset

    End Class 'PNMLNetElementTwoEnumerators


    ''' <summary>
    ''' For example, a sequence [a, b] chained with [c] yields a, b, c. The enumerator of another is
    ''' taken now, together with this one, so both are fixed at the time of the call.
    ''' </summary>
    Public Function AndThen(ByVal another As IPNMLNetElementEnumerable _
           ) As PNMLNetElementEnumerable

      Return New PNMLNetElementEnumerableFromEnumerator(New _
            PNMLNetElementTwoEnumerators(GetEnumerator(), another.GetEnumerator()))

    End Function 'AndThen

#End Region 'AndThen(another)
#End Region 'Enumerator manipulators.
  End Class 'PNMLNetElementEnumerable
#End Region 'PNMLNetElementEnumerable

#Region "PNMLNetElements"

    ''' <summary>
    ''' Set form of the sequence: an element already held is not added again, so adding x twice
    ''' leaves one x.
    ''' </summary>
    Public Class PNMLNetElements

        Inherits PNMLNetElementSequence

        Public Sub New()

        End Sub 'New

        Public Overrides Sub Add _
                             ( _
                              ByVal value As PNMLNetElement _
                             )
                ' Contains compares with Equals, through ArrayList.Contains. The base Add still
                ' drops Nothing and elements marked Deleted.
                If (Not Contains(value)) Then
                    MyBase.Add(value)

                End If  'doesn't already contain a value

        End Sub  'Add

    End Class 'PNMLNetElements

#End Region ' PNMLNetElements
#Region "PNMLNetElementStack"

    ''' <summary>
    ''' Plain stack over the list: the base Add pushes onto the end, and Pop takes from the end.
    ''' </summary>
    Public Class PNMLNetElementStack

        Inherits PNMLNetElementSequence
        Implements IPNMLNetElementStack

        Public Sub New()

        End Sub 'New

        Public Function Pop _
                        ( _
                        ) As PNMLNetElement _
                 Implements IPNMLNetElementStack.Pop


            ' An empty stack yields Nothing instead of throwing.
            If (IsEmpty()) Then
                Return Nothing
            End If  'stack is empty

            ' The top is the last index; for example [a, b, c] pops c and leaves [a, b].
            Dim i As Integer = list.Count - 1
            Dim result As PNMLNetElement = CType(list(i),PNMLNetElement)
            RemoveAt(i)

            Return result
        End Function  'Pop

    End Class  'PNMLNetElementStack

#End Region ' PNMLNetElementStack
#Region "PNMLNetElementUpStack"

    ''' <summary>
    ''' Undo-style stack: Pop only moves a cursor down and leaves the entry in the list, so Unpop
    ''' can move back over it. The next Add first discards everything at or above the cursor.
    ''' </summary>
    Public Class PNMLNetElementUpStack

        Inherits PNMLNetElementSequence
        Implements IPNMLNetElementUpStack

        ''' <summary>
        ''' Number of entries below the cursor. Pop returns the entry just below it, Unpop the entry
        ''' at it, and Add sets it to list.Count.
        ''' </summary>
        Private current As Integer

        Public Sub New()

            current = 0
        End Sub 'New

#Region "Add(value)"

        Public Overrides Sub Add _
                             ( _
                              ByVal value As PNMLNetElement _
                             )

            ' Drops every entry at an index from current up, highest first, so each RemoveAt leaves
            ' the lower indices still to be removed in place. For example, with 5 entries and
            ' current 2, indices 4, 3 and 2 go, leaving 2 entries; the value is appended and
            ' current becomes 3.
            For i As Integer = list.Count - 1 To current Step -1
                RemoveAt(i)
            Next i

            ' MyBase.Add may drop a Nothing or Deleted value, so the cursor is set from list.Count
            ' rather than incremented; either way it ends at the top. With 2 entries left after
            ' truncation and a Nothing value, current becomes 2.
            MyBase.Add(value)
            current = list.Count

        End Sub  'Add

#End Region ' Add(value)

        ''' <summary>
        ''' Moves the cursor down and returns the entry it passes; the entry stays in the list. For
        ''' example, with [a, b, c] and current 3, Pop returns c and sets current to 2, and Unpop
        ''' then returns c again and sets current back to 3.
        ''' </summary>
        Public Function Pop _
                        ( _
                        ) As PNMLNetElement _
                 Implements IPNMLNetElementStack.Pop

            ' A cursor at 0 means every entry has been popped, even though the list is not empty.
            If IsEmpty() OrElse current <= 0 Then
                Return Nothing
            End If  'stack is empty

            current -= 1
            Return CType(list(current),PNMLNetElement)

        End Function  'Pop

        Public Function Unpop _
                        ( _
                        ) As PNMLNetElement _
                 Implements IPNMLNetElementUpStack.Unpop

            ' A cursor at list.Count means nothing has been popped since the last Add, so there is
            ' nothing to bring back.
            If IsEmpty() OrElse current >= list.Count Then
                Return Nothing
            End If  'stack is empty

            ' Steps the cursor up and returns the entry it steps over; no entry is added or
            ' removed.
            current += 1
            Return CType(list(current - 1),PNMLNetElement)

        End Function  'Unpop

        ' Removing an entry below the cursor moves the cursor down.
        Public Overrides Sub Remove(ByVal value As PNMLNetElement)
            ' The index is read before the removal, since afterwards IndexOf no longer finds the
            ' entry. For example, with [a, b, c] and current 2, removing a gives index 0, so
            ' current becomes 1 and the list [b, c], and b is still the next entry to pop.
            ' Removing c (index 2) leaves current at 2.
            Dim i As Integer = list.IndexOf(value)
            If i >= 0 AndAlso i < current Then current -= 1
            MyBase.Remove(value)
        End Sub

    End Class  'PNMLNetElementUpStack

#End Region ' PNMLNetElementUpStack
#Region "PNMLNetElementSequence"

    ''' <summary>
    ''' Ordered list of elements backed by an ArrayList. It keeps insertion order and allows
    ''' duplicates, leaving stricter rules to subclasses that override Add and Remove.
    ''' </summary>
    Public Class PNMLNetElementSequence

        Inherits PNMLNetElementEnumerable
        Implements IPNMLNetElementsCountable

        ''' <summary>
        ''' Created once in the constructor and never replaced, so enumerators and subclasses that
        ''' reach it see the live list.
        ''' </summary>
        Private m_list As ArrayList

        Public Sub New()

            m_list = New ArrayList()
        End Sub  'New

        ''' <summary>
        ''' Gives subclasses and the nested enumerator the raw list; writing to it directly skips
        ''' the Nothing and Deleted checks in Add.
        ''' </summary>
        Protected Friend ReadOnly Property list As ArrayList
          Get
            Return m_list
          End Get
        End Property 'list

#Region "Add, Remove"

    ''' <summary>
    ''' Nothing and elements marked Deleted are ignored without error; anything else is appended,
    ''' even if already present.
    ''' </summary>
    Public Overridable Overloads Sub Add(ByVal value As _
                     PNMLNetElement) Implements IPNMLNetElementsCountable.Add
      If (value Is Nothing) Then Return
      If (value.Deleted) Then Return
      list.Add(value)
    End Sub
        
        ''' <summary>
        ''' ArrayList.Remove drops only the first equal entry and does nothing if none is found.
        ''' </summary>
        Public Overridable Overloads Sub Remove _
                                         ( _
                                          ByVal value As PNMLNetElement _
                                         ) Implements IPNMLNetElementsCountable.Remove

          list.Remove(value)

        End Sub  'Remove

        ''' <summary>
        ''' Index-based removal used by the stack classes; an index outside 0 to Count - 1 makes
        ''' ArrayList throw ArgumentOutOfRangeException.
        ''' </summary>
        Protected Friend Sub RemoveAt _
                             ( _
                              ByVal i As Integer _
                             )

          list.RemoveAt(i)

        End Sub  'RemoveAt

#End Region ' Add, Remove
#Region "One, Any"

        ''' <summary>
        ''' Returns the first element in enumeration order, which for a sequence is list(0), or
        ''' Nothing when the sequence is empty; the loop body returns on its first pass.
        ''' </summary>
        Public ReadOnly Property One As PNMLNetElement Implements IPNMLNetElementsCountable.One

          Get

            Dim item As PNMLNetElement
            Dim etor As IPNMLNetElementEnumerator = GetEnumerator()

            ' Only iterates once
            Do While etor.MoveNext()

              item = etor.Current
              Return item

            Loop

            Return Nothing 'empty set

          End Get

        End Property  'One

        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLNetElement Implements IPNMLNetElementsCountable.Any

            Select Case list.Count

              Case 0  'empty set

                Return Nothing

              Case 1  'singleton

                Return CType(list(0),PNMLNetElement)

              Case Else  'multiple

                ' Scales the generator's value by the count and rounds down; with 4 entries and a
                ' value of 0.6, 2.4 floors to index 2. The index stays in range only while the
                ' value is at least 0 and below 1.
                Dim index As Integer = CInt((System.Math.Floor((gen.NextDouble * (list.Count)))))
                Return CType(list(index),PNMLNetElement)

            End Select

        End Function  'Any

#End Region ' One, Any
#Region "Contains, IsEmpty, IsSingleton, Count"

        ''' <summary>
        ''' ArrayList.Contains compares entries with Equals.
        ''' </summary>
        Public Function Contains _
                        ( _
                         ByVal value As PNMLNetElement _
                        ) As Boolean Implements IPNMLNetElementsCountable.Contains

            Return list.Contains(value)

        End Function  'Contains

        Public Function IsEmpty() As Boolean Implements IPNMLNetElementsCountable.IsEmpty

            Return (list.Count = 0)

        End Function  'IsEmpty

        Public Function IsSingleton() As Boolean Implements IPNMLNetElementsCountable.IsSingleton

            Return (list.Count = 1)

        End Function  'IsSingleton

        Public Function Count _
                        ( _
                        ) As Integer _
                 Implements IPNMLNetElementsCountable.Count

            Return list.Count

        End Function  'Count

#End Region ' Contains, IsEmpty, IsSingleton, Count
#Region "AddRange, RemoveRange, Clone, Clear"

        ''' <summary>
        ''' Each item goes through the overridable Add, so a set skips duplicates, and an up-stack
        ''' cuts its entries above the cursor before the first append.
        ''' </summary>
        Public Sub AddRange _
                   ( _
                    ByVal items As IPNMLNetElementEnumerable _
                   ) Implements IPNMLNetElementsCountable.AddRange

            Dim item As PNMLNetElement
            Dim etor As IPNMLNetElementEnumerator = items.GetEnumerator()

            Do While etor.MoveNext()

                item = etor.Current
                Add(item)

            Loop
        End Sub  'AddRange

        ''' <summary>
        ''' Goes through the overridable Remove, so one matching entry is removed per item, and an
        ''' up-stack moves its cursor as it would for a single Remove.
        ''' </summary>
        Public Sub RemoveRange _
                   ( _
                    ByVal items As IPNMLNetElementEnumerable _
                   ) Implements IPNMLNetElementsCountable.RemoveRange

            Dim item As PNMLNetElement
            Dim etor As IPNMLNetElementEnumerator = items.GetEnumerator()

            Do While etor.MoveNext()

                item = etor.Current
                Remove(item)

            Loop

        End Sub  'RemoveRange

        ''' <summary>
        ''' Always builds a PNMLNetElements, whatever the type of Me, so duplicates collapse and
        ''' entries marked Deleted are not carried over. The copy holds the same element references,
        ''' not new elements. Example: a stack [a, b, a] clones to [a, b].
        ''' </summary>
        Public Function Clone _
                        ( _
                        ) As PNMLNetElements Implements IPNMLNetElementsCountable.Clone

            Dim result As PNMLNetElements = New PNMLNetElements()
            result.AddRange(Me)
            Return result

        End Function  'Clone

        ''' <summary>
        ''' Empties the list without touching an up-stack's cursor. Pop and Unpop then return
        ''' Nothing through IsEmpty, and the next Add sets the cursor back to list.Count.
        ''' </summary>
        Public Overridable Sub Clear _
                      ( _
                      ) Implements IPNMLNetElementCollection.Clear
            
            list.Clear()

        End Sub  'Clear

#End Region ' AddRange, RemoveRange, Clone, Clear
#Region "Enumerator manipulators inherited."

        ''' <summary>
        ''' A fresh enumerator over the live list on each call, so separate walks do not share a
        ''' position, unlike the enumerables returned by Only, WithAll and AndThen.
        ''' </summary>
        Public Overrides Function GetEnumerator _
                                  ( _
                                   ) As IPNMLNetElementEnumerator 'PNMLNetElementEnumerable
            Return New PNMLNetElementEnumeratorFromElements(Me)
        End Function 'GetEnumerator        

#End Region 'Enumerator manipulators inherited.


#Region "PNMLNetElementEnumerator"
      'Forward enumerator through iteration
      Private Class PNMLNetElementEnumeratorFromElements
        Implements IPNMLNetElementEnumerator

        ''' <summary>
        ''' The ArrayList's own enumerator; adding or removing entries during a walk makes its
        ''' MoveNext throw InvalidOperationException.
        ''' </summary>
        Private uEnumerator As IEnumerator

        Public Sub New( _
                      ByVal nodes As PNMLNetElementSequence _
                      )
          uEnumerator = nodes.list.GetEnumerator()
        End Sub  'New

        Public Overridable Function MoveNext As Boolean _
                      Implements IPNMLNetElementEnumerator.MoveNext
          Return uEnumerator.MoveNext()
        End Function  'MoveNext

        Public Sub Reset() Implements IPNMLNetElementEnumerator.Reset
            uEnumerator.Reset()
        End Sub  'Reset

        Public ReadOnly Property Current As PNMLNetElement Implements IPNMLNetElementEnumerator.Current
          Get
            ' Casts each stored Object back to PNMLNetElement; entries that arrive through Add are
            ' always of that type.
            Return CType(uEnumerator.Current,PNMLNetElement)
          End Get
        End Property  'Current

      End Class  'PNMLNetElementEnumeratorFromElements
#End Region 'PNMLNetElementEnumerator
    End Class  'PNMLNetElementSequence

#End Region ' PNMLNetElementSequence
#End Region 'Collections.  Not in iso diagrams.

#Region "Enumerator manipulators.  Not in iso diagrams."
#Region "IPNMLNetEnumerable"
    ''' <summary>
    ''' Same combinators as the element enumerable, over PNMLNet: Only, WithAll and AndThen each
    ''' take this object's enumerator at call time and wrap it.
    ''' </summary>
    Public MustInherit Class PNMLNetEnumerable
        Implements IPNMLNetEnumerable
#Region "Interface Implementation"
        Public MustOverride Function GetEnumerator _
                                ( _
                                 ) As IPNMLNetEnumerator _
                 Implements IPNMLNetEnumerable.GetEnumerator

#End Region 'Interface Implementation

        Public Sub New()
        End Sub 'New

#Region "Enumerator manipulators."
#Region "Only(crit)"

    ''' <summary>
    ''' Adapter from one net enumerator to an enumerable; every GetEnumerator call returns that same
    ''' instance.
    ''' </summary>
    Private Class PNMLNetEnumerableFromEnumerator
      Inherits PNMLNetEnumerable

      Private _enumerator As IPNMLNetEnumerator

      Public Sub New( _
        ByVal enumerator As IPNMLNetEnumerator _
        )
        _enumerator = enumerator
      End Sub 'New

      Public Overrides Function GetEnumerator _
             ( _
             ) As IPNMLNetEnumerator
        Return _enumerator
      End Function 'GetEnumerator

    End Class 'PNMLNetEnumerableFromEnumerator

    Private Class PNMLNetSelector
      Implements IPNMLNetEnumerator

      Private _enumerator As IPNMLNetEnumerator
      Private _crit As PNMLNetPredicate

      Public Sub New( _
        ByVal enumerator As IPNMLNetEnumerator, _
        ByVal crit As PNMLNetPredicate _
        )
        _enumerator = enumerator
        _crit = crit
      End Sub 'New

      Public ReadOnly Property Current As PNMLNet _
                     Implements IPNMLNetEnumerator.Current
        Get
          Return _enumerator.Current
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNetEnumerator.MoveNext
        ' Skips nets the predicate rejects; the False after the loop means the source is used up.
        Do While _enumerator.MoveNext()
          If _crit(Current) Then Return True
        Loop
        Return False
      End Function 'MoveNext

      Public Sub Reset() Implements IPNMLNetEnumerator.Reset
        _enumerator.Reset()
      End Sub 'Reset

    End Class 'PNMLNetSelector

    Public Function Only(ByVal crit As PNMLNetPredicate _
           ) As PNMLNetEnumerable

      Return New PNMLNetEnumerableFromEnumerator(New _
            PNMLNetSelector(GetEnumerator(), crit))

    End Function 'Only                    
#End Region 'Only(crit)
#Region "WithMapped(modified)"

    Private Class PNMLNetMapper
      Implements IPNMLNetEnumerator

      Private _enumerator As IPNMLNetEnumerator
      Private _modified As PNMLNetTransformer

      Public Sub New( _
        ByVal enumerator As IPNMLNetEnumerator, _
        ByVal modified As PNMLNetTransformer _
        )
        _enumerator = enumerator
        _modified = modified
      End Sub 'New

      Public ReadOnly Property Current As PNMLNet _
                     Implements IPNMLNetEnumerator.Current
        Get
          ' The transformer is applied on each read of Current, not once per step.
          Return _modified(_enumerator.Current)
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNetEnumerator.MoveNext
        Return _enumerator.MoveNext()
      End Function 'MoveNext


      Public Sub Reset() Implements IPNMLNetEnumerator.Reset
        _enumerator.Reset()
      End Sub 'Reset

    End Class 'PNMLNetMapper

    Public Function WithAll(ByVal modified As PNMLNetTransformer _
           ) As PNMLNetEnumerable

      Return New PNMLNetEnumerableFromEnumerator(New _
            PNMLNetMapper(GetEnumerator(), modified))

    End Function 'WithAll                    
#End Region 'WithMapped(modified)
#Region "AndThen(another)"

    Private Class PNMLNetTwoEnumerators
      Implements IPNMLNetEnumerator

      Private _first As IPNMLNetEnumerator
      Private _second As IPNMLNetEnumerator
      Private _current As IPNMLNetEnumerator

      Public Sub New( _
                    ByVal first As IPNMLNetEnumerator, _
                    ByVal second As IPNMLNetEnumerator _
                    )
        _first = first
        _second = second
        _current = _first
      End Sub 'New

      Public ReadOnly Property Current As PNMLNet _
                     Implements IPNMLNetEnumerator.Current
        Get
          Return _current.Current
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNetEnumerator.MoveNext
        ' Moves from the first enumerator to the second inside one call, so the last net of the
        ' first part is followed directly by the first net of the second.
        If _current.MoveNext() Then Return True
        If _current Is _first Then
          _current = _second
          Return _current.MoveNext()
        End If
        Return False
      End Function 'MoveNext

      Public Sub Reset() Implements IPNMLNetEnumerator.Reset
        _first.Reset()
        _second.Reset()
        _current = _first
      End Sub 'Reset

    End Class 'PNMLNetTwoEnumerators


    ''' <summary>
    ''' Example: nets [n1] chained with an empty enumerable yield n1 alone, since MoveNext on the
    ''' empty second part returns False at once.
    ''' </summary>
    Public Function AndThen(ByVal another As IPNMLNetEnumerable _
           ) As PNMLNetEnumerable

      Return New PNMLNetEnumerableFromEnumerator(New _
            PNMLNetTwoEnumerators(GetEnumerator(), another.GetEnumerator()))

    End Function 'AndThen

#End Region 'AndThen(another)
#End Region 'Enumerator manipulators.        
    End Class
#End Region 'IPNMLNetEnumerable
#Region "PNMLNets"

    ''' <summary>
    ''' Set of nets: Add checks Contains first, so a net already held is not added twice.
    ''' </summary>
    Public Class PNMLNets

        Inherits PNMLNetSequence

        Public Sub New()

        End Sub 'New

        Public Overrides Sub Add _
                             ( _
                              ByVal value As PNMLNet _
                             )
                If (Not Contains(value)) Then
                    MyBase.Add(value)

                End If  'doesn't already contain a value

        End Sub  'Add

    End Class 'PNMLNets

#End Region ' PNMLNets    
#Region "PNMLNetStack"

    ''' <summary>
    ''' LIFO stack of nets kept at the end of the list; Pop on an empty stack returns Nothing.
    ''' </summary>
    Public Class PNMLNetStack

        Inherits PNMLNetSequence
        Implements IPNMLNetStack

        Public Sub New()

        End Sub 'New

        Public Function Pop _
                        ( _
                        ) As PNMLNet _
                 Implements IPNMLNetStack.Pop


            If (IsEmpty()) Then
                Return Nothing
            End If  'stack is empty

            ' Removes and returns the last entry; for [n1, n2] it returns n2 and leaves [n1].
            Dim i As Integer = list.Count - 1
            Dim result As PNMLNet = CType(list(i),PNMLNet)
            RemoveAt(i)

            Return result
        End Function  'Pop

    End Class  'PNMLNetStack

#End Region ' PNMLNetStack
#Region "PNMLNetUpStack"

    ''' <summary>
    ''' Undo stack of nets: the list also holds popped nets above the cursor until the next Add cuts
    ''' them off.
    ''' </summary>
    Public Class PNMLNetUpStack

        Inherits PNMLNetSequence
        Implements IPNMLNetUpStack

        Private current As Integer

        Public Sub New()

            current = 0
        End Sub 'New

#Region "Add(value)"

        Public Overrides Sub Add _
                             ( _
                              ByVal value As PNMLNet _
                             )

            ' Drops the entries from current up, from the top down, so the indices still to be
            ' removed do not shift.
            For i As Integer = list.Count - 1 To current Step -1
                RemoveAt(i)
            Next i

            ' Example: [n1, n2, n3] with current 1 after two Pops. Add(n4) removes n3 and n2,
            ' appends n4 and sets current to 2, so n2 and n3 can no longer be restored.
            MyBase.Add(value)
            current = list.Count

        End Sub  'Add

#End Region ' Add(value)

        ''' <summary>
        ''' Returns the net just below the cursor and lowers the cursor; the net itself stays in the
        ''' list.
        ''' </summary>
        Public Function Pop _
                        ( _
                        ) As PNMLNet _
                 Implements IPNMLNetStack.Pop

            If IsEmpty() OrElse current <= 0 Then
                Return Nothing
            End If  'stack is empty

            current -= 1
            Return CType(list(current),PNMLNet)

        End Function  'Pop

        Public Function Unpop _
                        ( _
                        ) As PNMLNet _
                 Implements IPNMLNetUpStack.Unpop

            ' Unpop works only while popped nets remain above the cursor; otherwise it returns
            ' Nothing without moving.
            If IsEmpty() OrElse current >= list.Count Then
                Return Nothing
            End If  'stack is empty

            ' Raises the cursor and returns the net it steps over, the same one the matching Pop
            ' returned.
            current += 1
            Return CType(list(current - 1),PNMLNet)

        End Function  'Unpop

        ' Removing an entry below the cursor moves the cursor down.
        Public Overrides Sub Remove(ByVal value As PNMLNet)
            ' Only entries below the cursor shift it, since removing one of them moves every later
            ' index down by one.
            Dim i As Integer = list.IndexOf(value)
            If i >= 0 AndAlso i < current Then current -= 1
            MyBase.Remove(value)
        End Sub

    End Class  'PNMLNetUpStack

#End Region ' PNMLNetUpStack
#Region "PNMLNetSequence"

    ''' <summary>
    ''' Net sequence over an ArrayList, with the same rules as the element sequence: Add drops
    ''' Nothing and Deleted nets, duplicates are allowed, and order is insertion order.
    ''' </summary>
    Public Class PNMLNetSequence

        Inherits PNMLNetEnumerable
        Implements IPNMLNetsCountable

        Private m_list As ArrayList

        Public Sub New()

            m_list = New ArrayList()
        End Sub  'New

        Protected Friend ReadOnly Property list As ArrayList
          Get
            Return m_list
          End Get
        End Property 'list

#Region "Add, Remove"

    Public Overridable Overloads Sub Add(ByVal value As _
                     PNMLNet) Implements IPNMLNetsCountable.Add
      If (value Is Nothing) Then Return
      If (value.Deleted) Then Return
      ' Appends at the end, which is also the top for both stack classes.
      list.Add(value)
    End Sub
        
        Public Overridable Overloads Sub Remove _
                                         ( _
                                          ByVal value As PNMLNet _
                                         ) Implements IPNMLNetsCountable.Remove

          list.Remove(value)

        End Sub  'Remove

        Protected Friend Sub RemoveAt _
                             ( _
                              ByVal i As Integer _
                             )

          list.RemoveAt(i)

        End Sub  'RemoveAt

#End Region ' Add, Remove
#Region "One, Any"

        ''' <summary>
        ''' First net in list order, or Nothing for an empty sequence.
        ''' </summary>
        Public ReadOnly Property One As PNMLNet Implements IPNMLNetsCountable.One

          Get

            Dim item As PNMLNet
            Dim etor As IPNMLNetEnumerator = GetEnumerator()

            ' Only iterates once
            Do While etor.MoveNext()

              item = etor.Current
              Return item

            Loop

            Return Nothing 'empty set

          End Get

        End Property  'One

        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLNet Implements IPNMLNetsCountable.Any

            Select Case list.Count

              Case 0  'empty set

                Return Nothing

              Case 1  'singleton

                Return CType(list(0),PNMLNet)

              Case Else  'multiple

                ' Random pick with each index equally likely for a uniform value in [0, 1); for 3
                ' nets a value of 0.9 gives floor(2.7) = 2, the last net.
                Dim index As Integer = CInt((System.Math.Floor((gen.NextDouble * (list.Count)))))
                Return CType(list(index),PNMLNet)

            End Select

        End Function  'Any

#End Region ' One, Any
#Region "Contains, IsEmpty, IsSingleton, Count"

        Public Function Contains _
                        ( _
                         ByVal value As PNMLNet _
                        ) As Boolean Implements IPNMLNetsCountable.Contains

            Return list.Contains(value)

        End Function  'Contains

        Public Function IsEmpty() As Boolean Implements IPNMLNetsCountable.IsEmpty

            Return (list.Count = 0)

        End Function  'IsEmpty

        Public Function IsSingleton() As Boolean Implements IPNMLNetsCountable.IsSingleton

            Return (list.Count = 1)

        End Function  'IsSingleton

        Public Function Count _
                        ( _
                        ) As Integer _
                 Implements IPNMLNetsCountable.Count

            Return list.Count

        End Function  'Count

#End Region ' Contains, IsEmpty, IsSingleton, Count
#Region "AddRange, RemoveRange, Clone, Clear"

        Public Sub AddRange _
                   ( _
                    ByVal items As IPNMLNetEnumerable _
                   ) Implements IPNMLNetsCountable.AddRange

            Dim item As PNMLNet
            Dim etor As IPNMLNetEnumerator = items.GetEnumerator()

            Do While etor.MoveNext()

                item = etor.Current
                Add(item)

            Loop
        End Sub  'AddRange

        Public Sub RemoveRange _
                   ( _
                    ByVal items As IPNMLNetEnumerable _
                   ) Implements IPNMLNetsCountable.RemoveRange

            Dim item As PNMLNet
            Dim etor As IPNMLNetEnumerator = items.GetEnumerator()

            Do While etor.MoveNext()

                item = etor.Current
                Remove(item)

            Loop

        End Sub  'RemoveRange

        ''' <summary>
        ''' Shallow copy into a duplicate-free PNMLNets; the nets themselves are shared with this
        ''' sequence.
        ''' </summary>
        Public Function Clone _
                        ( _
                        ) As PNMLNets Implements IPNMLNetsCountable.Clone

            Dim result As PNMLNets = New PNMLNets()
            result.AddRange(Me)
            Return result

        End Function  'Clone

        Public Overridable Sub Clear _
                      ( _
                      ) Implements IPNMLNetCollection.Clear
            
            list.Clear()

        End Sub  'Clear

#End Region ' AddRange, RemoveRange, Clone, Clear
#Region "Enumerator manipulators inherited."

        Public Overrides Function GetEnumerator _
                                  ( _
                                   ) As IPNMLNetEnumerator 'PNMLNetEnumerable
            ' New enumerator on each call, over the same live list.
            Return New PNMLNetEnumeratorFromElements(Me)
        End Function 'GetEnumerator        

#End Region 'Enumerator manipulators inherited.


#Region "PNMLNetEnumerator"
      'Forward enumerator through iteration
      Private Class PNMLNetEnumeratorFromElements
        Implements IPNMLNetEnumerator

        ''' <summary>
        ''' Walks the list directly; a change to the list during a walk makes the next MoveNext
        ''' throw.
        ''' </summary>
        Private uEnumerator As IEnumerator

        Public Sub New( _
                      ByVal nodes As PNMLNetSequence _
                      )
          uEnumerator = nodes.list.GetEnumerator()
        End Sub  'New

        Public Overridable Function MoveNext As Boolean _
                      Implements IPNMLNetEnumerator.MoveNext
          Return uEnumerator.MoveNext()
        End Function  'MoveNext

        Public Sub Reset() Implements IPNMLNetEnumerator.Reset
            uEnumerator.Reset()
        End Sub  'Reset

        Public ReadOnly Property Current As PNMLNet Implements IPNMLNetEnumerator.Current
          Get
            Return CType(uEnumerator.Current,PNMLNet)
          End Get
        End Property  'Current

      End Class  'PNMLNetEnumeratorFromElements
#End Region 'PNMLNetEnumerator
    End Class  'PNMLNetSequence

#End Region ' PNMLNetSequence

#End Region 'Enumerator manipulators.  Not in iso diagrams.
End Namespace 'PNML.Collections
