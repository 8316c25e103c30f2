' Base class for actual places and for reference nodes that point to them. Each node keeps three
' caches: references pointing to it directly, references reaching it through any chain of
' references, and the arcs attached to itself or to any of those references. OnAddedRef and
' OnDeleteRef update these caches when a reference is created or deleted. OnAddedArc and
' OnDeletingArc do the same for arcs. When the node is itself a reference, each of these also
' pushes the change to every node further down its RecRef chain. The token-flow properties read
' these caches. The "Deref" variants see the arcs of all references, while the plain ones see only
' the node's own arcs.
Option Explicit On
Option Strict On

Namespace PNML
Public MustInherit Class PNMLRefOrPlace
    Inherits PNMLNode

    ''' <summary>
    ''' This is the type the arcs attached to this node are expected to have. For a place it follows
    ''' IsStore; for a reference it is the virtual arc's type.
    ''' </summary>
    Public MustOverride ReadOnly Property ArcType() As String

#Region "Relation to parent net"
    ''' <summary>
    ''' This is the actual place at the end of the reference chain. A place returns itself.
    ''' </summary>
    Public MustOverride ReadOnly Property MyPlace() As PNMLPlace

    Public MustOverride Function CanChangeAdjacentArcTypeTo(ByVal arcType As String) As Boolean
#End Region


#Region "Construction"
    Public Shared ReadOnly Property DefaultSize() As System.Drawing.Size
        Get
            ' A new Size of 21 by 21 is built on each call.
            Return New System.Drawing.Size(21, 21)
        End Get
    End Property

    Public Sub New()
    End Sub

    Protected Sub New(ByVal center As System.Drawing.Point, ByVal dimension As System.Drawing.Size, ByVal parent As PNMLNet)
        MyBase.New(center, dimension, parent)
    End Sub

    Protected Sub New(ByVal center As System.Drawing.Point, ByVal dimension As System.Drawing.Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, dimension, parent, id)
    End Sub

    Public Overrides Sub Delete()
        ' remove referencing references
        If ReferringRefs IsNot Nothing Then
            ' The loop runs over a clone because each ref.Delete calls back OnDeleteRef, which
            ' removes that reference from _antiRef while the loop is still running.
            For Each ref As PNMLReferencePlace In ReferringRefs.Clone
                ref.Delete()
            Next ref
        End If

        MyBase.Delete()
    End Sub
#End Region


#Region "Referring references"
    ''' <summary>For an actual place, all the references pointing to me; for a reference, all the references pointing to its referree.</summary>
    Private _antiRef As New Collections.PNMLReferencePlaces()
    ''' <summary>The collection of all my (dereferenced) referring references, their referring references, etc.</summary>
    Private _antiRefRec As New Collections.PNMLReferencePlaces()

    ''' <summary>Update referring references collections when a new reference node is added.</summary>
    Public Sub OnAddedRef(ByVal refPlace As PNMLReferencePlace)
        ' "Me" is already Ref: assigned. "Me._antiRef and ._antiRefRec" are not yet updated.

        Dim refRec As Collections.IPNMLReferencePlacesRO = refPlace.RecReferringRefs
        ' The new reference's arcs are read once here and reused for the other nodes in the chain
        ' below.
        Dim refAll As Collections.IPNMLTransPlaceArcsRO = refPlace.ConnectingArcsInclRefs

        ' update _antiRef/_antiRefRec of me
        _antiRef.Add(refPlace)
        _antiRefRec.Add(refPlace)
        ' References that reach the new reference now reach this node too. For example, if r2
        ' points to r1 and r1 is added against place p, then p gets r1 directly and both r1 and r2
        ' in _antiRefRec.
        _antiRefRec.AddRange(refRec)

        ' update _connectingArcsInclRefs
        _connectingArcsInclRefs.AddRange(refPlace.ConnectingArcsInclRefs)

        ' update _antiRefRec/_connectingArcsInclRefs of all referred nodes in my chain
        If Not TypeOf Me Is PNMLReferencePlace Then Return
        ' RecRef lists every node between this reference and its place, so each of them gains the
        ' new reference, its referrers and its arcs. A plain place has no such chain and returns
        ' above.
        For Each antiRef As PNMLRefOrPlace In DirectCast(Me, PNMLReferencePlace).RecRef
            antiRef._antiRefRec.Add(refPlace)
            antiRef._antiRefRec.AddRange(refRec)
            ' The downstream nodes also get the arcs, so their ConnectingArcsInclRefs match this
            ' node's.
            antiRef._connectingArcsInclRefs.AddRange(refAll)
        Next antiRef
    End Sub

    ''' <summary>Update referring references collections when a reference node is deleted.</summary>
    Public Sub OnDeleteRef(ByVal refPlace As PNMLReferencePlace)
        ' "Me" is still Ref: assigned. "Me._antiRef and ._antiRefRec" are not yet updated.

        Dim refRec As Collections.IPNMLReferencePlacesRO = refPlace.RecReferringRefs
        Dim refAll As Collections.IPNMLTransPlaceArcsRO = refPlace.ConnectingArcsInclRefs

        ' update _antiRef/_antiRefRec of me
        _antiRef.Remove(refPlace)
        _antiRefRec.Remove(refPlace)
        ' Referrers are removed one by one, undoing the AddRange in OnAddedRef.
        For Each refPlace2 As PNMLReferencePlace In refRec
            _antiRefRec.Remove(refPlace2)
        Next refPlace2

        ' update _connectingArcsInclRefs
        For Each arc As PNMLTransPlaceArc In refAll
            _connectingArcsInclRefs.Remove(arc)
        Next arc

        ' update _antiRefRec of all referred nodes in my chain
        If Not TypeOf Me Is PNMLReferencePlace Then Return
        ' This mirrors OnAddedRef: every node further down the chain drops the reference, its
        ' referrers and its arcs.
        For Each antiRef As PNMLRefOrPlace In DirectCast(Me, PNMLReferencePlace).RecRef
            antiRef._antiRefRec.Remove(refPlace)
            For Each refPlace2 As PNMLReferencePlace In refRec
                antiRef._antiRefRec.Remove(refPlace2)
            Next refPlace2

            ' update _connectingArcsInclRefs
            For Each arc As PNMLTransPlaceArc In refAll
                antiRef._connectingArcsInclRefs.Remove(arc)
            Next arc
        Next antiRef
    End Sub

    ''' <summary>All the references pointing directly to me.</summary>
    Public ReadOnly Property ReferringRefs() As Collections.IPNMLReferencePlacesRO
        Get
            Return _antiRef
        End Get
    End Property

    ''' <summary>All the references pointing to me or to a sequence of references ending with me.</summary>
    Public ReadOnly Property RecReferringRefs() As Collections.IPNMLReferencePlacesRO
        Get
            Return _antiRefRec
        End Get
    End Property

    ''' <summary>Some reference node points to me. If I am a reference node, then some other reference node points to my referred node.</summary>
    Public Function IsReferredTo() As Boolean
        ' Only direct references are checked; the recursive set is not consulted.
        Return Not ReferringRefs.isEmpty
    End Function

    ''' <summary>All the subnet pages adjacent to me.</summary>
    Public ReadOnly Property AdjacentSubnets() As Collections.IPNMLPagesRO
        Get
            Dim result As New Collections.PNMLPages
            For Each ref As PNMLReferencePlace In ReferringRefs
                ' Each referring reference is expected to sit in a PNMLSubNet; DirectCast throws
                ' otherwise. The page added is that subnet's container. The collection is rebuilt
                ' on every call.
                result.Add(DirectCast(ref.Container, PNMLSubNet).Container)
            Next ref
            Return result
        End Get
    End Property
#End Region


#Region "Token flow"
    ''' <summary>All the transitions adjacent to me.</summary>
    Public ReadOnly Property AdjacentTransitions() As Collections.IPNMLTransitionsRO
        Get
            Dim result As New Collections.PNMLTransitions
            ' Only this node's own arcs are used, not those of its references. Arcs with no
            ' transition at the other end are skipped.
            For Each arc As PNMLTransPlaceArc In ConnectingArcs
                Dim transition As PNMLTransition = arc.transNode
                If transition IsNot Nothing Then
                    result.Add(transition)
                End If
            Next arc
            Return result
        End Get
    End Property

    Public Function AdjacentTransitionsFor(ByVal arcType As String) As Collections.IPNMLTransitionsRO
        Dim result As New Collections.PNMLTransitions
        For Each arc As PNMLTransPlaceArc In ConnectingArcsFor(arcType)
            Dim transition As PNMLTransition = arc.transNode
            If transition IsNot Nothing Then
                result.Add(transition)
            End If
        Next arc
        Return result
    End Function

    ' "consumed"
    Public ReadOnly Property Preset() As Collections.IPNMLTransitionsCountableRO
        Get
            Dim result As New Collections.PNMLTransitions
            ' Arcs typed "outflow" and "biflow" are added one after the other; the pre-deref
            ' properties below use the same two types.
            result.AddRange(AdjacentTransitionsFor("outflow"))
            result.AddRange(AdjacentTransitionsFor("biflow"))
            Return result
        End Get
    End Property

    ' "produced"
    Public ReadOnly Property Postset() As Collections.IPNMLTransitionsCountableRO
        Get
            Dim result As New Collections.PNMLTransitions
            result.AddRange(AdjacentTransitionsFor("inflow"))
            result.AddRange(AdjacentTransitionsFor("biflow"))
            Return result
        End Get
    End Property


    Public ReadOnly Property PreDerefSet() As Collections.IPNMLTransitionsRO
        Get
            Dim result As New Collections.PNMLTransitions
            ' Unlike Preset, this reads ConnectingArcsInclRefs, so arcs on references pointing
            ' here count as if they were on this node. It matches on FullType.
            For Each arc As PNMLTransPlaceArc In ConnectingArcsInclRefs
                Select Case arc.FullType
                    Case "outflow", "biflow" : result.Add(arc.transNode)
                End Select
            Next arc
            Return result
        End Get
    End Property

    Public ReadOnly Property PostDerefSet() As Collections.IPNMLTransitionsRO
        Get
            Dim result As New Collections.PNMLTransitions
            For Each arc As PNMLTransPlaceArc In ConnectingArcsInclRefs
                Select Case arc.FullType
                    Case "inflow", "biflow" : result.Add(arc.transNode)
                End Select
            Next arc
            Return result
        End Get
    End Property


    Public ReadOnly Property PreDerefBag() As Collections.IPNMLTransitionBagRO
        Get
            Dim result As New Collections.PNMLTransitionBag
            For Each arc As PNMLTransPlaceArc In ConnectingArcsInclRefs
                Select Case arc.FullType
                    ' Weights add up per transition. For example, two outflow arcs to t producing
                    ' 2 and 1 tokens give t a count of 3.
                    Case "outflow", "biflow" : result.SetCount(arc.transNode, result.Count(arc.transNode) + arc.NrTokensProduced)
                End Select
            Next arc
            Return result
        End Get
    End Property

    Public ReadOnly Property PostDerefBag() As Collections.IPNMLTransitionBagRO
        Get
            Dim result As New Collections.PNMLTransitionBag
            For Each arc As PNMLTransPlaceArc In ConnectingArcsInclRefs
                Select Case arc.FullType
                    ' Same as PreDerefBag, but for inflow and biflow arcs, summing
                    ' NrTokensConsumed.
                    Case "inflow", "biflow" : result.SetCount(arc.transNode, result.Count(arc.transNode) + arc.NrTokensConsumed)
                End Select
            Next arc
            Return result
        End Get
    End Property


    Public ReadOnly Property InhibitorBag() As Collections.IPNMLTransitionBagRO
        Get
            Dim result As New Collections.PNMLTransitionBag
            For Each transition As PNMLTransition In AdjacentTransitionsFor("inhibitor")
                ' Each inhibitor arc counts 1, whatever its weight.
                result.SetCount(transition, result.Count(transition) + 1)
            Next transition
            For Each ref As PNMLReferencePlace In ReferringRefs
                ' Each direct reference adds its own bag, which already holds its own referrers.
                ' For example, one inhibitor arc to t here, plus one on a reference to this node,
                ' gives t a count of 2.
                result.AddBag(ref.InhibitorBag)
            Next ref
            Return result
        End Get
    End Property

    Public ReadOnly Property ResetBag() As Collections.IPNMLTransitionBagRO
        Get
            Dim result As New Collections.PNMLTransitionBag
            For Each transition As PNMLTransition In AdjacentTransitionsFor("reset")
                result.SetCount(transition, result.Count(transition) + 1)
            Next transition
            For Each ref As PNMLReferencePlace In ReferringRefs
                ' Reset arcs are gathered the same way as inhibitor arcs, with referring
                ' references folded in recursively.
                result.AddBag(ref.ResetBag)
            Next ref
            Return result
        End Get
    End Property


    Public ReadOnly Property InputArcs() As Collections.IPNMLTransPlaceArcsCountableRO
        Get
            Dim result As New Collections.PNMLTransPlaceArcs

            ' Only arcs attached directly to this node are counted, not those of references.
            result.AddRange(ConnectingArcsFor("outflow"))
            result.AddRange(ConnectingArcsFor("biflow"))

            Return result
        End Get
    End Property

    Public Overrides ReadOnly Property InputArcsWithVirtual() As Collections.IPNMLArcsCountableRO
        Get
            Dim result As New Collections.PNMLArcs

            ' The virtual arc sets are used here, so these overrides feed PNMLProcess-style join
            ' and split checks on the node.
            result.AddRange(ConnectingArcsWithVirtualFor("outflow"))
            result.AddRange(ConnectingArcsWithVirtualFor("biflow"))

            Return result
        End Get
    End Property

    Public ReadOnly Property OutputArcs() As Collections.IPNMLTransPlaceArcsCountableRO
        Get
            Dim result As New Collections.PNMLTransPlaceArcs()

            result.AddRange(ConnectingArcsFor("inflow"))
            result.AddRange(ConnectingArcsFor("biflow"))

            Return result
        End Get
    End Property

    Public Overrides ReadOnly Property OutputArcsWithVirtual() As Collections.IPNMLArcsCountableRO
        Get
            Dim result As New Collections.PNMLArcs

            result.AddRange(ConnectingArcsWithVirtualFor("inflow"))
            result.AddRange(ConnectingArcsWithVirtualFor("biflow"))

            Return result
        End Get
    End Property


    Public Overrides Sub OnAddedArc(ByVal arc As PNMLTransPlaceArc)
        ' "Me" is already a direct adjacent of arc.

        MyBase.OnAddedArc(arc)
        ' The base class handles the arc first; then the inclusive cache takes the new arc.
        _connectingArcsInclRefs.Add(arc)

        ' update _connectingArcsInclRefs of all referred nodes in my chain
        If Not TypeOf Me Is PNMLReferencePlace Then Return
        ' A reference's new arc also belongs to every node further down its chain, the place
        ' included.
        For Each antiRef As PNMLRefOrPlace In DirectCast(Me, PNMLReferencePlace).RecRef
            antiRef._connectingArcsInclRefs.Add(arc)
        Next antiRef
    End Sub

    Public Overrides Sub OnDeletingArc(ByVal arc As PNMLTransPlaceArc)
        ' "Me" is still a direct adjacent of arc.

        _connectingArcsInclRefs.Remove(arc)
        ' The arc also leaves the inclusive arc set of every node up the chain.
        If TypeOf Me Is PNMLReferencePlace Then
            For Each antiRef As PNMLRefOrPlace In DirectCast(Me, PNMLReferencePlace).RecRef
                antiRef._connectingArcsInclRefs.Remove(arc)
            Next antiRef
        End If

        MyBase.OnDeletingArc(arc)
    End Sub


    ''' <summary>
    ''' For a place, this holds its own arcs plus the arcs of every reference whose chain reaches
    ''' it. It is changed only by the four On... methods above.
    ''' </summary>
    Private _connectingArcsInclRefs As New Collections.PNMLTransPlaceArcs
    Public ReadOnly Property ConnectingArcsInclRefs() As Collections.IPNMLTransPlaceArcsRO
        Get
            Return _connectingArcsInclRefs
        End Get
    End Property
#End Region

End Class
End Namespace
