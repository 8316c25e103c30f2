' Read-only query contracts for the PNML collections. Each element type gets an RO interface that
' extends its typed enumerable with element choice, membership, cloning and size tests, plus a
' CountableRO interface that adds Count. Bag interfaces instead expose an Integer per element and
' a total. Weighted-set interfaces expose a Double weight per element, a total and Any. Holders of
' these views can iterate and inspect but get no mutation members; the WO interfaces take these RO
' types as their inputs.
Namespace PNML.Collections
Public Interface IPNMLPagesRO
    Inherits IPNMLPageEnumerable
    ''' <summary>
    ''' Any takes its random source from the caller rather than holding one, while One takes no
    ''' generator, so One cannot depend on that source.
    ''' </summary>
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLPage
    ReadOnly Property One() As PNMLPage
    Function Contains(ByVal value As PNMLPage) As Boolean
    ''' <summary>
    ''' Clone returns the concrete collection class, not another RO interface.
    ''' </summary>
    Function Clone() As PNMLPages
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
''' <summary>
''' Count sits in a separate interface, so a view can be iterated and queried without promising a
''' size.
''' </summary>
Public Interface IPNMLPagesCountableRO
    Inherits IPNMLPagesRO
    Function Count() As Integer
End Interface
Public Interface IPNMLPagePlaceArcsRO
    Inherits IPNMLPagePlaceArcEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLPagePlaceArc
    ReadOnly Property One() As PNMLPagePlaceArc
    Function Contains(ByVal value As PNMLPagePlaceArc) As Boolean
    Function Clone() As PNMLPagePlaceArcs
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLRefOrPlacesRO
    Inherits IPNMLRefOrPlaceEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLRefOrPlace
    ReadOnly Property One() As PNMLRefOrPlace
    Function Contains(ByVal value As PNMLRefOrPlace) As Boolean
    Function Clone() As PNMLRefOrPlaces
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLRefOrPlacesCountableRO
    Inherits IPNMLRefOrPlacesRO
    Function Count() As Integer
End Interface
Public Interface IPNMLReferencePlacesRO
    Inherits IPNMLReferencePlaceEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLReferencePlace
    ReadOnly Property One() As PNMLReferencePlace
    Function Contains(ByVal value As PNMLReferencePlace) As Boolean
    Function Clone() As PNMLReferencePlaces
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLReferencePlacesCountableRO
    Inherits IPNMLReferencePlacesRO
    Function Count() As Integer
End Interface
Public Interface IPNMLPlacesRO
    Inherits IPNMLPlaceEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLPlace
    ReadOnly Property One() As PNMLPlace
    Function Contains(ByVal value As PNMLPlace) As Boolean
    Function Clone() As PNMLPlaces
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLPlacesCountableRO
    Inherits IPNMLPlacesRO
    Function Count() As Integer
End Interface
Public Interface IPNMLTransitionsRO
    Inherits IPNMLTransitionEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTransition
    ReadOnly Property One() As PNMLTransition
    Function Contains(ByVal value As PNMLTransition) As Boolean
    Function Clone() As PNMLTransitions
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLTransitionsCountableRO
    Inherits IPNMLTransitionsRO
    Function Count() As Integer
End Interface
Public Interface IPNMLTransPlaceArcsRO
    Inherits IPNMLTransPlaceArcEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTransPlaceArc
    ReadOnly Property One() As PNMLTransPlaceArc
    Function Contains(ByVal value As PNMLTransPlaceArc) As Boolean
    Function Clone() As PNMLTransPlaceArcs
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLTransPlaceArcsCountableRO
    Inherits IPNMLTransPlaceArcsRO
    Function Count() As Integer
End Interface
Public Interface IPNMLTasksRO
    Inherits IPNMLTaskEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTask
    ReadOnly Property One() As PNMLTask
    Function Contains(ByVal value As PNMLTask) As Boolean
    Function Clone() As PNMLTasks
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLTasksCountableRO
    Inherits IPNMLTasksRO
    Function Count() As Integer
End Interface
Public Interface IPNMLRolesRO
    Inherits IPNMLRoleEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLRole
    ReadOnly Property One() As PNMLRole
    Function Contains(ByVal value As PNMLRole) As Boolean
    Function Clone() As PNMLRoles
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLRolesCountableRO
    Inherits IPNMLRolesRO
    Function Count() As Integer
End Interface
''' <summary>
''' Unlike the other RO interfaces here, the marking-set view declares no One property, so code that
''' needs a single element must use Any or the enumerator.
''' </summary>
Public Interface IPNMLPlaceMarkingsRO
    Inherits IPNMLPlaceMarkingEnumerable
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLPlaceMarking
    Function Contains(ByVal value As PNMLPlaceMarking) As Boolean
    Function Clone() As PNMLPlaceMarkings
    Function IsSingleton() As Boolean
    Function IsEmpty() As Boolean
End Interface
Public Interface IPNMLPlaceMarkingsCountableRO
    Inherits IPNMLPlaceMarkingsRO
    Function Count() As Integer
End Interface
''' <summary>
''' A bag gives an Integer per element: Count(elem) asks about one element, while TotalCount takes
''' no element at all.
''' </summary>
Public Interface IPNMLTransitionBagRO
    Inherits IPNMLTransitionEnumerable
    Function IsEmpty() As Boolean
    ReadOnly Property TotalCount() As Integer
    Function Count(ByVal elem As PNMLTransition) As Integer
    ''' <summary>
    ''' Equals takes a bag interface, so it overloads Object.Equals rather than overriding it. It is
    ''' chosen when the argument is statically typed as the bag interface; hash-based collections
    ''' and calls with an Object argument still use Object.Equals.
    ''' </summary>
    Function Equals(ByVal bag As IPNMLTransitionBagRO) As Boolean
End Interface
Public Interface IPNMLRefOrPlaceBagRO
    Inherits IPNMLRefOrPlaceEnumerable
    Function IsEmpty() As Boolean
    ReadOnly Property TotalCount() As Integer
    Function Count(ByVal elem As PNMLRefOrPlace) As Integer
    Function Equals(ByVal bag As IPNMLRefOrPlaceBagRO) As Boolean
End Interface
Public Interface IPNMLPlaceBagRO
    Inherits IPNMLPlaceEnumerable
    Function IsEmpty() As Boolean
    ReadOnly Property TotalCount() As Integer
    Function Count(ByVal elem As PNMLPlace) As Integer
    Function Equals(ByVal bag As IPNMLPlaceBagRO) As Boolean
End Interface
''' <summary>
''' Weighted sets pair elements with Double weights and a Double TotalWeight. Unlike bags they
''' declare no Count or Equals, and Any again takes the caller's generator.
''' </summary>
Public Interface IPNMLRefOrPlaceWeightedSetRO
    Inherits IPNMLRefOrPlaceEnumerable
    Function IsEmpty() As Boolean
    Function Weight(ByVal elem As PNMLRefOrPlace) As Double
    ReadOnly Property TotalWeight() As Double
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLRefOrPlace
End Interface
Public Interface IPNMLTransitionWeightedSetRO
    Inherits IPNMLTransitionEnumerable
    Function IsEmpty() As Boolean
    Function Weight(ByVal elem As PNMLTransition) As Double
    ReadOnly Property TotalWeight() As Double
    Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTransition
End Interface
End Namespace
