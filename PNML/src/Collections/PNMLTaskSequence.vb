' Holds tasks in an ArrayList in insertion order, and the same task may appear more than once. Add
' skips Nothing and deleted tasks, and it is the single entry point that AddRange, and Clone
' through PNMLTasks, build on. AddRange and RemoveRange route every element through the
' overridable Add and Remove, so subclass overrides also apply to bulk changes. One, Any and
' enumeration all read the same underlying list, which the protected list property exposes to
' subclasses.
Imports PNML.Collections

Namespace PNML.Collections

#Region "Sequence"

Public Class PNMLTaskSequence
    Inherits PNMLTaskEnumerable
    Implements IPNMLTasksCountable

    ' a sequence of elements, possibly with repetitions

    Protected Friend ReadOnly Property list() As ArrayList
        'Protected but will have to be overridden with care
        Get
            ' Returns the live m_list rather than a copy, so subclasses and the private enumerator
            ' work on the same storage.
            Return m_list
        End Get
    End Property

    Dim m_list As New ArrayList

    ''' <summary>
    ''' Nothing and tasks flagged Deleted are ignored silently. Duplicates are kept, so the same
    ''' task can occur several times.
    ''' </summary>
    Public Overridable Overloads Sub Add(ByVal value As PNMLTask) Implements IPNMLTasksCountable.Add
        If value Is Nothing Then Return
        If value.Deleted Then Return
        list.Add(value)
    End Sub
    Public Overridable Overloads Sub Remove(ByVal value As PNMLTask) Implements IPNMLTasksCountable.Remove
        ' removes (first occurrence of) value; does nothing if value is not present
        list.Remove(value)
    End Sub

    Protected Friend Sub RemoveAt(ByVal i As Integer)
        ' removes item at index i;
        list.RemoveAt(i)
    End Sub
    ''' <summary>
    ''' Returns the first element in list order, or Nothing when the list is empty, because the loop
    ''' returns on its first pass.
    ''' </summary>
    Public ReadOnly Property One() As PNMLTask Implements IPNMLTaskSequenceRO.One
        ' In effect choose "at random" (non-deterministically)
        Get
            For Each place As PNMLTask In Me
                Return place
            Next
            Return Nothing
        End Get
    End Property
    Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTask Implements IPNMLTaskSequenceRO.Any
        Select Case list.Count
            Case 0 : Return Nothing
            Case 1 : Return CType(list(0), PNMLTask)
            Case Else
                ' The index is floor(draw × Count): with four tasks and a draw of 0.6, floor(2.4)
                ' picks element 2. A one-element list returns that element without drawing.
                Dim i As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
                Return CType(list(i), PNMLTask)
        End Select
    End Function

    Public Overloads Function Contains(ByVal value As PNMLTask) As Boolean Implements IPNMLTaskEnumerableRO.Contains
        Return list.Contains(value)
    End Function
    Public Function IsEmpty() As Boolean Implements IPNMLTaskEnumerableRO.IsEmpty
        Return (list.Count = 0)
    End Function
    Public Function IsSingleton() As Boolean Implements IPNMLTaskSequenceRO.IsSingleton
        Return (list.Count = 1)
    End Function
    Public Function Count() As Integer Implements IPNMLTasksCountable.Count
        Return list.Count
    End Function

    ''' <summary>
    ''' Each item goes through Add, so Nothing and deleted tasks are filtered and any override of
    ''' Add applies.
    ''' </summary>
    Public Sub AddRange(ByVal items As IPNMLTaskEnumerable) Implements IPNMLTasksCountable.AddRange
        For Each place As PNMLTask In items
            Add(place)
        Next
    End Sub
    ''' <summary>
    ''' Removes one occurrence per enumerated item, so an item listed twice in items removes two
    ''' copies.
    ''' </summary>
    Public Sub RemoveRange(ByVal items As IPNMLTaskEnumerable) Implements IPNMLTasksCountable.RemoveRange
        For Each place As PNMLTask In items
            Remove(place)
        Next
    End Sub

    ''' <summary>
    ''' The copy is a new PNMLTasks filled through its own AddRange, not another PNMLTaskSequence.
    ''' </summary>
    Public Overloads Function Clone() As PNMLTasks Implements IPNMLTasksCountable.Clone
        Dim newTasks As New PNMLTasks
        newTasks.AddRange(Me)
        Return newTasks
    End Function

    Public Overridable Overloads Sub Clear() Implements IPNMLTasksCountable.Clear
        list.Clear()
    End Sub
    Private Class PNMLTaskEnumeratorFromElements
        Implements IPNMLTaskEnumerator

        ' enumerates elements of an TaskSequence or any other collection
        Dim uEnumerator As IEnumerator
        Sub New(ByVal nodes As PNMLTaskSequence)
            ' Walks the ArrayList enumerator directly, so the sequence must not be changed during
            ' a For Each over it.
            uEnumerator = nodes.list.GetEnumerator()
        End Sub
        Public Overridable Function MoveNext() As Boolean Implements IPNMLTaskEnumerator.MoveNext
            Return uEnumerator.MoveNext()
        End Function
        Public Sub Reset() Implements IPNMLTaskEnumerator.Reset
            uEnumerator.Reset()
        End Sub
        Public ReadOnly Property Current() As PNMLTask Implements IPNMLTaskEnumerator.Current
            Get
                Return CType(uEnumerator.Current, PNMLTask)
            End Get
        End Property
    End Class
    Public Overrides Function GetEnumerator() As IPNMLTaskEnumerator
        Return New PNMLTaskEnumeratorFromElements(Me)
    End Function
End Class
#End Region

End Namespace
