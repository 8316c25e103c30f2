' Common contract for actors, which expose a role and a name and can copy themselves into another
' document, plus a typed enumerator and enumerable for them.
Option Strict On
Option Explicit On

Namespace PNML

    ' All PNML actors
    Public Interface IPNMLActor

        ReadOnly Property Role() As PNML.PNMLRole
        ReadOnly Property Name() As String
        ''' <summary>
        ''' Returns the copy as an IPNMLActor tied to doc; callers should use the returned value
        ''' rather than this instance from then on.
        ''' </summary>
        Function CloneTo(ByVal doc As PNML.PNMLDocument) As PNML.IPNMLActor

    End Interface

    Public Interface IPNMLActorEnumerator
        ReadOnly Property Current() As PNML.IPNMLActor
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface

    Public Interface IPNMLActorEnumerable
        Function GetEnumerator() As PNML.IPNMLActorEnumerator
    End Interface

End Namespace
