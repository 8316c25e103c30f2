' Records whether the latest Add, Remove or Clear actually changed the element collection; each
' call overwrites the flag, and reading Changed consumes it.
Namespace PNML
    Public Class PNMLObservableNetElements
        Inherits PNML.Collections.PNMLNetElements
        Private _changed As Boolean = False

        Public Overrides Sub Add(ByVal value As PNMLNetElement)
            ' Checked before adding, while it is still known whether the element was already
            ' present.
            _changed = Not Contains(value)
            MyBase.Add(value)
        End Sub

        Public Overrides Sub Remove(ByVal value As PNMLNetElement)
            _changed = Contains(value)
            MyBase.Remove(value)
        End Sub

        Public Overrides Sub Clear()
            _changed = Not IsEmpty()
            MyBase.Clear()
        End Sub

        ReadOnly Property Changed() As Boolean
            Get
                ' Reading resets the flag, so later reads return False until another change.
                Changed = _changed
                _changed = False
            End Get
        End Property
    End Class
End Namespace
