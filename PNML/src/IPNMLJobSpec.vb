' Predicate over jobs: an implementer decides which PNMLJob instances it accepts through Matches.
Option Explicit On
Option Strict On

Namespace PNML

    Public Interface IPNMLJobSpec

        Function Matches(ByVal job As PNMLJob) As Boolean

    End Interface

End Namespace
