' An ordered, ArrayList-backed collection of transitions that allows duplicates and silently
' refuses Nothing and deleted transitions. Derived classes change its rules by overriding Add and
' Remove. The bulk methods call those overrides once per item, and Clone relies on the
' duplicate-free subclass. Each GetEnumerator call returns a new enumerator over the current list,
' which the base-class views wrap.
Imports PNML
Imports PNMLUtilities

Namespace PNML.Collections
Public Class PNMLTransitionSequence
    Inherits PNMLTransitionEnumerable
    Implements IPNMLTransitionsCountable


    'Protégé pour que les descendants puissent utiliser des piles
    Private m_list As ArrayList

    ''' <summary>
    ''' Derived stacks read and shorten the list through this property.
    ''' </summary>
    Protected Friend ReadOnly Property list() As ArrayList
        Get
            Return m_list
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        m_list = New ArrayList
    End Sub

    ''' <summary>
    ''' A transition marked Deleted is rejected here, so it can never be stored through Add or
    ''' AddRange.
    ''' </summary>
    Public Overridable Sub Add(ByVal value As PNMLTransition) Implements IPNMLTransitionsCountable.Add
        If value Is Nothing Then
            Exit Sub
        End If
        If (value.Deleted()) Then
            Exit Sub
        End If
        list.Add(value)
    End Sub

    ''' <summary>
    ''' Only the first matching transition is removed, and a missing one is ignored.
    ''' </summary>
    Public Overridable Sub Remove(ByVal value As PNMLTransition) Implements IPNMLTransitionsCountable.Remove
        list.Remove(value)
    End Sub

    Protected Friend Sub RemoveAt(ByVal i As Integer)
        list.RemoveAt(i)
    End Sub

    ''' <summary>
    ''' Yields the first transition, or Nothing for an empty sequence; the loop body returns
    ''' immediately.
    ''' </summary>
    Public ReadOnly Property One() As PNMLTransition Implements IPNMLTransitionsCountable.One
        Get
            Dim enumerator As IPNMLTransitionEnumerator = GetEnumerator()

            Do While enumerator.MoveNext
                Return enumerator.Current
            Loop
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uniform choice: index = floor(r * Count), which spans 0 to Count - 1 when r is in [0, 1).
    ''' Example: with Count 3 and r 0.9, floor(2.7) = 2 returns the last transition. With 0 or 1
    ''' elements no number is drawn.
    ''' </summary>
    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLTransition Implements IPNMLTransitionsCountable.Any
        Select Case list.Count
            Case 0
                Return Nothing
            Case 1
                Return CType(list(0), PNMLTransition)
            Case Else
                Dim indice As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
                Return CType(list(indice), PNMLTransition)
        End Select
    End Function

    Public Function Contains(ByVal value As PNMLTransition) As Boolean Implements IPNMLTransitionsCountable.Contains
        Return list.Contains(value)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLTransitionsCountable.IsEmpty
        Return (list.Count = 0)
    End Function

    Public Function IsSingleton() As Boolean Implements IPNMLTransitionsCountable.IsSingleton
        Return (list.Count = 1)
    End Function

    Public Function Count() As Integer Implements IPNMLTransitionsCountable.Count
        Return list.Count
    End Function


    ''' <summary>
    ''' Each item goes through the overridable Add, so a set subclass skips repeats and an up-stack
    ''' truncates above its cursor.
    ''' </summary>
    Public Sub AddRange(ByVal items As IPNMLTransitionEnumerable) Implements IPNMLTransitionsCountable.AddRange
        Dim enumerator As IPNMLTransitionEnumerator = items.GetEnumerator
        Do While enumerator.MoveNext
            Dim current As PNMLTransition = enumerator.Current
            Add(current)
        Loop
    End Sub

    Public Sub RemoveRange(ByVal items As IPNMLTransitionEnumerable) Implements IPNMLTransitionsCountable.RemoveRange
        Dim enumerator As IPNMLTransitionEnumerator = items.GetEnumerator
        Do While enumerator.MoveNext
            Dim current As PNMLTransition = enumerator.Current
            Remove(current)
        Loop
    End Sub

    ''' <summary>
    ''' The result is a PNMLTransitions, so repeated transitions appear only once in the clone.
    ''' </summary>
    Public Function Clone() As PNMLTransitions Implements IPNMLTransitionsCountable.Clone
        Dim result As New PNMLTransitions
        result.AddRange(Me)
        Return result
    End Function

    Public Overridable Sub Clear() Implements IPNMLTransitionsCountable.Clear
        list.Clear()
    End Sub

    Public Overrides Function GetEnumerator() As IPNMLTransitionEnumerator
        Return New PNMLTransitionEnumeratorFromElements(Me)
    End Function

    ''' <summary>
    ''' Casts each stored element to PNMLTransition when Current is read.
    ''' </summary>
    Private Class PNMLTransitionEnumeratorFromElements
        Implements IPNMLTransitionEnumerator

        Private uEnumerator As IEnumerator
        Public Sub New(ByVal nodes As PNMLTransitionSequence)
            uEnumerator = nodes.list.GetEnumerator
        End Sub

        Public Overridable Function MoveNext() As Boolean _
                Implements IPNMLTransitionEnumerator.MoveNext
            Return uEnumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IPNMLTransitionEnumerator.Reset
            uEnumerator.Reset()
        End Sub

        Public ReadOnly Property Current() As PNMLTransition _
            Implements IPNMLTransitionEnumerator.Current
            Get
                Return CType(uEnumerator.Current, PNMLTransition)
            End Get
        End Property
    End Class
End Class
End Namespace
