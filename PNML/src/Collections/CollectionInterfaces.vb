Namespace PNML.Collections

''' <summary>
''' The full collection interfaces: each joins a read-only view with its write-only half, and the
''' Countable form adds Count. The Set, Enumerable, Sequence and Collection names are the same
''' members under the names that some implementers give them.
''' </summary>
Public Interface IPNMLPages
    Inherits IPNMLPagesRO, IPNMLPagesWO
End Interface
''' <summary>
''' Each Countable interface adds the countable read-only half on top of the full interface, so an
''' implementer must supply every write member and the countable reads together.
''' </summary>
Public Interface IPNMLPagesCountable
    Inherits IPNMLPagesCountableRO, IPNMLPages
End Interface
Public Interface IPNMLPlaceMarkings
    Inherits IPNMLPlaceMarkingsRO, IPNMLPlaceMarkingsWO
End Interface
''' <summary>
''' The Set names listed here inherit the same countable read-only and write-only halves again, so
''' they add no members; they only let an implementer bind members under those names.
''' </summary>
Public Interface IPNMLPlaceMarkingsCountable
    Inherits IPNMLPlaceMarkingsCountableRO, IPNMLPlaceMarkings, IPNMLPlaceMarkingSetRO, IPNMLPlaceMarkingSetWO
End Interface
Public Interface IPNMLPlaces
    Inherits IPNMLPlacesRO, IPNMLPlacesWO
End Interface
Public Interface IPNMLPlacesCountable
    Inherits IPNMLPlacesCountableRO, IPNMLPlaces, IPNMLPlaceSetRO, IPNMLPlaceSetWO
End Interface
Public Interface IPNMLReferencePlaces
    Inherits IPNMLReferencePlacesRO, IPNMLReferencePlacesWO
End Interface
Public Interface IPNMLReferencePlacesCountable
    Inherits IPNMLReferencePlacesCountableRO, IPNMLReferencePlaces, IPNMLReferencePlaceSetRO, IPNMLReferencePlaceSetWO
End Interface
Public Interface IPNMLRefOrPlaces
    Inherits IPNMLRefOrPlacesRO, IPNMLRefOrPlacesWO
End Interface
Public Interface IPNMLRefOrPlacesCountable
    Inherits IPNMLRefOrPlacesCountableRO, IPNMLRefOrPlaces
End Interface
Public Interface IPNMLTransitions
    Inherits IPNMLTransitionsRO, IPNMLTransitionsWO
End Interface
Public Interface IPNMLTransitionsCountable
    Inherits IPNMLTransitionsCountableRO, IPNMLTransitions
End Interface
Public Interface IPNMLTransPlaceArcs
    Inherits IPNMLTransPlaceArcsRO, IPNMLTransPlaceArcsWO
End Interface
Public Interface IPNMLTransPlaceArcsCountable
    Inherits IPNMLTransPlaceArcsCountableRO, IPNMLTransPlaceArcs
End Interface
Public Interface IPNMLTasks
    Inherits IPNMLTasksRO, IPNMLTasksWO
End Interface
Public Interface IPNMLTasksCountable
    Inherits IPNMLTasksCountableRO, IPNMLTasks, IPNMLTaskEnumerableRO, IPNMLTaskSequenceRO
End Interface
Public Interface IPNMLRoles
    Inherits IPNMLRolesRO, IPNMLRolesWO
End Interface
Public Interface IPNMLRolesCountable
    Inherits IPNMLRolesCountableRO, IPNMLRoles
End Interface
Public Interface IPNMLCases
    Inherits IPNMLCasesRO, IPNMLCasesWO
End Interface
Public Interface IPNMLCasesCountable
    Inherits IPNMLCasesCountableRO, IPNMLCases
    ''' <summary>
    ''' Along with gotEmptied on IPNMLHalfFiringsCountable, this is one of two members in the file
    ''' declared directly rather than inherited; it takes a PNMLCase.
    ''' </summary>
    Sub gotEmptied(ByVal value As PNMLCase)
End Interface
Public Interface IPNMLNetElements
    Inherits IPNMLNetElementsRO, IPNMLNetElementsWO
End Interface
Public Interface IPNMLNetElementsCountable
    Inherits IPNMLNetElementsCountableRO, IPNMLNetElements, IPNMLNetElementCollection
End Interface
Public Interface IPNMLNodes
    Inherits IPNMLNodesRO, IPNMLNodesWO
End Interface
Public Interface IPNMLNodesCountable
    Inherits IPNMLNodesCountableRO, IPNMLNodes, IPNMLNodeCollection
End Interface
Public Interface IPNMLHalfFirings
    Inherits IPNMLHalfFiringsRO, IPNMLHalfFiringsWO
End Interface
Public Interface IPNMLHalfFiringsCountable
    Inherits IPNMLHalfFiringsCountableRO, IPNMLHalfFirings
    ''' <summary>
    ''' Same shape as gotEmptied on the cases interface, here taking a PNMLHalfFiring.
    ''' </summary>
    Sub gotEmptied(ByVal value As PNMLHalfFiring)
