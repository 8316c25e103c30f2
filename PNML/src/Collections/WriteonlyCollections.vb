' Mutation-side contracts for the PNML collections, plus richer interfaces that combine the read
' and write sides. Each WO interface adds and removes single elements, clears, and takes ranges as
' the typed enumerables, so any source with the matching GetEnumerator can feed it. Bag and
' weighted-set writers set per-element counts or weights and merge in another RO bag or set. Stack
' interfaces add Pop to the full collection interfaces, and UpStack adds Unpop on top, so each
' level can stand in wherever the level below is expected. Place and timed-transition markings get
' RO/WO pairs whose CloneTo takes a target PNMLDocument.
Namespace PNML.Collections
Public Interface IPNMLPagesWO
    Sub Add(ByVal value As PNMLPage)
    Sub Remove(value As PNMLPage)
    ''' <summary>
    ''' AddRange and RemoveRange accept a bare enumerable, not another collection, so an RO view or
    ''' any other object with the matching GetEnumerator can be the source.
    ''' </summary>
    Sub AddRange(ByVal items As IPNMLPageEnumerable)
    Sub RemoveRange(ByVal items As IPNMLPageEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLPagePlaceArcsWO
    Sub Add(ByVal value As PNMLPagePlaceArc)
    Sub Remove(value As PNMLPagePlaceArc)
    Sub AddRange(ByVal items As IPNMLPagePlaceArcEnumerable)
    Sub RemoveRange(ByVal items As IPNMLPagePlaceArcEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLPlacesWO
    Sub Add(value As PNMLPlace)
    Sub Remove(value As PNMLPlace)
    Sub AddRange(ByVal items As IPNMLPlaceEnumerable)
    Sub RemoveRange(ByVal items As IPNMLPlaceEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLRefOrPlacesWO
    Sub Add(value As PNMLRefOrPlace)
    Sub Remove(value As PNMLRefOrPlace)
    Sub AddRange(ByVal items As IPNMLRefOrPlaceEnumerable)
    Sub RemoveRange(ByVal items As IPNMLRefOrPlaceEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLReferencePlacesWO
    Sub Add(value As PNMLReferencePlace)
    Sub Remove(value As PNMLReferencePlace)
    Sub AddRange(ByVal items As IPNMLReferencePlaceEnumerable)
    Sub RemoveRange(ByVal items As IPNMLReferencePlaceEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLTransitionsWO
    Sub Add(value As PNMLTransition)
    Sub Remove(value As PNMLTransition)
    Sub AddRange(ByVal items As IPNMLTransitionEnumerable)
    Sub RemoveRange(ByVal items As IPNMLTransitionEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLTransPlaceArcsWO
    Sub Add(value As PNMLTransPlaceArc)
    Sub Remove(value As PNMLTransPlaceArc)
    Sub AddRange(ByVal items As IPNMLTransPlaceArcEnumerable)
    Sub RemoveRange(ByVal items As IPNMLTransPlaceArcEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLTasksWO
    Sub Add(value As PNMLTask)
    Sub Remove(value As PNMLTask)
    Sub AddRange(ByVal items As IPNMLTaskEnumerable)
    Sub RemoveRange(ByVal items As IPNMLTaskEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLRolesWO
    Sub Add(value As PNMLRole)
    Sub Remove(value As PNMLRole)
    Sub AddRange(ByVal items As IPNMLRoleEnumerable)
    Sub RemoveRange(ByVal items As IPNMLRoleEnumerable)
    Sub Clear()
End Interface
''' <summary>
''' Marking sets declare AddRange but no RemoveRange, so removing several markings means calling
''' Remove for each one.
''' </summary>
Public Interface IPNMLPlaceMarkingsWO
    Sub Add(value As PNMLPlaceMarking)
    Sub Remove(value As PNMLPlaceMarking)
    Sub AddRange(ByVal items As IPNMLPlaceMarkingEnumerable)
    Sub Clear()
End Interface
Public Interface IPNMLTransitionBagWO
    Sub Clear()
    Shadows Sub AddBag(ByVal bag As IPNMLTransitionBagRO)
    ''' <summary>
    ''' SetCount takes one element and an Integer, and AddBag reads from an RO bag, so a bag can be
    ''' merged into a writer of the same element type.
    ''' </summary>
    Sub SetCount(ByVal elem As PNMLTransition, ByVal n As Integer)
End Interface
Public Interface IPNMLRefOrPlaceBagWO
    Sub Clear()
    Shadows Sub AddBag(ByVal bag As IPNMLRefOrPlaceBagRO)
    Sub SetCount(ByVal elem As PNMLRefOrPlace, ByVal n As Integer)
End Interface
Public Interface IPNMLPlaceBagWO
    Sub Clear()
    Shadows Sub AddBag(ByVal bag As IPNMLPlaceBagRO)
    Sub SetCount(ByVal elem As PNMLPlace, ByVal n As Integer)
End Interface
''' <summary>
''' The weighted-set writers inherit the RO view directly, so a single reference can read weights,
''' call SetWeight and merge another set through AddWeightedSet.
''' </summary>
Public Interface IPNMLRefOrPlaceWeightedSet
    Inherits IPNMLRefOrPlaceWeightedSetRO
    Inherits IPNMLRefOrPlaceEnumerable
    Sub SetWeight(ByVal elem As PNMLRefOrPlace, ByVal w As Double)
    Sub Clear()
    Shadows Sub AddWeightedSet(ByVal ws As IPNMLRefOrPlaceWeightedSetRO)
End Interface
Public Interface IPNMLTransitionWeightedSet
    Inherits IPNMLTransitionWeightedSetRO
    Inherits IPNMLTransitionEnumerable
    Sub SetWeight(ByVal elem As PNMLTransition, ByVal w As Double)
    Sub Clear()
    Shadows Sub AddWeightedSet(ByVal ws As IPNMLTransitionWeightedSetRO)
End Interface

''' <summary>
''' Pop is layered over IPNMLPages, so a stack also carries every member that interface declares.
''' </summary>
Public Interface IPNMLPageStack
    Inherits IPNMLPages
    Function Pop() As PNMLPage
End Interface
Public Interface IPNMLPlaceStack
    Inherits IPNMLPlaces
    Function Pop() As PNMLPlace
End Interface
Public Interface IPNMLReferencePlaceStack
    Inherits IPNMLReferencePlaces
    Function Pop() As PNMLReferencePlace
End Interface
Public Interface IPNMLRefOrPlaceStack
    Inherits IPNMLRefOrPlaces
    Function Pop() As PNMLRefOrPlace
End Interface
Public Interface IPNMLTransitionStack
    Inherits IPNMLTransitions
    Function Pop() As PNMLTransition
End Interface
Public Interface IPNMLTransPlaceArcStack
    Inherits IPNMLTransPlaceArcs
    Function Pop() As PNMLTransPlaceArc
End Interface
Public Interface IPNMLTaskStack
    Inherits IPNMLTasks
    Function Pop() As PNMLTask
End Interface
Public Interface IPNMLRoleStack
    Inherits IPNMLRoles
    Function Pop() As PNMLRole
End Interface

''' <summary>
''' Each UpStack inherits its Stack, so it can be passed wherever that Stack or the plain collection
''' interface is expected.
''' </summary>
Public Interface IPNMLPageUpStack
    Inherits IPNMLPageStack
    Function Unpop() As PNMLPage
End Interface
Public Interface IPNMLPlaceUpStack
    Inherits IPNMLPlaceStack
    Function Unpop() As PNMLPlace
End Interface
Public Interface IPNMLReferencePlaceUpStack
    Inherits IPNMLReferencePlaceStack
    Function Unpop() As PNMLReferencePlace
End Interface
Public Interface IPNMLRefOrPlaceUpStack
    Inherits IPNMLRefOrPlaceStack
    Function Unpop() As PNMLRefOrPlace
End Interface
Public Interface IPNMLTransitionUpStack
    Inherits IPNMLTransitionStack
    Function Unpop() As PNMLTransition
End Interface
Public Interface IPNMLTransPlaceArcUpStack
    Inherits IPNMLTransPlaceArcStack
    Function Unpop() As PNMLTransPlaceArc
End Interface
Public Interface IPNMLTaskUpStack
    Inherits IPNMLTaskStack
    Function Unpop() As PNMLTask
End Interface
Public Interface IPNMLRoleUpStack
    Inherits IPNMLRoleStack
    Function Unpop() As PNMLRole
End Interface


''' <summary>
''' Extends the place bag view, so a marking also answers Count per place and TotalCount, while Item
''' gives the token bag for a place.
''' </summary>
Public Interface IPNMLPlaceMarkingRO
    Inherits IPNMLPlaceBagRO

    ''' <summary>
    ''' Item is the Default property, so a marking is indexed as marking(place).
    ''' </summary>
    Default ReadOnly Property Item(ByVal place As PNMLPlace) As IPNMLTokenBag
    ReadOnly Property HasPlaces() As Boolean
    ReadOnly Property HasNoTokens() As Boolean
    ReadOnly Property HasTokensInMultiplePlaces() As Boolean
    Function SomeTokenFor(ByVal tokenCase As PNMLCase) As PNMLTokenContent
    ReadOnly Property SomeCasedToken() As PNMLTokenContent
    ''' <summary>
    ''' CloneTo takes a target PNMLDocument and returns the writable IPNMLPlaceMarking interface
    ''' rather than this RO view.
    ''' </summary>
    Function CloneTo(ByVal doc As PNMLDocument) As IPNMLPlaceMarking
    ReadOnly Property Merged() As PNMLTokenContent
End Interface
''' <summary>
''' The writer combines place-bag mutation with IRecursivelyClearable and adds ClearCased beside
''' them.
''' </summary>
Public Interface IPNMLPlaceMarkingWO
    Inherits IPNMLPlaceBagWO
    Inherits IRecursivelyClearable
    Sub ClearCased()
End Interface
''' <summary>
''' Timing is exposed as IPNMLTimeEnumerable sequences of Double values, overall or for one
''' transition, with one Double for the next time in each case. Jobs are queried by transition, by
''' time and transition, or by case.
''' </summary>
Public Interface IPNMLTimedTransitionMarkingRO
    ReadOnly Property ProductionTimes() As IPNMLTimeEnumerable
    Function ProductionTimesFor(ByVal trans As PNMLTransition) As IPNMLTimeEnumerable
    ReadOnly Property NextProductionTime() As Double
    Function NextProductionTimeFor(ByVal trans As PNMLTransition) As Double
    Function HasJobs(ByVal trans As PNMLTransition) As Boolean
    ReadOnly Property TransitionsWithJobs() As IPNMLTransitionEnumerable
    Function Count(ByVal trans As PNMLTransition) As Integer
    Function PendingJobsFor(ByVal time As Double, ByVal trans As PNMLTransition) As IPNMLJobEnumerable
    Function SomeNextJobFor(ByVal trans As PNMLTransition) As PNMLJob
    ''' <summary>
    ''' AnyNextJobFor takes the caller's generator like Any on the collections, while SomeNextJobFor
    ''' takes none.
    ''' </summary>
    Function AnyNextJobFor(ByVal trans As PNMLTransition, ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLJob
    Function SomeJobFor(ByVal tokenCase As PNMLCase) As PNMLJob
    ReadOnly Property HasNoJobs() As Boolean
    ReadOnly Property TransitionsToProduceNext() As IPNMLTransitionEnumerable

    Function AllocatedRoleTime(ByVal now As Double) As IMap2Double
    Function ActorIsAvailable(ByVal actor As IPNMLActor) As Boolean

    ''' <summary>
    ''' CloneTo returns the writable IPNMLTimedTransitionMarking interface, built against the
    ''' document passed in.
    ''' </summary>
    Function CloneTo(ByVal doc As PNMLDocument) As IPNMLTimedTransitionMarking
End Interface
Public Interface IPNMLTimedTransitionMarkingWO
    Inherits IRecursivelyClearable
    ''' <summary>
    ''' Add takes the transition, a Double time and the job together, matching the per-transition
    ''' time and job queries on the RO side.
    ''' </summary>
    Sub Add(ByVal trans As PNMLTransition, ByVal time As Double, ByVal job As PNMLJob)
    Function RemoveSomeMatchIfNext(ByVal trans As PNMLTransition, ByVal jobSpec As IPNMLJobSpec) As PNMLJob
    ''' <summary>
    ''' This Clear takes a transition argument, so it is an overload apart from any parameterless
    ''' Clear that IRecursivelyClearable may declare.
    ''' </summary>
    Sub Clear(ByVal trans As PNMLTransition)
End Interface
End Namespace
