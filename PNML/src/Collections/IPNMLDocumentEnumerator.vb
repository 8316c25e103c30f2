' Enumerator contract: MoveNext advances and reports success, Current reads the position, Reset
' rewinds.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Interface IPNMLDocumentEnumerator

    ReadOnly Property Current() As PNMLDocument

    Function MoveNext() As Boolean

    Sub Reset()

End Interface 'IPNMLDocumentEnumerator
End Namespace
