' Provides the node counterpart of the collection classes: an abstract node enumerable with lazy
' Only, WithAll and AndThen views, an ArrayList-backed node sequence, and the set, stack and
' up-stack built on it. The views wrap the enumerator taken at call time, while the sequence's
' GetEnumerator makes a fresh enumerator over the live list each time. Subclasses reach the list
' through the protected list property and RemoveAt. The up-stack also keeps an integer cursor that
' Pop and Unpop move without removing entries.
Namespace PNML.Collections
#Region "PNMLNodeEnumerable"

  ''' <summary>
  ''' Base of all node enumerables; only GetEnumerator must be supplied, and the three view methods
  ''' build on whatever it returns.
  ''' </summary>
  Public MustInherit Class PNMLNodeEnumerable
    Implements IPNMLNodeEnumerable

    Public MustOverride Function GetEnumerator _
                            ( _
                             ) As IPNMLNodeEnumerator _
             Implements IPNMLNodeEnumerable.GetEnumerator

    Public Sub New()
    End Sub 'New

#Region "Enumerator manipulators."
#Region "Only(crit)"

    ''' <summary>
    ''' Wraps one node enumerator as an enumerable so views can be stacked, for example
    ''' Only(p).WithAll(f); it returns the same enumerator on every call.
    ''' </summary>
    Private Class PNMLNodeEnumerableFromEnumerator
      Inherits PNMLNodeEnumerable

      Private _enumerator As IPNMLNodeEnumerator

      Public Sub New( _
        ByVal enumerator As IPNMLNodeEnumerator _
        )
        _enumerator = enumerator
      End Sub 'New

      Public Overrides Function GetEnumerator _
             ( _
             ) As IPNMLNodeEnumerator
        Return _enumerator
      End Function 'GetEnumerator

    End Class 'PNMLNodeEnumerableFromEnumerator

    Private Class PNMLNodeSelector
      Implements IPNMLNodeEnumerator

      Private _enumerator As IPNMLNodeEnumerator
      Private _crit As PNMLNodePredicate

      Public Sub New( _
        ByVal enumerator As IPNMLNodeEnumerator, _
        ByVal crit As PNMLNodePredicate _
        )
        _enumerator = enumerator
        _crit = crit
      End Sub 'New

      Public ReadOnly Property Current As PNMLNode _
                     Implements IPNMLNodeEnumerator.Current
        Get
          Return _enumerator.Current
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNodeEnumerator.MoveNext
        ' Keeps pulling from the source until the predicate accepts; a predicate that accepts
        ' nothing makes the first call run through the whole source and return False.
        Do While _enumerator.MoveNext()
          If _crit(Current) Then Return True
        Loop
        Return False
      End Function 'MoveNext

      Public Sub Reset() Implements IPNMLNodeEnumerator.Reset
        _enumerator.Reset()
      End Sub 'Reset

    End Class 'PNMLNodeSelector

    ''' <summary>
    ''' The returned view filters lazily; each MoveNext on it runs the predicate only on the nodes
    ''' it passes.
    ''' </summary>
    Public Function Only(ByVal crit As PNMLNodePredicate _
           ) As PNMLNodeEnumerable

      Return New PNMLNodeEnumerableFromEnumerator(New _
            PNMLNodeSelector(GetEnumerator(), crit))

    End Function 'Only                    
#End Region 'Only(crit)
#Region "WithMapped(modified)"

    Private Class PNMLNodeMapper
      Implements IPNMLNodeEnumerator

      Private _enumerator As IPNMLNodeEnumerator
      Private _modified As PNMLNodeTransformer

      Public Sub New( _
        ByVal enumerator As IPNMLNodeEnumerator, _
        ByVal modified As PNMLNodeTransformer _
        )
        _enumerator = enumerator
        _modified = modified
      End Sub 'New

      Public ReadOnly Property Current As PNMLNode _
                     Implements IPNMLNodeEnumerator.Current
        Get
          ' Each read of Current calls the transformer anew on the source's current node; no
          ' result is cached.
          Return _modified(_enumerator.Current)
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNodeEnumerator.MoveNext
        Return _enumerator.MoveNext()
      End Function 'MoveNext


      Public Sub Reset() Implements IPNMLNodeEnumerator.Reset
        _enumerator.Reset()
      End Sub 'Reset

    End Class 'PNMLNodeMapper

    ''' <summary>
    ''' Maps every node through modified as the view is walked; MoveNext and Reset pass straight to
    ''' the source.
    ''' </summary>
    Public Function WithAll(ByVal modified As PNMLNodeTransformer _
           ) As PNMLNodeEnumerable

      Return New PNMLNodeEnumerableFromEnumerator(New _
            PNMLNodeMapper(GetEnumerator(), modified))

    End Function 'WithAll                    
