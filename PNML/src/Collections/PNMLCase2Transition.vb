' Maps token cases to transitions in a hashtable, reachable only through the interface members Of
' and MapTo, because both are declared Private. MapTo adds or overwrites a case's transition, and
' Of returns Nothing for a case that was never mapped.
Namespace PNML.Collections
Public Class PNMLCase2Transition
    Implements IPNMLCase2Transition

    Public Sub New()
        _case2trans = New Hashtable()
    End Sub

    Private _case2trans As Hashtable

    Private ReadOnly Property Item(ByVal tokenCase As PNMLCase) As PNMLTransition Implements IPNMLCase2TransitionRO.Of
        Get
            If _case2trans.Contains(tokenCase) Then
                Return CType(_case2trans(tokenCase), PNMLTransition)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private Sub MapTo(ByVal tokenCase As PNMLCase, ByVal trans As PNMLTransition) Implements IPNMLCase2TransitionWO.MapTo
        _case2trans(tokenCase) = trans
    End Sub
End Class
End Namespace