End Interface
Public Interface IPNMLObjects
    Inherits IPNMLObjectsRO, IPNMLObjectsWO
End Interface
Public Interface IPNMLObjectsCountable
    Inherits IPNMLObjectsCountableRO, IPNMLObjects
End Interface
Public Interface IPNMLPagePlaceArcs
    Inherits IPNMLPagePlaceArcsRO, IPNMLPagePlaceArcsWO
End Interface
Public Interface IPNMLPagePlaceArcsCountable
    Inherits IPNMLPagePlaceArcsCountableRO, IPNMLPagePlaceArcs
End Interface
Public Interface IPNMLArcs
    Inherits IPNMLArcsRO, IPNMLArcsWO
End Interface
Public Interface IPNMLArcsCountable
    Inherits IPNMLArcsCountableRO, IPNMLArcs
End Interface
Public Interface IPNMLNets
    Inherits IPNMLNetsRO, IPNMLNetsWO
End Interface
''' <summary>
''' PNMLNetSequence binds its members through this interface in the same way, with Clear bound
''' through IPNMLNetCollection.
''' </summary>
Public Interface IPNMLNetsCountable
    Inherits IPNMLNetsCountableRO, IPNMLNets, IPNMLNetCollection
End Interface
Public Interface IPNMLDocuments
    Inherits IPNMLDocumentsRO, IPNMLDocumentsWO
End Interface
Public Interface IPNMLDocumentsCountable
    Inherits IPNMLDocumentsCountableRO, IPNMLDocuments
End Interface
''' <summary>
''' Each Set read-only name inherits only the countable read-only half, and each Set write-only name
''' only the write-only half, so a Set pair brings nothing that the Countable interface listing it
''' lacks.
''' </summary>
Public Interface IPNMLPlaceSetRO
    Inherits IPNMLPlacesCountableRO
End Interface
Public Interface IPNMLPlaceSetWO
    Inherits IPNMLPlacesWO
End Interface
Public Interface IPNMLReferencePlaceSetRO
    Inherits IPNMLReferencePlacesCountableRO
End Interface
Public Interface IPNMLReferencePlaceSetWO
    Inherits IPNMLReferencePlacesWO
End Interface
Public Interface IPNMLPlaceMarkingSetRO
    Inherits IPNMLPlaceMarkingsCountableRO
End Interface
Public Interface IPNMLPlaceMarkingSetWO
    Inherits IPNMLPlaceMarkingsWO
End Interface
''' <summary>
''' Both task names below inherit the countable read-only half, and IPNMLTasksCountable lists both,
''' so it offers those reads under three names.
''' </summary>
Public Interface IPNMLTaskEnumerableRO
    Inherits IPNMLTasksCountableRO
End Interface
Public Interface IPNMLTaskSequenceRO
    Inherits IPNMLTasksCountableRO
End Interface
''' <summary>
''' Unlike the Set names, these Collection names inherit only the write-only half; the element and
''' net sequences bind Clear through IPNMLNetElementCollection and IPNMLNetCollection.
''' </summary>
Public Interface IPNMLNetElementCollection
    Inherits IPNMLNetElementsWO
End Interface
Public Interface IPNMLNetCollection
    Inherits IPNMLNetsWO
End Interface
Public Interface IPNMLNodeCollection
    Inherits IPNMLNodesWO
End Interface

''' <summary>
''' Bags join counting and writing.
''' </summary>
Public Interface IPNMLTransitionBag
    Inherits IPNMLTransitionBagRO, IPNMLTransitionBagWO
End Interface
''' <summary>
''' Each bag joins its own read-only and write-only halves directly; none of them has a Countable
''' form.
''' </summary>
Public Interface IPNMLRefOrPlaceBag
    Inherits IPNMLRefOrPlaceBagRO, IPNMLRefOrPlaceBagWO
