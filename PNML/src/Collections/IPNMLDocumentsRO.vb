' Read-only queries over an enumerable document collection: first element, random pick,
' membership, cloning, and emptiness and single-element tests; Any takes a uniform random
' generator to make its choice.
Imports PNML.Collections
Imports PNML
Imports PNMLUtilities
Namespace PNML.Collections
Public Interface IPNMLDocumentsRO

    Inherits IPNMLDocumentEnumerable

    ReadOnly Property One() As PNMLDocument

    Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLDocument

    Function Contains(ByVal value As PNMLDocument) As Boolean

    Function Clone() As PNMLDocuments

    Function IsSingleton() As Boolean

    Function IsEmpty() As Boolean

End Interface 'IPNMLDocumentsRO
End Namespace
