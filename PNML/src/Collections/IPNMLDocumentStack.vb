' Document collection contract adding Pop, which removes and returns one element.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Interface IPNMLDocumentStack

    Inherits IPNMLDocuments

    Function Pop() As PNMLDocument

End Interface 'IPNMLDocumentStack
End Namespace