#End Region 'WithMapped(modified)
#Region "AndThen(another)"

    Private Class PNMLNodeTwoEnumerators
      Implements IPNMLNodeEnumerator

      Private _first As IPNMLNodeEnumerator
      Private _second As IPNMLNodeEnumerator
      Private _current As IPNMLNodeEnumerator

      Public Sub New( _
                    ByVal first As IPNMLNodeEnumerator, _
                    ByVal second As IPNMLNodeEnumerator _
                    )
        _first = first
        _second = second
        _current = _first
      End Sub 'New

      Public ReadOnly Property Current As PNMLNode _
                     Implements IPNMLNodeEnumerator.Current
        Get
          Return _current.Current
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean _
                      Implements IPNMLNodeEnumerator.MoveNext
        ' Returns as soon as the active part has a node. The switch to the second part happens at
        ' most once between Resets, because _current is compared with _first.
        If _current.MoveNext() Then Return True
        If _current Is _first Then
          _current = _second
          Return _current.MoveNext()
        End If
        Return False
      End Function 'MoveNext

      Public Sub Reset() Implements IPNMLNodeEnumerator.Reset
        _first.Reset()
        _second.Reset()
        _current = _first
      End Sub 'Reset

    End Class 'PNMLNodeTwoEnumerators


    ''' <summary>
    ''' Concatenates this enumerable with another; both enumerators are taken now, so walking the
    ''' result consumes them.
    ''' </summary>
    Public Function AndThen(ByVal another As IPNMLNodeEnumerable _
           ) As PNMLNodeEnumerable

      Return New PNMLNodeEnumerableFromEnumerator(New _
            PNMLNodeTwoEnumerators(GetEnumerator(), another.GetEnumerator()))

    End Function 'AndThen

#End Region 'AndThen(another)
#End Region 'Enumerator manipulators.
  End Class


#End Region 'PNMLNodeEnumerable
#Region "PNMLNodes"

  ''' <summary>
  ''' Node set: Add skips a node that Contains already finds, on top of the base checks for Nothing
  ''' and Deleted.
  ''' </summary>
  Public Class PNMLNodes

    Inherits PNMLNodeSequence

    Public Sub New()

    End Sub 'New

    Public Overrides Sub Add( _
         ByVal value As PNMLNode _
         )
      If (Not Contains(value)) Then
        MyBase.Add(value)

      End If  'doesn't already contain a value

    End Sub  'Add

  End Class 'PNMLNodes

