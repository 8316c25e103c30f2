' Read-only document collection contract that can also report its element count.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Interface IPNMLDocumentsCountableRO

    Inherits IPNMLDocumentsRO

    Function Count() As Integer

End Interface 'IPNMLDocumentsCountableRO
End Namespace
