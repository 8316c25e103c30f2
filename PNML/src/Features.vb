' Declares shared, observable on/off settings as module-level fields; each starts from the value
' passed to its BooleanObservable, and only NewPlacesAreCaseSensitive starts True.
Option Explicit On
Option Strict On

Imports PNML.Collections

Namespace PNML
    Public Module Features

        Public NetsAppearTimeless As New PNMLUtilities.BooleanObservable(False)
        Public ConsumptionIsNonFifo As New PNMLUtilities.BooleanObservable(False)
        Public NewPlacesAreCaseSensitive As New PNMLUtilities.BooleanObservable(True)
        Public NewTransitionsAreTimed As New PNMLUtilities.BooleanObservable(False)
        Public AndsCanHaveOutputWeights As New PNMLUtilities.BooleanObservable(False)
        Public XorsCanHaveTime As New PNMLUtilities.BooleanObservable(False)

    End Module


End Namespace