#End Region ' PNMLNodes
#Region "PNMLNodeStack"

  ''' <summary>
  ''' LIFO stack of nodes stored at the end of the list.
  ''' </summary>
  Public Class PNMLNodeStack

    Inherits PNMLNodeSequence
    Implements IPNMLNodeStack

    Public Sub New()

    End Sub 'New

    Public Function Pop _
            ( _
            ) As PNMLNode _
             Implements IPNMLNodeStack.Pop


      If (IsEmpty()) Then
        Return Nothing
      End If  'stack is empty

      ' The top is at Count - 1; once popped, that entry is gone from the list for good, unlike in
      ' PNMLNodeUpStack.
      Dim i As Integer = list.Count - 1
      Dim result As PNMLNode = CType(list(i),PNMLNode)
      RemoveAt(i)

      Return result
    End Function  'Pop

  End Class  'PNMLNodeStack

#End Region ' PNMLNodeStack
#Region "PNMLNodeUpStack"

  ''' <summary>
  ''' Node stack with redo: popped nodes stay in the list above the cursor, and Unpop returns them
  ''' in the reverse of the order they were popped.
  ''' </summary>
  Public Class PNMLNodeUpStack

    Inherits PNMLNodeSequence
    Implements IPNMLNodeUpStack

    ''' <summary>
    ''' Count of nodes currently on the stack; list entries at this index and above have been
    ''' popped.
    ''' </summary>
    Private current As Integer

    Public Sub New()

      current = 0
    End Sub 'New

#Region "Add(value)"

    Public Overrides Sub Add _
                         ( _
                          ByVal value As PNMLNode _
                         )

      ' Entries from current up go first, from the top down, so the indices still to be removed do
      ' not shift.
      For i As Integer = list.Count - 1 To current Step -1
        RemoveAt(i)
      Next i

      MyBase.Add(value)
      ' Set from list.Count because the base Add may have skipped the value. For [a] with current
      ' 0, Add(b) removes a and gives [b] with current 1.
      current = list.Count

    End Sub  'Add

#End Region ' Add(value)

    Public Function Pop _
                    ( _
                    ) As PNMLNode _
             Implements IPNMLNodeStack.Pop

      ' Refuses at cursor 0 even when popped nodes remain in the list; those are reachable only
      ' through Unpop.
      If IsEmpty() OrElse current <= 0 Then
        Return Nothing
      End If  'stack is empty

      current -= 1
      Return CType(list(current),PNMLNode)

    End Function  'Pop

    Public Function Unpop _
                    ( _
                    ) As PNMLNode _
             Implements IPNMLNodeUpStack.Unpop

      ' At the top there is nothing to redo, so Nothing is returned and the cursor stays put.
      If IsEmpty() OrElse current >= list.Count Then
        Return Nothing
      End If  'stack is empty

      current += 1
      Return CType(list(current - 1),PNMLNode)

    End Function  'Unpop

    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLNode)
      ' Found before removing, so the cursor adjustment uses the node's old position; a node not
      ' in the list gives -1 and leaves the cursor unchanged.
      Dim i As Integer = list.IndexOf(value)
      If i >= 0 AndAlso i < current Then current -= 1
      MyBase.Remove(value)
    End Sub

  End Class  'PNMLNodeUpStack

#End Region ' PNMLNodeUpStack
#Region "PNMLNodeSequence"

  ''' <summary>
  ''' Base node sequence: insertion-ordered ArrayList storage shared by the set and both stacks.
  ''' </summary>
  Public Class PNMLNodeSequence

    Inherits PNMLNodeEnumerable
    Implements IPNMLNodesCountable

    Private m_list As ArrayList

    Public Sub New()

      m_list = New ArrayList()
    End Sub  'New

    ''' <summary>
    ''' Protected Friend access to the raw list for subclasses and the nested enumerator; direct
    ''' writes bypass Add.
    ''' </summary>
    Protected Friend ReadOnly Property list As ArrayList
      Get
        Return m_list
      End Get
    End Property 'list

#Region "Add, Remove"

    ''' <summary>
    ''' Silently ignores Nothing and Deleted nodes; duplicates are stored as given.
    ''' </summary>
    Public Overridable Overloads Sub Add(ByVal value As _
                     PNMLNode) Implements IPNMLNodesCountable.Add
      If (value Is Nothing) Then Return
      If (value.Deleted) Then Return
      list.Add(value)
    End Sub

    ''' <summary>
    ''' Removes the first equal node, or nothing if it is absent.
    ''' </summary>
    Public Overridable Overloads Sub Remove _
                                     ( _
                                      ByVal value As PNMLNode _
                                     ) Implements IPNMLNodesCountable.Remove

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
    ''' Returns on the first MoveNext, so only the first node, list(0), is ever read.
    ''' </summary>
    Public ReadOnly Property One As PNMLNode Implements IPNMLNodesCountable.One

      Get

        Dim item As PNMLNode
        Dim etor As IPNMLNodeEnumerator = GetEnumerator()

        ' Only iterates once
        Do While etor.MoveNext()

          item = etor.Current
          Return item

        Loop

        Return Nothing 'empty set

      End Get

    End Property  'One

    Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLNode Implements IPNMLNodesCountable.Any

        Select Case list.Count

          Case 0  'empty set

            Return Nothing

          Case 1  'singleton

            Return CType(list(0),PNMLNode)

          Case Else  'multiple

            ' The floor of value times count picks an index; with 5 nodes and 0.99, floor(4.95) =
            ' 4, the last node.
            Dim index As Integer = CInt((System.Math.Floor((gen.NextDouble * (list.Count)))))
            Return CType(list(index),PNMLNode)

        End Select

    End Function  'Any

