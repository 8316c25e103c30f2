' Keeps transition-place arcs in an ArrayList in insertion order and builds counting, membership,
' random pick, bulk add and remove, and cloning on it. Add drops Nothing and deleted arcs but
' accepts duplicates. Subclasses override Add and Remove. AddRange and RemoveRange send every item
' through those overridable methods, so subclass rules apply to each item. GetEnumerator makes a
' new enumerator over the live list on each call, and the base-class views wrap it.
Imports PNML
Imports PNMLUtilities

Namespace PNML.Collections
Public Class PNMLTransPlaceArcSequence
    Inherits PNMLTransPlaceArcEnumerable
    Implements IPNMLTransPlaceArcsCountable


    'Protégé pour que les descendants puissent utiliser des piles
    Private m_list As ArrayList

    ''' <summary>
    ''' Lets derived classes index, pop and truncate the list directly, as the stack variants do.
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
    ''' An arc whose Deleted flag is set never enters the sequence, whether through Add or AddRange.
    ''' </summary>
    Public Overridable Sub Add(ByVal value As PNMLTransPlaceArc) Implements IPNMLTransPlaceArcsCountable.Add
        If value Is Nothing Then
            Exit Sub
        End If
        If (value.Deleted()) Then
            Exit Sub
        End If
        list.Add(value)
    End Sub

    ''' <summary>
    ''' ArrayList.Remove takes out only the first equal element and does nothing when none matches.
    ''' </summary>
    Public Overridable Sub Remove(ByVal value As PNMLTransPlaceArc) Implements IPNMLTransPlaceArcsCountable.Remove
        list.Remove(value)
    End Sub

    Protected Friend Sub RemoveAt(ByVal i As Integer)
        list.RemoveAt(i)
    End Sub

    ''' <summary>
    ''' Returns the first arc in list order, or Nothing when the list is empty; the loop returns on
    ''' its first pass.
    ''' </summary>
    Public ReadOnly Property One() As PNMLTransPlaceArc Implements IPNMLTransPlaceArcsCountable.One
        Get
            Dim enumerator As IPNMLTransPlaceArcEnumerator = GetEnumerator()

            Do While enumerator.MoveNext
                Return enumerator.Current
            Loop
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Picks index floor(r * Count) with r from the generator, which covers 0 to Count - 1 for r in
    ''' [0, 1). Example: with Count 4 and r 0.6, floor(2.4) = 2 selects the third arc. A single
    ''' element is returned without drawing.
    ''' </summary>
    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLTransPlaceArc Implements IPNMLTransPlaceArcsCountable.Any
        Select Case list.Count
            Case 0
                Return Nothing
            Case 1
                Return CType(list(0), PNMLTransPlaceArc)
            Case Else
                Dim indice As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
                Return CType(list(indice), PNMLTransPlaceArc)
        End Select
    End Function

    Public Function Contains(ByVal value As PNMLTransPlaceArc) As Boolean Implements IPNMLTransPlaceArcsCountable.Contains
        Return list.Contains(value)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLTransPlaceArcsCountable.IsEmpty
        Return (list.Count = 0)
    End Function

    Public Function IsSingleton() As Boolean Implements IPNMLTransPlaceArcsCountable.IsSingleton
        Return (list.Count = 1)
    End Function

    Public Function Count() As Integer Implements IPNMLTransPlaceArcsCountable.Count
        Return list.Count
    End Function


    Public Sub AddRange(ByVal items As IPNMLTransPlaceArcEnumerable) Implements IPNMLTransPlaceArcsCountable.AddRange
        Dim enumerator As IPNMLTransPlaceArcEnumerator = items.GetEnumerator
        Do While enumerator.MoveNext
            Dim current As PNMLTransPlaceArc = enumerator.Current
            Add(current)
        Loop
    End Sub

    Public Sub RemoveRange(ByVal items As IPNMLTransPlaceArcEnumerable) Implements IPNMLTransPlaceArcsCountable.RemoveRange
        Dim enumerator As IPNMLTransPlaceArcEnumerator = items.GetEnumerator
        Do While enumerator.MoveNext
            Dim current As PNMLTransPlaceArc = enumerator.Current
            Remove(current)
        Loop
    End Sub

    ''' <summary>
    ''' The copy is a PNMLTransPlaceArcs, whose Add skips arcs already present, so duplicates here
    ''' collapse to one in the clone.
    ''' </summary>
    Public Function Clone() As PNMLTransPlaceArcs Implements IPNMLTransPlaceArcsCountable.Clone
        Dim result As New PNMLTransPlaceArcs
        result.AddRange(Me)
        Return result
    End Function

    Public Overridable Sub Clear() Implements IPNMLTransPlaceArcsCountable.Clear
        list.Clear()
    End Sub

    Public Overrides Function GetEnumerator() As IPNMLTransPlaceArcEnumerator
        Return New PNMLTransPlaceArcEnumeratorFromElements(Me)
    End Function

    ''' <summary>
    ''' Adapter that casts each ArrayList element to PNMLTransPlaceArc as it is read.
    ''' </summary>
    Private Class PNMLTransPlaceArcEnumeratorFromElements
        Implements IPNMLTransPlaceArcEnumerator

        Private uEnumerator As IEnumerator
        Public Sub New(ByVal nodes As PNMLTransPlaceArcSequence)
            uEnumerator = nodes.list.GetEnumerator
        End Sub

        Public Overridable Function MoveNext() As Boolean _
                Implements IPNMLTransPlaceArcEnumerator.MoveNext
            Return uEnumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IPNMLTransPlaceArcEnumerator.Reset
            uEnumerator.Reset()
        End Sub

        Public ReadOnly Property Current() As PNMLTransPlaceArc _
            Implements IPNMLTransPlaceArcEnumerator.Current
            Get
                Return CType(uEnumerator.Current, PNMLTransPlaceArc)
            End Get
        End Property
    End Class
End Class
End Namespace
