' Pairs a transition with a token case, and the case may be absent.
Namespace PNML
Public Class PNMLTask
    Inherits Deletable

    Private _trans As PNMLTransition
    Private _case As PNMLCase
    Public ReadOnly Property Transition() As PNMLTransition
        Get
            Return _trans
        End Get
    End Property
    Public ReadOnly Property TokenCase() As PNMLCase
        Get
            Return _case
        End Get
    End Property
    Public Sub New(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase)
        _trans = trans
        _case = tokenCase
    End Sub
    Public Overrides Function ToString() As String
        ' With a case, the case's sequence number follows in parentheses, so case 3 adds " (3)".
        If _case Is Nothing Then Return _trans.ToString()
        Return _trans.ToString() + " (" + CStr(_case.SeqNr) + ")"
    End Function
End Class

End Namespace
