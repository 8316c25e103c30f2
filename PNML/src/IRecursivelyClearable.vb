' Contract for containers whose clear operation also clears the contents they hold.
Option Strict On
Option Explicit On

Namespace PNML

    Public Interface IRecursivelyClearable

        Sub RecursivelyClear()

    End Interface

End Namespace
