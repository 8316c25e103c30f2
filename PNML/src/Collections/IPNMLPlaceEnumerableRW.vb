' Declares a place enumeration whose enumerator can also delete the current place while iterating.
Namespace PNML.Collections
Public Interface IPNMLPlaceEnumerableRW
    Function GetEnumerator() As IPNMLPlaceEnumeratorRW
End Interface

Public Interface IPNMLPlaceEnumeratorRW
    Inherits IPNMLPlaceEnumerator
    ' deletes the current place
    Sub RemoveCurrent()
End Interface
End Namespace
