Namespace PNML
''' <summary>
''' Something that can be deleted. Any higher-level (PNMLDocument)
''' deletion must also be able to distinguish between deleted and alive.
''' Deletion is done through a method call and is propagated passively (not actively).
''' </summary>
Public MustInherit Class Deletable : Implements IDeletable
    Public Event Deleting As IDeletable.DeletingEventHandler Implements IDeletable.Deleting
    Public Sub New()
    End Sub
    Public Overridable Sub Delete() Implements IDeletable.Delete
        ' Set before the event, so handlers already see Deleted() as True.
        _deleted = True
        ' Each call raises the event again.
        RaiseEvent Deleting(me)
    End Sub
    Private _deleted As Boolean = False
    Public Function Deleted() As Boolean Implements IDeletable.Deleted
        Return _deleted
    End Function
End Class
End Namespace
