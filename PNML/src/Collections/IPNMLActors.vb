' Keeps a set of actors in an ArrayList: Add drops Nothing and anything already present, so each
' actor is held at most once. Any draws a random index from the generator. AddRange and Clone both
' feed their items through Add. Enumeration wraps the list's own enumerator in a typed adapter.
' IPNMLActorEnumerablee turns one existing enumerator into an enumerable.
Namespace PNML.Collections
Public NotInheritable Class PNMLIActors
    Implements IPNMLIActorsCountable
    ' implementation of a bag class
    Private list As New ArrayList

    Public Sub Add(ByVal value As IPNMLActor) Implements IPNMLActorsWritable.Add
        ' Contains uses the list's equality test, so an actor equal to one already held counts as
        ' a duplicate and is skipped.
        If value Is Nothing OrElse Me.Contains(value) Then Exit Sub
        list.Add(value)
    End Sub

    Public Sub Remove(ByVal value As IPNMLActor) Implements IPNMLActorsWritable.Remove
        ' ArrayList.Remove deletes only the first match; because Add forbids duplicates, that is
        ' the only one.
        If list.Contains(value) Then
            list.Remove(value)
        End If
    End Sub


    Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As IPNMLActor Implements IPNMLActorsReadable.Any
        ' With zero or one actor no number is drawn from gen, so the generator's sequence does not
        ' advance.
        Select Case list.Count
            Case 0
                Return Nothing
            Case 1
                Return CType(list(0), IPNMLActor)
            Case Else
                ' The draw is scaled by the count and floored: with 4 actors, a draw of 0.6 gives
                ' Floor(2.4) = 2, the third actor.
                Dim i As Integer = Math.Floor(gen.NextDouble * list.Count)
                Return CType(list(i), IPNMLActor)
        End Select

    End Function

    Public Function Contains(ByVal value As IPNMLActor) As Boolean Implements IIPNMLActorsRO.Contains
        Return list.Contains(value)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLIActorsCountable.IsEmpty
        Return list.Count = 0
    End Function

    Public Function IsSingleton() As Boolean Implements IIPNMLActorsRO.IsSingleton
        Return list.Count = 1
    End Function

    Public Function Count() As Integer Implements IPNMLIActorsCountable.Count
        Return list.Count
    End Function

    Public Overloads Sub AddRange(ByVal items As IIPNMLActorEnumerable) Implements IPNMLActorsWritable.AddRange
        Dim i As IPNMLActor
        For Each i In items
            Add(i)
        Next
    End Sub

    Public Function Clone() As PNMLIActors Implements IIPNMLActorsRO.Clone
        Clone = New PNMLIActors
        ' The copy gets its own list, filled through Add, so later changes to either bag do not
        ' affect the other.
        Clone.AddRange(Me)
    End Function

    Public Sub Clear() Implements IPNMLActorsWritable.Clear
        list.Clear()
    End Sub

    Public Function GetEnumerator() As IIPNMLActorEnumerator Implements IIPNMLActorEnumerable.GetEnumerator
        ' The enumerator reads the live list, and the ArrayList enumerator fails if the bag
        ' changes while it is in use.
        GetEnumerator = New IPNMLActorEnumerator(list.GetEnumerator)
    End Function

    ' Implements the system enumerators
    Private Class IPNMLActorEnumerator
        Implements IIPNMLActorEnumerator
        Protected uEnumerator As IEnumerator

        Sub New(ByVal uEnumerator As IEnumerator)
            Me.uEnumerator = uEnumerator
        End Sub

        Public Overridable Function MoveNext() As Boolean Implements IIPNMLActorEnumerator.MoveNext
            Return uEnumerator.MoveNext
        End Function

        Public Sub Reset() Implements IIPNMLActorEnumerator.Reset
            uEnumerator.Reset()
        End Sub

        Public ReadOnly Property Current() As IPNMLActor Implements IIPNMLActorEnumerator.Current
            Get
                Current = CType(uEnumerator.Current, IPNMLActor)
            End Get
        End Property

    End Class
End Class
Public NotInheritable Class IPNMLActorEnumerablee
    Implements IIPNMLActorEnumerable
    Private _enumerator As IIPNMLActorEnumerator
    Public Sub New(ByVal enumerator As IIPNMLActorEnumerator)
        _enumerator = enumerator
    End Sub
    ''' <summary>
    ''' Every call returns the one enumerator given to the constructor, so a second walk starts
    ''' where the first ended unless Reset is called first.
    ''' </summary>
    Private Function IIPNMLActorEnumerable_GetEnumerator() As IIPNMLActorEnumerator Implements IIPNMLActorEnumerable.GetEnumerator
        Return _enumerator
    End Function
End Class
End Namespace
