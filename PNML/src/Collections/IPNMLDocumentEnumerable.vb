' Contract for anything that can hand out a PNMLDocument enumerator.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Interface IPNMLDocumentEnumerable

    Function GetEnumerator() As IPNMLDocumentEnumerator

End Interface 'IPNMLDocumentEnumerable
End Namespace
