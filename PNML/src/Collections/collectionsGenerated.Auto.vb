' Collection contracts for the Petri-net model, built without generics so that every element type
' gets its own strongly typed interfaces. Most element kinds follow one pattern: a read-only query
' interface over a typed enumerable, a countable extension that adds Count, a write-only interface
' for changes, and stack interfaces that build on the mutable collection. The enumerator and
' enumerable pairs at the end follow the GetEnumerator, MoveNext, Current and Reset shape, which
' lets VB's For Each loop over them without System.Collections. Mapping interfaces link net
' elements or nodes to images, optionally with inverse lookup, and objects to string ids.
' IMap2Integer describes integer-valued maps that two maps can be combined through element by
' element.
Option Strict On
Option Explicit On

Namespace PNML.Collections

    ''' <summary>
    ''' Read-only queries over a set of cases; enumeration comes from IPNMLCaseEnumerable, so
    ''' Contains and the other queries can be served by iterating.
    ''' </summary>
    Public Interface IPNMLCasesRO
        Inherits IPNMLCaseEnumerable
        ''' <summary>
        ''' Gives some element with no random source, unlike Any; callers should check IsEmpty
        ''' first, because this contract does not say what an empty collection returns.
        ''' </summary>
        ReadOnly Property One() As PNMLCase
        ''' <summary>
        ''' Takes its randomness only from the supplied generator, so passing a seeded generator
        ''' keeps the choice reproducible.
        ''' </summary>
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLCase
        Function Contains(ByVal value As PNMLCase) As Boolean
        ''' <summary>
        ''' Returns the concrete PNMLCases class rather than an interface, so every implementer must
        ''' be able to produce that class.
        ''' </summary>
        Function Clone() As PNMLCases
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    ''' <summary>
    ''' Count sits in a separate extension, so code holding only IPNMLCasesRO cannot ask for a size
    ''' and must use IsEmpty or IsSingleton.
    ''' </summary>
    Public Interface IPNMLCasesCountableRO
        Inherits IPNMLCasesRO
        Function Count() As Integer
    End Interface
    ''' <summary>
    ''' Mutation only, with no inheritance from the read-only side; a type that needs both reading
    ''' and writing has to implement both interfaces.
    ''' </summary>
    Public Interface IPNMLCasesWO
        Sub Add(ByVal value As PNMLCase)
        Sub Remove(ByVal value As PNMLCase)
        ''' <summary>
        ''' Takes any case enumerable, so a read-only view of another collection can be passed in
        ''' directly.
        ''' </summary>
        Sub AddRange(ByVal items As IPNMLCaseEnumerable)
        Sub RemoveRange(ByVal items As IPNMLCaseEnumerable)
        Sub Clear()
    End Interface
    ''' <summary>
    ''' Builds on the mutable case collection and adds Pop, which hands out one case at a time.
    ''' </summary>
    Public Interface IPNMLCaseStack
        Inherits IPNMLCases
        Function Pop() As PNMLCase
    End Interface
    ''' <summary>
    ''' Unpop is the counterpart of Pop, for stacks that must be able to return a handed-out case.
    ''' </summary>
    Public Interface IPNMLCaseUpStack
        Inherits IPNMLCaseStack
        Function Unpop() As PNMLCase
    End Interface

    ''' <summary>
    ''' Same split as for cases, applied to net elements; IPNMLNetElementsRO is also the type that
    ''' IPNMLNetElementMapping uses for its Domain and Range views.
    ''' </summary>
    Public Interface IPNMLNetElementsRO
        Inherits IPNMLNetElementEnumerable
        ReadOnly Property One() As PNMLNetElement
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLNetElement
        Function Contains(ByVal value As PNMLNetElement) As Boolean
        ''' <summary>
        ''' Clone is bound to the concrete PNMLNetElements class.
        ''' </summary>
        Function Clone() As PNMLNetElements
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    Public Interface IPNMLNetElementsCountableRO
        Inherits IPNMLNetElementsRO
        Function Count() As Integer
    End Interface
    Public Interface IPNMLNetElementsWO
        Sub Add(ByVal value As PNMLNetElement)
        Sub Remove(ByVal value As PNMLNetElement)
        Sub AddRange(ByVal items As IPNMLNetElementEnumerable)
        Sub RemoveRange(ByVal items As IPNMLNetElementEnumerable)
        Sub Clear()
    End Interface
    ''' <summary>
    ''' Pop returns the element typed as PNMLNetElement, so callers must cast it to reach node or
    ''' arc members.
    ''' </summary>
    Public Interface IPNMLNetElementStack
        Inherits IPNMLNetElements
        Function Pop() As PNMLNetElement
    End Interface
    Public Interface IPNMLNetElementUpStack
        Inherits IPNMLNetElementStack
        Function Unpop() As PNMLNetElement
    End Interface

    ''' <summary>
    ''' Job bags differ from the other kinds: the read-only side has no One, and the mutable side
    ''' has no RemoveRange.
    ''' </summary>
    Public Interface IPNMLJobBagRO
        Inherits IPNMLJobEnumerable
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLJob
        Function Contains(ByVal value As PNMLJob) As Boolean
        Function Clone() As PNMLJobBag
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    ''' <summary>
    ''' Countable extension for job bags; the naming order (ROCountable) differs from the other
    ''' kinds' CountableRO.
    ''' </summary>
    Public Interface IPNMLJobBagROCountable
        Inherits IPNMLJobBagRO
        Function Count() As Integer
    End Interface
    ''' <summary>
    ''' Unlike the cases or nodes pattern, the mutable bag inherits the read-only interface
    ''' directly, and through IRecursivelyClearable it has both Clear and RecursivelyClear.
    ''' </summary>
    Public Interface IPNMLJobBag
        Inherits IPNMLJobBagRO
        Inherits IRecursivelyClearable
        Sub Add(ByVal value As PNMLJob)
        Sub Remove(ByVal value As PNMLJob)
        Sub AddRange(ByVal items As IPNMLJobEnumerable)
        Sub Clear()
    End Interface

    ''' <summary>
    ''' Node collections, written with fully qualified type names but otherwise the same contract as
    ''' the case collections.
    ''' </summary>
    Public Interface IPNMLNodesRO
        Inherits PNML.Collections.IPNMLNodeEnumerable
        ReadOnly Property One() As PNML.PNMLNode
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNML.PNMLNode
        Function Contains(ByVal value As PNML.PNMLNode) As Boolean
        Function Clone() As PNML.Collections.PNMLNodes
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    Public Interface IPNMLNodesCountableRO
        Inherits IPNMLNodesRO
        Function Count() As Integer
    End Interface
    Public Interface IPNMLNodesWO
        Sub Add(ByVal value As PNML.PNMLNode)
        Sub Remove(ByVal value As PNML.PNMLNode)
        Sub AddRange(ByVal items As PNML.Collections.IPNMLNodeEnumerable)
        Sub RemoveRange(ByVal items As PNML.Collections.IPNMLNodeEnumerable)
        Sub Clear()
    End Interface
    ''' <summary>
    ''' Stack over nodes; Pop hands out a PNMLNode.
    ''' </summary>
    Public Interface IPNMLNodeStack
        Inherits IPNMLNodes
        Function Pop() As PNML.PNMLNode
    End Interface
    Public Interface IPNMLNodeUpStack
        Inherits IPNMLNodeStack
        Function Unpop() As PNML.PNMLNode
    End Interface

    ''' <summary>
    ''' Half-firing collections, following the same read-only, countable, write-only and stack
    ''' split.
    ''' </summary>
    Public Interface IPNMLHalfFiringsRO
        Inherits IPNMLHalfFiringEnumerable
        ReadOnly Property One() As PNMLHalfFiring
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLHalfFiring
        Function Contains(ByVal value As PNMLHalfFiring) As Boolean
        Function Clone() As PNMLHalfFirings
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    Public Interface IPNMLHalfFiringsCountableRO
        Inherits IPNMLHalfFiringsRO
        Function Count() As Integer
    End Interface
    Public Interface IPNMLHalfFiringsWO
        Sub Add(ByVal value As PNMLHalfFiring)
        Sub Remove(ByVal value As PNMLHalfFiring)
        Sub AddRange(ByVal items As IPNMLHalfFiringEnumerable)
        Sub RemoveRange(ByVal items As IPNMLHalfFiringEnumerable)
        Sub Clear()
    End Interface
    Public Interface IPNMLHalfFiringStack
        Inherits IPNMLHalfFirings
        Function Pop() As PNMLHalfFiring
    End Interface
    Public Interface IPNMLHalfFiringUpStack
        Inherits IPNMLHalfFiringStack
        Function Unpop() As PNMLHalfFiring
    End Interface

    ''' <summary>
    ''' Object collections, the widest element type; IPNMLObject2Id reuses the object enumerable for
    ''' its own enumeration.
    ''' </summary>
    Public Interface IPNMLObjectsRO
        Inherits PNML.Collections.IPNMLObjectEnumerable
        ReadOnly Property One() As PNML.PNMLObject
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNML.PNMLObject
        Function Contains(ByVal value As PNML.PNMLObject) As Boolean
        Function Clone() As PNML.Collections.PNMLObjects
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    Public Interface IPNMLObjectsCountableRO
        Inherits IPNMLObjectsRO
        Function Count() As Integer
    End Interface
    Public Interface IPNMLObjectsWO
        Sub Add(ByVal value As PNML.PNMLObject)
        Sub Remove(ByVal value As PNML.PNMLObject)
        Sub AddRange(ByVal items As PNML.Collections.IPNMLObjectEnumerable)
        Sub RemoveRange(ByVal items As PNML.Collections.IPNMLObjectEnumerable)
        Sub Clear()
    End Interface
    Public Interface IPNMLObjectStack
        Inherits IPNMLObjects
        Function Pop() As PNML.PNMLObject
    End Interface
    Public Interface IPNMLObjectUpStack
        Inherits IPNMLObjectStack
        Function Unpop() As PNML.PNMLObject
    End Interface

    ''' <summary>
    ''' Adds only Count to the read-only page-place arc view; IPNMLSelectionRO.ArcsVirtual returns
    ''' this type.
    ''' </summary>
    Public Interface IPNMLPagePlaceArcsCountableRO
        Inherits IPNMLPagePlaceArcsRO
        Function Count() As Integer
    End Interface
    ''' <summary>
    ''' Stack variants for page-place arcs, the same two-step shape as for the other kinds.
    ''' </summary>
    Public Interface IPNMLPagePlaceArcStack
        Inherits IPNMLPagePlaceArcs
        Function Pop() As PNML.PNMLPagePlaceArc
    End Interface
    Public Interface IPNMLPagePlaceArcUpStack
        Inherits IPNMLPagePlaceArcStack
        Function Unpop() As PNML.PNMLPagePlaceArc
    End Interface

    ''' <summary>
    ''' Arcs follow the same pattern.
    ''' </summary>
    Public Interface IPNMLArcsRO
        Inherits PNML.Collections.IPNMLArcEnumerable
        ''' <summary>
        ''' Arc collections; IPNMLSelectionRO.ArcsWithVirtual returns the countable variant.
        ''' </summary>
        ReadOnly Property One() As PNML.PNMLArc
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNML.PNMLArc
        Function Contains(ByVal value As PNML.PNMLArc) As Boolean
        Function Clone() As PNML.Collections.PNMLArcs
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    Public Interface IPNMLArcsCountableRO
        Inherits IPNMLArcsRO
        Function Count() As Integer
    End Interface
    Public Interface IPNMLArcsWO
        Sub Add(ByVal value As PNML.PNMLArc)
        Sub Remove(ByVal value As PNML.PNMLArc)
        Sub AddRange(ByVal items As PNML.Collections.IPNMLArcEnumerable)
        Sub RemoveRange(ByVal items As PNML.Collections.IPNMLArcEnumerable)
        Sub Clear()
    End Interface
    ''' <summary>
    ''' Pop hands out arcs typed as the PNMLArc base, so transition-place and page-place arcs come
    ''' out alike.
    ''' </summary>
    Public Interface IPNMLArcStack
        Inherits IPNMLArcs
        Function Pop() As PNML.PNMLArc
    End Interface
    Public Interface IPNMLArcUpStack
        Inherits IPNMLArcStack
        Function Unpop() As PNML.PNMLArc
    End Interface

    ''' <summary>
    ''' Nets follow the same pattern.
    ''' </summary>
    Public Interface IPNMLNetsRO
        Inherits PNML.Collections.IPNMLNetEnumerable
        ''' <summary>
        ''' Net collections, used the same way as the arc collections above.
        ''' </summary>
        ReadOnly Property One() As PNML.PNMLNet
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNML.PNMLNet
        Function Contains(ByVal value As PNML.PNMLNet) As Boolean
        Function Clone() As PNML.Collections.PNMLNets
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    Public Interface IPNMLNetsCountableRO
        Inherits IPNMLNetsRO
        Function Count() As Integer
    End Interface
    Public Interface IPNMLNetsWO
        Sub Add(ByVal value As PNML.PNMLNet)
        Sub Remove(ByVal value As PNML.PNMLNet)
        Sub AddRange(ByVal items As PNML.Collections.IPNMLNetEnumerable)
        Sub RemoveRange(ByVal items As PNML.Collections.IPNMLNetEnumerable)
        Sub Clear()
    End Interface
    Public Interface IPNMLNetStack
        Inherits IPNMLNets
        Function Pop() As PNML.PNMLNet
    End Interface
    Public Interface IPNMLNetUpStack
        Inherits IPNMLNetStack
        Function Unpop() As PNML.PNMLNet
    End Interface

    ''' <summary>
    ''' Actor collections use ReadOnly in the name instead of RO and hold IPNMLActor interface
    ''' values rather than one concrete class.
    ''' </summary>
    Public Interface IPNMLIActorsReadOnly
        Inherits IIPNMLActorEnumerable
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNML.IPNMLActor
        Function Contains(ByVal value As PNML.IPNMLActor) As Boolean
        Function Clone() As PNML.Collections.PNMLIActors
        Function IsSingleton() As Boolean ' contains exactly one element
        Function IsEmpty() As Boolean
    End Interface
    Public Interface IPNMLIActorsReadOnlyCountable
        Inherits IPNMLIActorsReadOnly
        Function Count() As Integer
    End Interface
    ''' <summary>
    ''' The mutable actor collection extends the read-only one directly and, like the job bag, has
    ''' no RemoveRange.
    ''' </summary>
    Public Interface IPNMLIActors
        Inherits IPNMLIActorsReadOnly
        Sub Add(ByVal value As PNML.IPNMLActor)
        Sub Remove(ByVal value As PNML.IPNMLActor)
        Sub AddRange(ByVal items As IIPNMLActorEnumerable)
        Sub Clear()
    End Interface

    ''' <summary>
    ''' Lookup from a case to a transition, exposed as a default property so a caller can write
    ''' map(tokenCase).
    ''' </summary>
    Public Interface IPNMLCase2TransitionRO
        Default ReadOnly Property [Of]( _
                ByVal tokenCase As PNML.PNMLCase _
            ) As PNML.PNMLTransition
    End Interface
    ''' <summary>
    ''' Write side of the case-to-transition map; MapTo records the transition for a case and is
    ''' split from the lookup side, the same way the collections are.
    ''' </summary>
    Public Interface IPNMLCase2TransitionWO
        Sub MapTo( _
                ByVal tokenCase As PNML.PNMLCase, _
                ByVal trans As PNML.PNMLTransition _
            )
    End Interface

    ''' <summary>
    ''' Partial map from net elements to images; PNMLTransPlaceArc.CopyToUsing treats a Nothing
    ''' result from Of on the bijection class as "not copied yet".
    ''' </summary>
    Public Interface IPNMLNetElementMapping
        Function [Of](ByVal original As PNML.PNMLNetElement) As PNML.PNMLNetElement
        Sub SetOf(ByVal original As PNML.PNMLNetElement, ByVal image As PNML.PNMLNetElement)
        ''' <summary>
        ''' Domain and Range are read-only views of the mapped originals and their images, so they
        ''' cannot be edited through this interface.
        ''' </summary>
        ReadOnly Property Domain() As IPNMLNetElementsRO
        ReadOnly Property Range() As IPNMLNetElementsRO
    End Interface

    ''' <summary>
    ''' Adds inverse lookup; CopyToUsing in PNMLTransPlaceArc uses Original to recognise an element
    ''' that is itself an image.
    ''' </summary>
    Public Interface IPNMLNetElementBijection
        Inherits IPNMLNetElementMapping
        Function Original(ByVal image As PNML.PNMLNetElement) As PNML.PNMLNetElement
        Sub SetOriginal(ByVal image As PNML.PNMLNetElement, ByVal original As PNML.PNMLNetElement)
    End Interface

    ''' <summary>
    ''' Same mapping contract as for net elements, narrowed to nodes.
    ''' </summary>
    Public Interface IPNMLNodeMapping
        Function [Of](ByVal original As PNML.PNMLNode) As PNML.PNMLNode
        Sub SetOf(ByVal original As PNML.PNMLNode, ByVal image As PNML.PNMLNode)
        ReadOnly Property Domain() As IPNMLNodesRO
        ReadOnly Property Range() As IPNMLNodesRO
    End Interface

    Public Interface IPNMLNodeBijection
        Inherits IPNMLNodeMapping
        Function Original(ByVal image As PNML.PNMLNode) As PNML.PNMLNode
        Sub SetOriginal(ByVal image As PNML.PNMLNode, ByVal original As PNML.PNMLNode)
    End Interface

    ''' <summary>
    ''' Two-way link between objects and string ids; it also enumerates the objects it holds.
    ''' </summary>
    Public Interface IPNMLObject2Id
        Inherits IPNMLObjectEnumerable
        Function Id(ByVal obj As PNML.PNMLObject) As String
        Sub SetId(ByVal obj As PNML.PNMLObject, ByVal id As String)
        Function Obj(ByVal id As String) As PNML.PNMLObject
        Sub SetObj(ByVal id As String, ByVal obj As PNML.PNMLObject)
    End Interface

    ''' <summary>
    ''' Maps arbitrary keys to integers; DefaultValue is what the map stands for on keys that have
    ''' no entry of their own.
    ''' </summary>
    Public Interface IMap2Integer
        Delegate Function IntegerOperationDelegate( _
                        ByVal x As Integer, ByVal y As Integer _
                    ) As Integer

        ReadOnly Property DefaultValue() As Integer
        ''' <summary>
        ''' Clone is a read-only property rather than a method, so each read yields the copy.
        ''' </summary>
        ReadOnly Property Clone() As IMap2Integer
        ''' <summary>
        ''' Combines this map with another through op, returning a new map; for example, passing an
        ''' addition delegate sums two maps.
        ''' </summary>
        Function ElementWise( _
                        ByVal op As IntegerOperationDelegate, _
                        ByVal map As IMap2Integer _
                    ) As IMap2Integer
        ''' <summary>
        ''' Keys are exposed through the non-generic IEnumerable, so callers cast each key
        ''' themselves.
        ''' </summary>
        ReadOnly Property Domain() As System.Collections.IEnumerable
        Default Property Item(ByVal orig As Object) As Integer
        Overloads Function ToString() As String
    End Interface

    ''' <summary>
    ''' Typed enumerators follow the IEnumerator protocol: call MoveNext first, and read Current
    ''' only after it has returned True.
    ''' </summary>
    Public Interface IPNMLObjectEnumerator
        ReadOnly Property Current() As PNML.PNMLObject
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    ''' <summary>
    ''' Exposing GetEnumerator is enough for For Each to loop over the implementing type.
    ''' </summary>
    Public Interface IPNMLObjectEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLObjectEnumerator
    End Interface
    Public Interface IPNMLNetElementEnumerator
        ReadOnly Property Current() As PNML.PNMLNetElement
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLNetElementEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLNetElementEnumerator
    End Interface
    Public Interface IPNMLJobEnumerator
        ReadOnly Property Current() As PNML.PNMLJob
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLJobEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLJobEnumerator
    End Interface
    Public Interface IPNMLNodeEnumerator
        ReadOnly Property Current() As PNML.PNMLNode
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLNodeEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLNodeEnumerator
    End Interface
    Public Interface IPNMLHalfFiringEnumerator
        ReadOnly Property Current() As PNML.PNMLHalfFiring
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLHalfFiringEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLHalfFiringEnumerator
    End Interface
    Public Interface IPNMLCaseEnumerator
        ReadOnly Property Current() As PNML.PNMLCase
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLCaseEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLCaseEnumerator
    End Interface
    Public Interface IPNMLArcEnumerator
        ReadOnly Property Current() As PNML.PNMLArc
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLArcEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLArcEnumerator
    End Interface
    Public Interface IPNMLNetEnumerator
        ReadOnly Property Current() As PNML.PNMLNet
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLNetEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLNetEnumerator
    End Interface
    ''' <summary>
    ''' The enumerator for actor interfaces; it has the same shape as PNML.IPNMLActorEnumerator but
    ''' is a separate type, so the two cannot stand in for each other.
    ''' </summary>
    Public Interface IIPNMLActorEnumerator
        ReadOnly Property Current() As PNML.IPNMLActor
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IIPNMLActorEnumerable
        Function GetEnumerator() As PNML.Collections.IIPNMLActorEnumerator
    End Interface
    ''' <summary>
    ''' Page and page-place arc enumerators complete the typed set used by the collections above.
    ''' </summary>
    Public Interface IPNMLPageEnumerator
        ReadOnly Property Current() As PNML.PNMLPage
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLPageEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLPageEnumerator
    End Interface
    Public Interface IPNMLPagePlaceArcEnumerator
        ReadOnly Property Current() As PNML.PNMLPagePlaceArc
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
    Public Interface IPNMLPagePlaceArcEnumerable
        Function GetEnumerator() As PNML.Collections.IPNMLPagePlaceArcEnumerator
    End Interface

End Namespace