#End Region ' One, Any
#Region "Contains, IsEmpty, IsSingleton, Count"

    Public Function Contains _
                    ( _
                     ByVal value As PNMLNode _
                    ) As Boolean Implements IPNMLNodesCountable.Contains

      ' Equality is that of Equals, as used by ArrayList.Contains.
      Return list.Contains(value)

    End Function  'Contains

    Public Function IsEmpty() As Boolean Implements IPNMLNodesCountable.IsEmpty

      Return (list.Count = 0)

    End Function  'IsEmpty

    Public Function IsSingleton() As Boolean Implements IPNMLNodesCountable.IsSingleton

      Return (list.Count = 1)

    End Function  'IsSingleton

    Public Function Count _
                    ( _
                    ) As Integer _
             Implements IPNMLNodesCountable.Count

      Return list.Count

    End Function  'Count

#End Region ' Contains, IsEmpty, IsSingleton, Count
#Region "AddRange, RemoveRange, Clone, Clear"

        ''' <summary>
        ''' Adds one by one through Add, so a PNMLNodes target ignores nodes it already has.
        ''' </summary>
        Public Sub AddRange _
                   ( _
                    ByVal items As IPNMLNodeEnumerable _
                   ) Implements IPNMLNodesCountable.AddRange

            Dim item As PNMLNode
            Dim etor As IPNMLNodeEnumerator = items.GetEnumerator()

            Do While etor.MoveNext()

                item = etor.Current
                Add(item)

            Loop
        End Sub  'AddRange

    Public Sub RemoveRange _
               ( _
                ByVal items As IPNMLNodeEnumerable _
               ) Implements IPNMLNodesCountable.RemoveRange

      Dim item As PNMLNode
      Dim etor As IPNMLNodeEnumerator = items.GetEnumerator()

      Do While etor.MoveNext()

        item = etor.Current
        Remove(item)

      Loop

    End Sub  'RemoveRange

    ''' <summary>
    ''' Copies into a new PNMLNodes, so duplicates from a stack collapse. An up-stack's popped
    ''' entries above the cursor are copied too, since enumeration reads the whole list.
    ''' </summary>
    Public Function Clone _
                    ( _
                    ) As PNMLNodes Implements IPNMLNodesCountable.Clone

      Dim result As PNMLNodes = New PNMLNodes()
      result.AddRange(Me)
      Return result

    End Function  'Clone

    Public Overridable Sub Clear _
                  ( _
                  ) Implements IPNMLNodeCollection.Clear

      list.Clear()

    End Sub  'Clear

#End Region ' AddRange, RemoveRange, Clone, Clear
#Region "Enumerator manipulators inherited."

    Public Overrides Function GetEnumerator _
                              ( _
                               ) As IPNMLNodeEnumerator 'PNMLNodeEnumerable
      ' Enumerates the whole list in index order, including an up-stack's entries above the
      ' cursor.
      Return New PNMLNodeEnumeratorFromElements(Me)
    End Function 'GetEnumerator

#End Region 'Enumerator manipulators inherited.


#Region "PNMLNodeEnumerator"
    'Forward enumerator through iteration
    Private Class PNMLNodeEnumeratorFromElements
      Implements IPNMLNodeEnumerator

      ''' <summary>
      ''' Underlying ArrayList enumerator; it throws InvalidOperationException from MoveNext if the
      ''' list changes during the walk.
      ''' </summary>
      Private uEnumerator As IEnumerator

      Public Sub New( _
                    ByVal nodes As PNMLNodeSequence _
                    )
        uEnumerator = nodes.list.GetEnumerator()
      End Sub  'New

      Public Overridable Function MoveNext As Boolean _
                    Implements IPNMLNodeEnumerator.MoveNext
        Return uEnumerator.MoveNext()
      End Function  'MoveNext

      Public Sub Reset() Implements IPNMLNodeEnumerator.Reset
        uEnumerator.Reset()
      End Sub  'Reset

      Public ReadOnly Property Current As PNMLNode Implements IPNMLNodeEnumerator.Current
        Get
          ' Cast back from Object; Add only stores PNMLNode values.
          Return CType(uEnumerator.Current,PNMLNode)
        End Get
      End Property  'Current

    End Class  'PNMLNodeEnumeratorFromElements
#End Region 'PNMLNodeEnumerator
  End Class  'PNMLNodeSequence

#End Region ' PNMLNodeSequence

End Namespace 'PNML.Collections
