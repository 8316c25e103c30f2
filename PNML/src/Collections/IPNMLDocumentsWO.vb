' Write-side contract for document collections: add or remove single documents or whole
' enumerables, or clear everything.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Interface IPNMLDocumentsWO

    Sub Add(ByVal value As PNMLDocument)

    Sub Remove(ByVal value As PNMLDocument)

    Sub AddRange(ByVal items As IPNMLDocumentEnumerable)

    Sub RemoveRange(ByVal items As IPNMLDocumentEnumerable)

    Sub Clear()

End Interface 'IPNMLDocumentsWO
End Namespace
