' Stores PNMLRole values in order in an ArrayList, and serves as the base for the role list and
' stack classes. Add silently skips Nothing and deleted roles. The range operations call the
' overridable Add and Remove for each item, so subclass rules apply. Enumeration wraps the
' ArrayList's own enumerator, and the class inherits lazy filtering, mapping and concatenation.
' Clone produces a PNMLRoles, which drops duplicates.
Imports System
Imports System.Collections

Namespace PNML.Collections

    ' The classes defined here are simple sequences

    Public Class PNMLRoleSequence : Inherits PNMLRoleEnumerable _
        : Implements IPNMLRolesCountable

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Subclasses use this list directly, which bypasses the checks in Add.
        ''' </summary>
        Protected Friend ReadOnly Property list() As ArrayList
            Get
                Return _list
            End Get
        End Property

        ''' <summary>
        ''' Nothing and deleted roles are dropped without an error.
        ''' </summary>
        Public Overridable Sub [Add](ByVal value As PNMLRole) Implements IPNMLRolesCountable.Add
            If value Is Nothing Then
                Return
            End If
            If (value.Deleted()) Then
                Return
            End If
            list.[Add](value)
        End Sub

        ''' <summary>
        ''' Removes the first matching role only, and does nothing if the role is absent.
        ''' </summary>
        Public Overridable Sub Remove(ByVal value As PNMLRole) Implements IPNMLRolesCountable.Remove
            list.Remove(value)
        End Sub

        Protected Friend Sub RemoveAt(ByVal i As Integer)
            list.RemoveAt(i)
        End Sub

        ''' <summary>
        ''' The first role in enumeration order, or Nothing when the sequence is empty.
        ''' </summary>
        Public ReadOnly Property One() As PNMLRole Implements IPNMLRolesCountableRO.One
            Get
                Dim item As PNMLRole
                For Each item In Me
                    Return item
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Uniform pick: a draw in [0,1) times the count is floored to an index, so with 5 roles a
        ''' draw of 0.9 gives index 4. The index stays in range only while the draw is below 1.
        ''' </summary>
        Public Function Any(ByVal gen As pnmlutilities.IUniform01RandomGenerator) As PNMLRole _
           Implements IPNMLRolesCountableRO.Any
            Select Case list.Count
                Case 0 : Return Nothing
                Case 1 : Return DirectCast(list(0), PNMLRole)
                Case Else
                    Dim n As Integer
                    n = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
                    Return DirectCast(list(n), PNMLRole)
            End Select
        End Function

        Public Function Contains(ByVal value As PNMLRole) As Boolean Implements IPNMLRolesCountable.Contains
            Return list.Contains(value)
        End Function

        Public Function IsEmpty() As Boolean Implements IPNMLRolesCountable.IsEmpty
            Return list.Count = 0
        End Function

        Public Function IsSingleton() As Boolean Implements IPNMLRolesCountable.IsSingleton
            Return list.Count = 1
        End Function

        Public Function Count() As Integer Implements IPNMLRolesCountable.Count
            Return list.Count
        End Function

        ''' <summary>
        ''' Goes through the overridable Add for each role, so duplicate or cursor rules in
        ''' subclasses are applied.
        ''' </summary>
        Public Sub AddRange(ByVal items As IPNMLRoleEnumerable) Implements IPNMLRolesCountable.AddRange
            Dim item As PNMLRole
            For Each item In items
                Me.[Add](item)
            Next
        End Sub

        ''' <summary>
        ''' Goes through the overridable Remove for each role, letting subclasses keep their own
        ''' state consistent.
        ''' </summary>
        Public Sub RemoveRange(ByVal items As IPNMLRoleEnumerable) Implements IPNMLRolesCountable.RemoveRange
            Dim item As PNMLRole
            For Each item In items
                Me.Remove(item)
            Next
        End Sub

        ''' <summary>
        ''' Always produces a duplicate-free PNMLRoles, whatever the runtime type of this sequence.
        ''' </summary>
        Public Function Clone() As PNMLRoles Implements IPNMLRolesCountableRO.Clone
            Clone = New PNMLRoles
            Clone.AddRange(Me)
        End Function

        Public Overridable Sub Clear() Implements IPNMLRolesCountable.Clear
            _list.Clear()
        End Sub

        Public Overrides Function GetEnumerator() As IPNMLRoleEnumerator
            Return New PNMLRoleEnumeratorFromElements(Me)
        End Function


        ''' <summary>
        ''' Walks the backing ArrayList. Changing the list during a pass makes the ArrayList
        ''' enumerator throw InvalidOperationException.
        ''' </summary>
        Private Class PNMLRoleEnumeratorFromElements : Implements IPNMLRoleEnumerator

            Private uEnumerator As IEnumerator

            Public Sub New(ByVal nodes As PNMLRoleSequence)
                uEnumerator = nodes.list.GetEnumerator()
            End Sub

            Public Overridable Function MoveNext() As Boolean Implements IPNMLRoleEnumerator.MoveNext
                Return uEnumerator.MoveNext()
            End Function

            Public Sub Reset() Implements IPNMLRoleEnumerator.Reset
                uEnumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As PNMLRole Implements IPNMLRoleEnumerator.Current
                Get
                    Return DirectCast(uEnumerator.Current, PNMLRole)
                End Get
            End Property

        End Class

        Private _list As New ArrayList

    End Class

End Namespace
