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
    ''' Entries above index current are dropped before appending, so a new Add discards what Unpop
    ''' could still have reached.
    ''' </summary>
    Public Overrides Sub Add(ByVal value As PNMLDocument)
        Dim i As Integer
        For i = list.Count() - 1 To current + 1 Step -1
            RemoveAt(i)
        Next
        current = current + 1
        MyBase.Add(value)
    End Sub 'Add


    Public Function Pop() As PNMLDocument Implements IPNMLDocumentUpStack.Pop
        If IsEmpty() Then Return Nothing
        ' Steps back and reads without removing anything, so Count stays the same.
        current = current - 1
        Return CType(list.Item(current), PNMLDocument)
    End Function 'Pop


    Public Function Unpop() As PNMLDocument Implements IPNMLDocumentUpStack.Unpop
        If IsEmpty() Then Return Nothing
        current = current + 1
        Return CType(list.Item(current), PNMLDocument)
    End Function 'Unpop
End Class 'PNMLDocumentUpStack
End Namespace