End Interface
Public Interface IPNMLPlaceBag
    Inherits IPNMLPlaceBagRO, IPNMLPlaceBagWO
End Interface
''' <summary>
''' The singular IPNMLPlaceMarking is a bag, separate from the plural IPNMLPlaceMarkings collection
''' above, which has its own halves.
''' </summary>
Public Interface IPNMLPlaceMarking
    Inherits IPNMLPlaceMarkingRO, IPNMLPlaceMarkingWO
End Interface
Public Interface IPNMLTimedTransitionMarking
    Inherits IPNMLTimedTransitionMarkingRO, IPNMLTimedTransitionMarkingWO
End Interface
Public Interface IPNMLCase2Transition
    Inherits IPNMLCase2TransitionRO, IPNMLCase2TransitionWO
End Interface

''' <summary>
''' Job bags and actor sets, under the names their implementers give the members.
''' </summary>
Public Interface IPNMLJobBagIndiscernibleReadable
    Inherits IPNMLJobBagRO
End Interface
''' <summary>
''' The Writable and IndiscernibleWritable names both inherit IPNMLJobBag, while
''' IndiscernibleReadable inherits only IPNMLJobBagRO.
''' </summary>
Public Interface IPNMLJobBagWritable
    Inherits IPNMLJobBag
End Interface
Public Interface IPNMLJobBagIndiscernibleWritable
    Inherits IPNMLJobBag
End Interface
''' <summary>
''' The countable job bag gathers its countable read-only half with all three job bag names, so the
''' same members arrive by several paths and are implemented once.
''' </summary>
Public Interface IPNMLJobBagCountable
    Inherits IPNMLJobBagROCountable, IPNMLJobBagWritable, IPNMLJobBagIndiscernibleReadable, IPNMLJobBagIndiscernibleWritable
End Interface
Public Interface IIPNMLActorsRO
    Inherits IPNMLIActorsReadOnly
End Interface
Public Interface IPNMLActorsReadable
    Inherits IPNMLIActorsReadOnly
End Interface
Public Interface IPNMLActorsWritable
    Inherits IPNMLIActors
End Interface
''' <summary>
''' Like the job bag, the countable actor interface joins its countable read-only half with every
''' actor name above.
''' </summary>
Public Interface IPNMLIActorsCountable
    Inherits IPNMLIActorsReadOnlyCountable, IIPNMLActorsRO, IPNMLActorsReadable, IPNMLActorsWritable
End Interface

End Namespace

Namespace PNML

''' <summary>
''' A token bag reads and writes tokens. The finer names split the same members by use.
''' </summary>
Public Interface IPNMLTokenCommon
    Inherits IPNMLTokenBagRO
End Interface
Public Interface IPNMLTokenIndiscernibleReadable
    Inherits IPNMLTokenBagRO
End Interface
Public Interface IPNMLTokenCasedReadable
    Inherits IPNMLTokenBagRO
End Interface
Public Interface IPNMLTokenIndiscernibleWritable
    Inherits IPNMLTokenBagWO
End Interface
Public Interface IPNMLTokenWritable
    Inherits IPNMLTokenBagWO
End Interface
Public Interface IPNMLTokenCasedWritable
    Inherits IPNMLTokenBagWO
End Interface
Public Interface IPNMLTokenEnumerableRO
    Inherits IPNMLTokenBagWO
End Interface
''' <summary>
''' The full token bag inherits both halves and every finer token name, so any implementer of it
''' also satisfies each of those names.
''' </summary>
Public Interface IPNMLTokenBag
    Inherits IPNMLTokenBagRO, IPNMLTokenBagWO, IPNMLTokenCommon, IPNMLTokenIndiscernibleReadable, IPNMLTokenCasedReadable, IPNMLTokenIndiscernibleWritable, IPNMLTokenWritable, IPNMLTokenCasedWritable, IPNMLTokenEnumerableRO
End Interface

Public Interface IPNMLSelection
    Inherits IPNMLSelectionRO, IPNMLSelectionWO
End Interface

End Namespace

Namespace PNML.Observation

''' <summary>
''' The observatory joins the observable side and the observer provider side in one type.
''' </summary>
Public Interface IPNMLObjectObservatory
    Inherits IPNMLObjectObservable, IPNMLObjectObserverProvider
End Interface

End Namespace
