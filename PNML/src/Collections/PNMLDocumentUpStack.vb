Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Class PNMLDocumentUpStack

        Inherits PNMLDocumentSequence

        Implements IPNMLDocumentUpStack

        ''' <summary>
        ''' Cursor into the list; Pop and Unpop move it without removing any items.
        ''' </summary>
        Private current As Integer


    Public Sub New()
        MyBase.New()
        current = 0
    End Sub 'New


    ''' <summary>
    ''' Entries from index current on are dropped before appending, so a new Add discards what Unpop
    ''' could still have reached.
    ''' </summary>
    Public Overrides Sub Add(ByVal value As PNMLDocument)
        Dim i As Integer
        For i = list.Count() - 1 To current Step -1
            RemoveAt(i)
        Next
        MyBase.Add(value)
        current = list.Count
    End Sub 'Add


    Public Function Pop() As PNMLDocument Implements IPNMLDocumentUpStack.Pop
        If IsEmpty() OrElse current <= 0 Then Return Nothing
        ' Steps back and reads without removing anything, so Count stays the same.
        current = current - 1
        Return CType(list.Item(current), PNMLDocument)
    End Function 'Pop


    Public Function Unpop() As PNMLDocument Implements IPNMLDocumentUpStack.Unpop
        If IsEmpty() OrElse current >= list.Count Then Return Nothing
        current = current + 1
        Return CType(list.Item(current - 1), PNMLDocument)
    End Function 'Unpop
    ' Removing an entry below the cursor moves the cursor down.
    Public Overrides Sub Remove(ByVal value As PNMLDocument)
        Dim i As Integer = list.IndexOf(value)
        If i >= 0 AndAlso i < current Then current -= 1
        MyBase.Remove(value)
    End Sub

End Class 'PNMLDocumentUpStack
End Namespace
