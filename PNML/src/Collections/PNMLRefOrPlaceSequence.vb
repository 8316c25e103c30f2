' Provides an ordered collection of PNMLRefOrPlace values backed by an ArrayList, which the list
' and stack subclasses build on. Add rejects Nothing and deleted elements. AddRange and
' RemoveRange go through the overridable Add and Remove, so subclass rules apply item by item.
' Enumeration wraps the ArrayList enumerator, and the class inherits the lazy Only, WithAll and
' AndThen operations. Clone copies into a PNMLRefOrPlaces, which drops duplicates.
Imports System
Imports System.Collections

Namespace PNML.Collections

    ' The classes defined here are simple sequences

    Public Class PNMLRefOrPlaceSequence : Inherits PNMLRefOrPlaceEnumerable _
        : Implements IPNMLRefOrPlacesCountable

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Gives subclasses direct access to the backing list, which bypasses the checks in Add.
        ''' </summary>
        Protected Friend ReadOnly Property list() As ArrayList
            Get
                Return _list
            End Get
        End Property

        ''' <summary>
        ''' Null and deleted elements are silently ignored rather than stored.
        ''' </summary>
        Public Overridable Sub [Add](ByVal value As PNMLRefOrPlace) Implements IPNMLRefOrPlacesCountable.Add
            If value Is Nothing Then
                Return
            End If
            If (value.Deleted()) Then
                Return
            End If
            list.[Add](value)
        End Sub

        ''' <summary>
        ''' Removes only the first occurrence, and does nothing when the value is absent.
        ''' </summary>
        Public Overridable Sub Remove(ByVal value As PNMLRefOrPlace) Implements IPNMLRefOrPlacesCountable.Remove
            list.Remove(value)
        End Sub

        Protected Friend Sub RemoveAt(ByVal i As Integer)
            list.RemoveAt(i)
        End Sub

        ''' <summary>
        ''' Returns the first element in enumeration order, or Nothing when the sequence is empty.
        ''' </summary>
        Public ReadOnly Property One() As PNMLRefOrPlace Implements IPNMLRefOrPlacesCountableRO.One
            Get
                Dim item As PNMLRefOrPlace
                For Each item In Me
                    Return item
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Picks an index uniformly by scaling a draw in [0,1) by the count. With 4 elements and a
        ''' draw of 0.6, floor(2.4) gives index 2. The index stays in range only while the draw is
        ''' below 1.
        ''' </summary>
        Public Function Any(ByVal gen As pnmlutilities.IUniform01RandomGenerator) As PNMLRefOrPlace _
           Implements IPNMLRefOrPlacesCountableRO.Any
            Select Case list.Count
                Case 0 : Return Nothing
                Case 1 : Return DirectCast(list(0), PNMLRefOrPlace)
                Case Else
                    Dim n As Integer
                    n = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
                    Return DirectCast(list(n), PNMLRefOrPlace)
            End Select
        End Function

        Public Function Contains(ByVal value As PNMLRefOrPlace) As Boolean Implements IPNMLRefOrPlacesCountable.Contains
            Return list.Contains(value)
        End Function

        Public Function IsEmpty() As Boolean Implements IPNMLRefOrPlacesCountable.IsEmpty
            Return list.Count = 0
        End Function

        Public Function IsSingleton() As Boolean Implements IPNMLRefOrPlacesCountable.IsSingleton
            Return list.Count = 1
        End Function

        Public Function Count() As Integer Implements IPNMLRefOrPlacesCountable.Count
            Return list.Count
        End Function

        ''' <summary>
        ''' Each item goes through the overridable Add, so a subclass's duplicate or cursor rules
        ''' apply to every item.
        ''' </summary>
        Public Sub AddRange(ByVal items As IPNMLRefOrPlaceEnumerable) Implements IPNMLRefOrPlacesCountable.AddRange
            Dim item As PNMLRefOrPlace
            For Each item In items
                Me.[Add](item)
            Next
        End Sub

        ''' <summary>
        ''' Each item goes through the overridable Remove, so a subclass can adjust its own state
        ''' for every removal.
        ''' </summary>
        Public Sub RemoveRange(ByVal items As IPNMLRefOrPlaceEnumerable) Implements IPNMLRefOrPlacesCountable.RemoveRange
            Dim item As PNMLRefOrPlace
            For Each item In items
                Me.Remove(item)
            Next
        End Sub

        ''' <summary>
        ''' The copy is always a duplicate-free PNMLRefOrPlaces, whatever the runtime type of this
        ''' sequence.
        ''' </summary>
        Public Function Clone() As PNMLRefOrPlaces Implements IPNMLRefOrPlacesCountableRO.Clone
            Clone = New PNMLRefOrPlaces
            Clone.AddRange(Me)
        End Function

        Public Overridable Sub Clear() Implements IPNMLRefOrPlacesCountable.Clear
            _list.Clear()
        End Sub

        Public Overrides Function GetEnumerator() As IPNMLRefOrPlaceEnumerator
            Return New PNMLRefOrPlaceEnumeratorFromElements(Me)
        End Function


        ''' <summary>
        ''' Walks the backing ArrayList. Changing the list during a pass makes the ArrayList
        ''' enumerator throw InvalidOperationException.
        ''' </summary>
        Private Class PNMLRefOrPlaceEnumeratorFromElements : Implements IPNMLRefOrPlaceEnumerator

            Private uEnumerator As IEnumerator

            Public Sub New(ByVal nodes As PNMLRefOrPlaceSequence)
                uEnumerator = nodes.list.GetEnumerator()
            End Sub

            Public Overridable Function MoveNext() As Boolean Implements IPNMLRefOrPlaceEnumerator.MoveNext
                Return uEnumerator.MoveNext()
            End Function

            Public Sub Reset() Implements IPNMLRefOrPlaceEnumerator.Reset
                uEnumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As PNMLRefOrPlace Implements IPNMLRefOrPlaceEnumerator.Current
                Get
                    Return DirectCast(uEnumerator.Current, PNMLRefOrPlace)
                End Get
            End Property

        End Class

        Private _list As New ArrayList

    End Class

End Namespace
