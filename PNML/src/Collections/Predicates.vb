Imports PNML.Observation
Namespace PNML.Collections    

    ''' <summary>
    ''' Combines two integers into one. With addition, (3, 4) gives 7; with a maximum, it gives 4.
    ''' </summary>
    Public Delegate Function IntegerOperationDelegate(ByVal x As Integer, ByVal y As Integer) As Integer

    ''' <summary>
    ''' A True result selects the element. Each delegate fixes the one element type it accepts.
    ''' </summary>
    Public Delegate Function PNMLNetPredicate(ByVal value As PNMLNet) As Boolean
    ''' <summary>
    ''' Delegates of different types are distinct .NET types even when their shapes match, so a
    ''' PNMLNodePredicate value cannot be assigned to a PNMLPagePredicate variable, though one
    ''' lambda such as Function(p) p IsNot Nothing can be written for either.
    ''' </summary>
    Public Delegate Function PNMLPagePredicate(ByVal value As PNMLPage) As Boolean
    Public Delegate Function PNMLNodePredicate(ByVal value As PNMLNode) As Boolean
    Public Delegate Function PNMLArcPredicate(ByVal value As PNMLArc) As Boolean
    Public Delegate Function PNMLPagePlaceArcPredicate(ByVal value As PNMLPagePlaceArc) As Boolean
    Public Delegate Function PNMLNetElementPredicate(ByVal value As PNMLNetElement) As Boolean
    Public Delegate Function PNMLPlacePredicate(ByVal value As PNMLPlace) As Boolean
    ''' <summary>
    ''' This is a delegate of its own, apart from the place and reference-place predicates on the
    ''' lines around it, so a filter over ref-or-place items needs this type and not either
    ''' neighbour.
    ''' </summary>
    Public Delegate Function PNMLRefOrPlacePredicate(ByVal value As PNMLRefOrPlace) As Boolean
    Public Delegate Function PNMLReferencePlacePredicate(ByVal value As PNMLReferencePlace) As Boolean
    Public Delegate Function PNMLTransitionPredicate(ByVal value As PNMLTransition) As Boolean
    Public Delegate Function PNMLTransPlaceArcPredicate(ByVal value As PNMLTransPlaceArc) As Boolean

    Public Delegate Function PNMLTaskPredicate(ByVal value As PNMLTask) As Boolean
    Public Delegate Function PNMLRolePredicate(ByVal value As PNMLRole) As Boolean

    Public Delegate Function PNMLCasePredicate(ByVal value As PNMLCase) As Boolean
    Public Delegate Function PNMLHalfFiringPredicate(ByVal value As PNMLHalfFiring) As Boolean
    Public Delegate Function PNMLPlaceMarkingPredicate(ByVal value As PNMLPlaceMarking) As Boolean
    ''' <summary>
    ''' An object predicate is bound to PNMLObject only, and it cannot be assigned to any of the
    ''' more specific predicate variables above without wrapping it in a new delegate.
    ''' </summary>
    Public Delegate Function PNMLObjectPredicate(ByVal value As PNMLObject) As Boolean


    ''' <summary>
    ''' Follows the usual comparison signs: negative when n1 sorts first, zero when they are equal,
    ''' positive when n2 sorts first.
    ''' </summary>
    Public Delegate Function PNMLNodeComparator(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
    ''' <summary>
    ''' Sorting relies on consistent signs: comparing a case with itself must give zero, and if
    ''' comparing a to b gives -1, comparing b to a must give a positive value, or sort results may
    ''' be wrong.
    ''' </summary>
    Public Delegate Function PNMLCaseComparator(ByVal n1 As PNMLCase, ByVal n2 As PNMLCase) As Integer

    ''' <summary>
    ''' Each transformer returns the same type it takes, so transformers of one type can be chained.
    ''' </summary>
    Public Delegate Function PNMLNetTransformer(ByVal value As PNMLNet) As PNMLNet
    ''' <summary>
    ''' Chaining page transformers f and then g computes g(f(page)), so whatever f returns, Nothing
    ''' included, is exactly what g receives.
    ''' </summary>
    Public Delegate Function PNMLPageTransformer(ByVal value As PNMLPage) As PNMLPage
    ''' <summary>
    ''' The result is typed only as PNMLNode, so a caller that passed in a more specific node cannot
    ''' rely on getting that same type back without a cast.
    ''' </summary>
    Public Delegate Function PNMLNodeTransformer(ByVal value As PNMLNode) As PNMLNode
    Public Delegate Function PNMLArcTransformer(ByVal value As PNMLArc) As PNMLArc
    Public Delegate Function PNMLPagePlaceArcTransformer(ByVal value As PNMLPagePlaceArc) As PNMLPagePlaceArc
    Public Delegate Function PNMLNetElementTransformer(ByVal value As PNMLNetElement) As PNMLNetElement
    Public Delegate Function PNMLPlaceTransformer(ByVal value As PNMLPlace) As PNMLPlace
    Public Delegate Function PNMLRefOrPlaceTransformer(ByVal value As PNMLRefOrPlace) As PNMLRefOrPlace
    Public Delegate Function PNMLReferencePlaceTransformer(ByVal value As PNMLReferencePlace) As PNMLReferencePlace
    Public Delegate Function PNMLTransitionTransformer(ByVal value As PNMLTransition) As PNMLTransition
    Public Delegate Function PNMLTransPlaceArcTransformer(ByVal value As PNMLTransPlaceArc) As PNMLTransPlaceArc

    Public Delegate Function PNMLTaskTransformer(ByVal value As PNMLTask) As PNMLTask
    Public Delegate Function PNMLRoleTransformer(ByVal value As PNMLRole) As PNMLRole

    ''' <summary>
    ''' Because input and output types match, Function(c) c is a valid case transformer that changes
    ''' nothing, and placing it anywhere in a chain leaves the chain's result the same.
    ''' </summary>
    Public Delegate Function PNMLCaseTransformer(ByVal value As PNMLCase) As PNMLCase
    Public Delegate Function PNMLHalfFiringTransformer(ByVal value As PNMLHalfFiring) As PNMLHalfFiring
    Public Delegate Function PNMLPlaceMarkingTransformer(ByVal value As PNMLPlaceMarking) As PNMLPlaceMarking
    Public Delegate Function PNMLObjectTransformer(ByVal value As PNMLObject) As PNMLObject

End Namespace
