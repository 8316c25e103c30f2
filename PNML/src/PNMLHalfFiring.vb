' Records one half of a transition firing, either consuming or producing tokens, together with the
' job and transition it belongs to and the tokens involved; all four values are set once by the
' constructor and exposed read-only, while deletion comes from the Deletable base.
Option Strict On
Option Explicit On
Imports PNML.Collections


Namespace PNML


Public Class PNMLHalfFiring
    Inherits Deletable
    Private _isConsumption As Boolean
    Private _job As PNMLJob
    Private _trans As PNMLTransition
    Private _tokens As IPNMLPlaceMarkingRO

    Sub New(ByVal isConsumption As Boolean, ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
        _isConsumption = isConsumption
        _job = job
        _trans = trans
        _tokens = tokens
    End Sub

    ReadOnly Property IsConsumption() As Boolean
        Get
            Return _isConsumption
        End Get
    End Property


    ReadOnly Property Job() As PNMLJob
        Get
            Return _job
        End Get
    End Property


    ReadOnly Property Transition() As PNMLTransition
        Get
            Return _trans
        End Get
    End Property


    ReadOnly Property Tokens() As IPNMLPlaceMarkingRO
        Get
            Return _tokens
        End Get
    End Property


End Class
End Namespace
