' Last-in, first-out stack over the sequence: the inherited Add pushes at the end and Pop takes
' from the end.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Class PNMLDocumentStack

        Inherits PNMLDocumentSequence

        Implements IPNMLDocumentStack

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Returns Nothing when empty rather than throwing.
    ''' </summary>
    Public Function Pop() As PNMLDocument Implements IPNMLDocumentStack.Pop
        If IsEmpty() Then
            Return Nothing
        Else
            Dim i As Integer = list.Count() - 1
            Dim e As PNMLDocument = CType(list.Item(i), PNMLDocument)
            RemoveAt(i)
            Return e
        End If
    End Function 'Pop
End Class 'PNMLDocumentStack
End Namespace
