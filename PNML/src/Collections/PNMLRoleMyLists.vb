' Specializes the role sequence in three ways: a list that ignores duplicates, a last-in-first-out
' stack, and a cursor stack. The cursor stack's Pop and Unpop move a cursor over entries that are
' kept in the list, and its Add cuts off everything from the cursor onward before appending. In
' the cursor stack, _current is the number of entries before the cursor, kept between 0 and the
' list length.
Namespace PNML.Collections

    Public Class PNMLRoles : Inherits PNMLRoleSequence

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub Add(ByVal value As PNMLRole)
            ' A role already present, as judged by the list's Contains, is not added again.
            If Not Contains(value) Then MyBase.Add(value)
        End Sub

    End Class


    Public Class PNMLRoleStack : Inherits PNMLRoleSequence : Implements IPNMLRoleStack

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Takes the last role off the list and returns it, or returns Nothing when the stack is
        ''' empty.
        ''' </summary>
        Public Function Pop() As PNMLRole Implements IPNMLRoleStack.Pop
            If Me.IsEmpty Then
                Return Nothing
            Else
                Dim lastpos As Integer
                lastpos = list.Count - 1
                Pop = DirectCast(list(lastpos), PNMLRole)
                list.RemoveAt(lastpos)
            End If
        End Function

    End Class


    Public Class PNMLRoleUpStack : Inherits PNMLRoleSequence : Implements IPNMLRoleUpStack

        Public Sub New()
            MyBase.New()
            _current = 0
        End Sub

        ''' <summary>
        ''' Entries at or after the cursor are discarded. With [a,b,c] and the cursor at 1, Add(d)
        ''' leaves [a,d] with the cursor at 2.
        ''' </summary>
        Public Overrides Sub Add(ByVal value As PNMLRole)
            Dim i As Integer
            For i = list.Count - 1 To _current Step -1
                Me.RemoveAt(i)
            Next
            MyBase.Add(value)
            _current = list.Count
        End Sub

        ''' <summary>
        ''' Moves the cursor back one place and returns that role without removing it.
        ''' </summary>
        Public Function Pop() As PNMLRole Implements IPNMLRoleUpStack.Pop
            If Me.IsEmpty OrElse _current <= 0 Then
                Return Nothing
            Else
                _current -= 1
                Pop = DirectCast(list(_current), PNMLRole)
            End If
        End Function

        ''' <summary>
        ''' Advances the cursor over a previously popped role, returning Nothing when the cursor is
        ''' already at the end.
        ''' </summary>
        Public Function Unpop() As PNMLRole Implements IPNMLRoleUpStack.Unpop
            If Me.IsEmpty OrElse _current >= list.Count Then
                Return Nothing
            Else
                _current += 1
                Unpop = DirectCast(list(_current - 1), PNMLRole)
            End If
        End Function

        Private _current As Integer

        ' Removing an entry below the cursor moves the cursor down.
        Public Overrides Sub Remove(ByVal value As PNMLRole)
            ' The index is taken before removal, because entries after the removed one shift down
            ' and the cursor must follow them only when the role was below it.
            Dim i As Integer = list.IndexOf(value)
            If i >= 0 AndAlso i < _current Then _current -= 1
            MyBase.Remove(value)
        End Sub

    End Class

End Namespace
