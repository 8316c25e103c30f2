' Stack contract adding Unpop, which steps forward again after Pop.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Interface IPNMLDocumentUpStack

    Inherits IPNMLDocumentStack

    Function Unpop() As PNMLDocument

End Interface 'IPNMLDocumentUpStack
End Namespace
