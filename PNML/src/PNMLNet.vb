' Holds the contents of one Petri net level: every node in _nodes, plus separate lists for
' transitions, places, reference places, pages, transition–place arcs and page–place arcs.
' Elements join through Add, which the PNMLNetElement constructor calls, and leave through remove,
' which runs on each element's Deleting event, so the lists follow element lifetimes without
' callers touching them. Pages carry nested nets, and the All* functions and the recursive
' properties walk that page tree depth-first. CopyFrom, CloneKeepingIDs and CopyToUsing copy
' content in a fixed order, nodes before the arcs that join them, because each copy resolves its
' ends through the mapping or by Id.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing

Imports PNML.Collections

Namespace PNML
    ''' <summary>
    ''' Roles are not kept in any list of the net: Add passes them to the document's role list
    ''' instead.
    ''' </summary>
    Public MustInherit Class PNMLNet : Inherits PNMLObject

#Region "Config"
        '------------------------------------------------------------------------------------------------
        '-- CLASS VARIABLES ---------------------------------------------------------------------

#Region "Actual Net Elements"
        '          ^           Single List containing ALL elements, in order added
        ' ----------------------------------------------------------------------
        '         /| ^         Ordered Lists containing each element *type*, in order added
        '          | |         See PNMLNetElements class for the actual lists
        '          | |
        '          v
        ' ----------------------------------------------------------------------
        '         /| ^         Hashtables mapping ID to item, for eacch list (except Arc lists)
        '          | |         Also keep track of last element returned, for speed up on typical
        '          | |         searches (see PNMLNetElements class for actual hashtables)
        '          | |         By direct reference into ID list
        '          v
        ' ----------------------------------------------------------------------
        '         /| ^         Hashtables mapping SourceID to lists of arcs, and mapping TargetID
        '          | |         to lists of arcs located in PNMLNetElements.
        Private _nodes As New PNMLNodes

        ''' <summary>
        ''' Besides _nodes, which receives every PNMLNode, each element goes into at most one of
        ''' these type lists; Add and remove choose it with the same If chain, so the two must stay
        ''' in step.
        ''' </summary>
        Private _place As New PNMLPlaces
        Private _refPlace As New PNMLReferencePlaces
        Private _trans As New PNMLTransitions
        Private _page As New PNMLPages
        ''' <summary>
        ''' _arc holds transition–place arcs and _virtualArc holds page–place arcs;
        ''' ReferredThenRefs, CloneKeepingIDs and PruneArcs walk only _arc.
        ''' </summary>
        Private _arc As New PNMLTransPlaceArcs
        Private _virtualArc As New PNMLPagePlaceArcs

#End Region

        ''' <summary>
        ''' Stored size of the net only; nothing here computes it from the content, and Height and
        ''' Width just read it.
        ''' </summary>
        Private _dimension As Size

#End Region


        ''' <summary>
        ''' Shadows the inherited Clone so that each concrete net returns a PNMLNet.
        ''' </summary>
        Public MustOverride Shadows Function Clone() As PNMLNet

        Public MustOverride Function IsRecursivelyIn(ByVal net As PNMLNet) As Boolean

        ''' <summary>
        ''' Deletes the net itself through the base class, then deletes every node it holds through
        ''' Clear.
        ''' </summary>
        Public Overrides Sub Delete()
            MyBase.Delete()
            Clear()
        End Sub

        ''' <summary>
        ''' Looks only at the node list, so only nodes count toward emptiness.
        ''' </summary>
        Public Overridable ReadOnly Property IsEmpty() As Boolean
            Get
                Return _nodes.IsEmpty()
            End Get
        End Property

        Public ReadOnly Property Nodes() As IPNMLNodesCountableRO
            Get
                Return _nodes
            End Get
        End Property

        ''' <summary>
        ''' Builds a new collection on every call, transition–place arcs first and then page–place
        ''' arcs; changing the returned collection leaves the net's own lists alone.
        ''' </summary>
        Public ReadOnly Property ArcsWithVirtual() As IPNMLArcsCountableRO
            Get
                Dim res As New PNMLArcs
                For Each a As PNMLArc In arc
                    res.Add(a)
                Next
                For Each a As PNMLArc In _virtualArc
                    res.Add(a)
                Next
                Return res
            End Get
        End Property

        ''' <summary>
        ''' Orders content for copying: every node that is not a page, then the pages, then the
        ''' transition–place arcs, so every node precedes every arc. For nodes [Page1, PlaceA,
        ''' TransB] plus arc a, the result is [PlaceA, TransB, Page1, a]. Page–place arcs are left
        ''' out.
        ''' </summary>
        Public ReadOnly Property ReferredThenRefs() As IPNMLNetElementsCountableRO
            Get
                Dim pages As New PNMLNetElements
                Dim notpages As New PNMLNetElements
                For Each n As PNMLNode In Nodes
                    If TypeOf n Is PNMLPage Then
                        pages.Add(n)
                    Else
                        notpages.Add(n)
                    End If
                Next
                notpages.AddRange(pages)
                For Each a As PNMLTransPlaceArc In arc
                    notpages.Add(a)
                Next
                Return notpages
            End Get
        End Property

        ''' <summary>
        ''' All nodes followed by the result of ArcsWithVirtual; ContentAsSelection works on this
        ''' content.
        ''' </summary>
        Public ReadOnly Property NodesThenArcsWithVirtual() As PNMLNetElementEnumerable
            Get
                Dim res As New PNMLNetElements
                For Each n As PNMLNode In Nodes
                    res.Add(n)
                Next
                For Each a As PNMLArc In ArcsWithVirtual
                    res.Add(a)
                Next
                Return res
            End Get
        End Property

        Public ReadOnly Property place() As IPNMLPlacesCountableRO
            Get
                Return _place
            End Get
        End Property

        Public ReadOnly Property refPlace() As IPNMLReferencePlacesCountableRO
            Get
                Return _refPlace
            End Get
        End Property

        Public ReadOnly Property trans() As IPNMLTransitionsCountableRO
            Get
                Return _trans
            End Get
        End Property

        Public ReadOnly Property page() As IPNMLPagesCountableRO
            Get
                Return _page
            End Get
        End Property

        Public ReadOnly Property arc() As IPNMLTransPlaceArcsCountableRO
            Get
                Return _arc
            End Get
        End Property

        Public ReadOnly Property virtualArc() As IPNMLPagePlaceArcsCountableRO
            Get
                Return _virtualArc
            End Get
        End Property

        ''' <summary>
        ''' Called from the PNMLNetElement constructor after the container is set but before the
        ''' element's Id is assigned. Subscribing remove to Deleting is what keeps these lists
        ''' current when the element is later deleted.
        ''' </summary>
        Friend Sub Add(ByVal elem As PNMLNetElement)
            If TypeOf elem Is PNMLNode Then
                _nodes.Add(CType(elem, PNMLNode))
            End If

            If TypeOf elem Is PNMLTransition Then
                _trans.Add(CType(elem, PNMLTransition))

            ElseIf TypeOf elem Is PNMLPlace Then
                _place.Add(CType(elem, PNMLPlace))

            ElseIf TypeOf elem Is PNMLReferencePlace Then
                _refPlace.Add(CType(elem, PNMLReferencePlace))

            ElseIf TypeOf elem Is PNMLPage Then
                _page.Add(CType(elem, PNMLPage))

            ElseIf TypeOf elem Is PNMLTransPlaceArc Then
                _arc.Add(CType(elem, PNMLTransPlaceArc))

            ElseIf TypeOf elem Is PNMLPagePlaceArc Then
                _virtualArc.Add(CType(elem, PNMLPagePlaceArc))

            ElseIf TypeOf elem Is PNMLRole Then
                Document.Roles.Add(CType(elem, PNMLRole))

            End If

            AddHandler CType(elem, IDeletable).Deleting, AddressOf remove
        End Sub

        ''' <summary>
        ''' Undoes Add for a deleted element, using the same type tests in the same order, so an
        ''' element matching more than one test is removed from the list it was added to.
        ''' </summary>
        Private Sub remove(ByVal obj As IDeletable)
            Dim elem As PNMLNetElement = CType(obj, PNMLNetElement)

            If TypeOf elem Is PNMLNode Then
                _nodes.Remove(CType(elem, PNMLNode))
            End If

            If TypeOf elem Is PNMLTransition Then
                _trans.Remove(CType(elem, PNMLTransition))

            ElseIf TypeOf elem Is PNMLPlace Then
                _place.Remove(CType(elem, PNMLPlace))

            ElseIf TypeOf elem Is PNMLReferencePlace Then
                _refPlace.Remove(CType(elem, PNMLReferencePlace))

            ElseIf TypeOf elem Is PNMLPage Then
                _page.Remove(CType(elem, PNMLPage))

            ElseIf TypeOf elem Is PNMLTransPlaceArc Then
                _arc.Remove(CType(elem, PNMLTransPlaceArc))

            ElseIf TypeOf elem Is PNMLPagePlaceArc Then
                _virtualArc.Remove(CType(elem, PNMLPagePlaceArc))

            ElseIf TypeOf elem Is PNMLRole Then
                Document.Roles.Remove(CType(elem, PNMLRole))

            End If
        End Sub

        Public Property Dimension() As System.Drawing.Size
            Get
                Return _dimension
            End Get
            Set(ByVal Value As System.Drawing.Size)
                _dimension = Value
            End Set
        End Property

        Public ReadOnly Property Height() As Integer
            Get
                Return _dimension.Height
            End Get
        End Property

        Public ReadOnly Property Width() As Integer
            Get
                Return _dimension.Width
            End Get
        End Property

        ''' <summary>
        ''' Copies elems into this net and returns the old-to-new mapping. Arc end nodes are
        ''' resolved first. An end node already in this net and not itself in elems maps to itself,
        ''' so a copied arc reconnects to the existing node; any other end node is copied. Example:
        ''' copying an arc from selected transition T to an unselected place P of this net maps P to
        ''' P and T to a copy T', and the copied arc runs between T' and P.
        ''' </summary>
        Public Function CopyFrom(ByVal elems As IPNMLNetElementsRO) As PNMLNetElementBijection
            Dim res As New PNMLNetElementBijection
            Dim endNodes As New PNMLNodes
            For Each e As PNMLNetElement In elems
                If TypeOf e Is PNMLArc Then
                    Dim arc As PNMLArc = CType(e, PNMLArc)
                    endNodes.Add(arc.sourceNode)
                    endNodes.Add(arc.targetNode)
                End If
            Next
            For Each n As PNMLNode In endNodes
                ' The empty branch limits this first pass to places and references; other end
                ' nodes wait for the next loop.
                If Not TypeOf n Is PNMLRefOrPlace Then
                ElseIf n.Container Is Me AndAlso Not elems.Contains(n) Then
                    res.SetOf(n, n) ' do NOT copy referred nodes (Nested ref if n is PNMLRef)
                Else
                    n.CopyToUsing(Me, res)  ' Must ALWAYS copy referred nodes (fails for n = Ref)
                End If
            Next
            For Each n As PNMLNode In endNodes
                ' The empty branch skips places and references, which the first pass has already
                ' mapped.
                If TypeOf n Is PNMLRefOrPlace Then
                ElseIf n.Container Is Me AndAlso Not elems.Contains(n) Then
                    res.SetOf(n, n)
                Else
                    n.CopyToUsing(Me, res)
                End If
            Next
            ' Places and references among elems are copied before the remaining elements, matching
            ' the order used for end nodes.
            For Each n As PNMLNetElement In elems
                If TypeOf n Is PNMLRefOrPlace Then
                    n.CopyToUsing(Me, res)
                End If
            Next
            For Each n As PNMLNetElement In elems
                If Not TypeOf n Is PNMLRefOrPlace Then
                    n.CopyToUsing(Me, res)
                End If
            Next

            ' Output weights are copied last, after every node and arc has its entry in res.
            For Each n As PNMLNetElement In elems
                If TypeOf n Is PNMLTransition Then
                    CType(n, PNMLTransition).CopyOutputWeightsTo(res)
                End If
            Next

            Return res
        End Function

        ''' <summary>
        ''' Rebuilds this net's content inside newNet, with every element keeping its Id, and
        ''' recurses into page nets. Each new element gets newNet as its parent in its constructor
        ''' and is not added explicitly. Roles, reference targets, arc ends and weight places are
        ''' looked up by Id in newNet's document, so whatever they name must already be found there
        ''' when the lookup runs; that is why nodes come before arcs and arcs before output weights.
        ''' </summary>
        Protected Sub CloneKeepingIDs(ByVal newNet As PNMLNet)
            Dim t As PNMLTransition
            For Each nt As PNMLTransition In trans
                t = New PNMLTransition(nt.IsXor, nt.Center, nt.Dimension, newNet, nt.Id)
                t.Name = nt.Name
                t.Description = nt.Description
                t.Form = nt.Form
                t.Weight = nt.Weight
                t.ProcessingCostFixed = nt.ProcessingCostFixed
                t.ProcessingCostPerTimeUnit = nt.ProcessingCostPerTimeUnit
                t.ProcessingTimeMean = nt.ProcessingTimeMean
                t.ProcessingTimeDeviation = nt.ProcessingTimeDeviation
                ' Roles must already be known to newNet's document under the same Id; the new
                ' transition receives those objects.
                For Each role As PNMLRole In nt.PossibleRoles
                    t.AddRole(CType(newNet.Document.NetElementByID(role.Id), PNMLRole))
                Next
            Next

            Dim p As PNMLPlace
            For Each np As PNMLPlace In place
                p = New PNMLPlace(np.IsStore, np.IsCaseSensitive, np.Center, np.Dimension, newNet, np.Id)
                p.Name = np.Name
                p.Description = np.Description
            Next

            Dim r As PNMLReferencePlace
            Dim ref As PNMLRefOrPlace
            ' The referred element is looked up by Id, so it needs to exist in the new document by
            ' now; places of this net do, because the loop above built them.
            For Each nr As PNMLReferencePlace In refPlace
                ref = CType(newNet.Document.NetElementByID(nr.Ref.Id), PNMLRefOrPlace)
                r = New PNMLReferencePlace(nr.Center, nr.Dimension, ref, newNet, nr.Id)
                r.Name = nr.Name
                r.Description = nr.Description
                ' Assigns a clone of the original's support points rather than the original list.
                r.Arc.SupportPoints = nr.Arc.SupportPoints.Clone
            Next

            Dim pg As PNMLPage
            For Each np As PNMLPage In page
                ' The nested net keeps its Id as well, since np.net.Id is passed in, and the
                ' recursive call then fills it the same way.
                pg = New PNMLPage(np.Center, np.Dimension, newNet, np.Id, np.net.Id)
                pg.Name = np.Name
                pg.Description = np.Description
                np.net.CloneKeepingIDs(pg.net)
            Next

            Dim ip As PNMLInPage
            ' InPage and comment nodes have no type list of their own, so both loops find them by
            ' scanning all nodes.
            For Each n As PNMLNetElement In Nodes
                If TypeOf n Is PNMLInPage Then
                    With CType(n, PNMLInPage)
                        ip = New PNMLInPage(.Center, .Dimension, newNet, .Id)
                        ip.Name = .Name
                        ip.Description = .Description
                    End With
                End If
            Next

            Dim cm As PNMLComment
            For Each n As PNMLNetElement In Nodes
                If TypeOf n Is PNMLComment Then
                    With CType(n, PNMLComment)
                        cm = New PNMLComment(.Center, .Dimension, newNet, .Id)
                        cm.Name = .Name
                        cm.Description = .Description
                    End With
                End If
            Next

            'here the arcs
            Dim a As PNMLTransPlaceArc
            Dim t2 As PNMLTransition
            Dim p1 As PNMLRefOrPlace
            For Each t1p1 As PNMLTransPlaceArc In arc

                ' Both ends are looked up by Id among the nodes built above; FullType is passed
                ' through unchanged.
                t2 = CType(newNet.Document.NetElementByID(t1p1.transNode.Id), PNMLTransition)
                p1 = CType(newNet.Document.NetElementByID(t1p1.placeNode.Id), PNMLRefOrPlace)
                a = New PNMLTransPlaceArc(t1p1.FullType, t2, p1, t1p1.Id)
                a.Name = t1p1.Name
                a.Description = t1p1.Description
                a.SetNrTokensConsumed(t1p1.NrTokensConsumed)
                a.SetNrTokensProduced(t1p1.NrTokensProduced)
                a.SupportPoints = t1p1.SupportPoints.Clone
            Next

            'here output weight
            For Each tr As PNMLTransition In trans
                ' Output weights are copied only for XOR transitions, one for each place in the
                ' postset.
                If tr.IsXor Then
                    Dim t3 As PNMLTransition = CType(newNet.Document.NetElementByID(tr.Id), PNMLTransition)
                    For Each rp As PNMLRefOrPlace In tr.Postset
                        t3.SetOutputWeight(CType(newNet.Document.NetElementByID(rp.Id), PNMLRefOrPlace), tr.OutputWeight(rp))
                    Next
                End If
            Next
        End Sub


        ''' <summary>
        ''' Joins the arcs between the same transition and place into one, adding their token
        ''' counts: PNML holds one arc for each token an arc moves.
        ''' </summary>
        Public Sub PruneArcs()
            ' Loops over clones because combining may delete arcs, as the Deleted checks show, and
            ' each deletion runs remove, which changes _arc during the loop.
            For Each a As PNMLTransPlaceArc In arc.Clone()
                If Not a.Deleted Then
                    For Each b As PNMLTransPlaceArc In a.placeNode.ConnectingArcs.Clone()
                        If Not b.Deleted AndAlso a.CanCombineWith(b) Then a.CombineWith(b)
                    Next
                End If
            Next
        End Sub

        Public Overridable Sub Clear()
            ' Works on a clone because each Delete raises Deleting, and its handler remove takes
            ' the node out of _nodes while the loop runs. Arcs are not deleted here directly.
            For Each o As PNMLNetElement In _nodes.Clone
                o.Delete()
            Next
        End Sub


        Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
            visitor.visitNet(Me)
        End Sub


        ''' <summary>
        ''' Copies the whole content into net in ReferredThenRefs order, recording each pair in
        ''' old2new. Page–place arcs are not copied, and when the PocketPC constant is True the
        ''' method does nothing.
        ''' </summary>
        Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As PNMLNetElementBijection)
#If PocketPC = False Then
            For Each o As PNMLNetElement In ReferredThenRefs.Clone
                o.CopyToUsing(net, old2new)
            Next
#End If

        End Sub

        ''' <summary>
        ''' Collects this net and every net nested under its pages, depth-first. For net N with
        ''' pages P1 (holding N1, whose page holds N3) and P2 (holding N2), the result is [N, N1,
        ''' N3, N2].
        ''' </summary>
        Public Function AllNets() As IPNMLNetsCountableRO
            Dim res As New PNMLNets
            addAllNets(res, Me)
            Return res
        End Function

        Private Sub addAllNets(ByVal result As PNMLNets, ByVal net As PNMLNet)
            result.Add(net)
            For Each p As PNMLPage In net.page
                addAllNets(result, p.net)
            Next
        End Sub

        ''' <summary>
        ''' The loop body returns at the first transition, so this is a non-empty test on trans;
        ''' page nets are searched only if this level has no transition.
        ''' </summary>
        Public ReadOnly Property RecursivelyContainsATransition() As Boolean
            Get
                For Each t As PNMLTransition In trans
                    Return True
                Next
                For Each p As PNMLPage In page
                    If p.net.RecursivelyContainsATransition Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True if any plain place here or in a nested page net is case-sensitive; reference places
        ''' are not checked.
        ''' </summary>
        Public ReadOnly Property IsCaseSensitive() As Boolean
            Get
                For Each p As PNMLPlace In place
                    If p.IsCaseSensitive Then Return True
                Next
                For Each p As PNMLPage In page
                    If p.net.IsCaseSensitive Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Same depth-first walk as AllNets, gathering each level's transitions in turn.
        ''' </summary>
        Public Function AllTransitions() As IPNMLTransitionsRO
            Dim res As New PNMLTransitions
            addAllTransitions(res, Me)
            Return res
        End Function

        Private Sub addAllTransitions(ByVal result As PNMLTransitions, ByVal net As PNMLNet)
            result.AddRange(net.trans)
            For Each p As PNMLPage In net.page
                addAllTransitions(result, p.net)
            Next
        End Sub

        Public Function AllPlaces() As IPNMLPlacesRO
            Dim res As New PNMLPlaces
            addAllPlaces(res, Me)
            Return res
        End Function

        Private Sub addAllPlaces(ByVal result As PNMLPlaces, ByVal net As PNMLNet)
            For Each p As PNMLPlace In net.place
                result.Add(p)
            Next
            For Each p As PNMLPage In net.page
                addAllPlaces(result, p.net)
            Next
        End Sub

        ''' <summary>
        ''' The result lists page nodes themselves as well as the nodes inside their nets.
        ''' </summary>
        Public Function AllNodes() As IPNMLNodesRO
            Dim res As New PNMLNodes
            addAllNodes(res, Me)
            Return res
        End Function

        Private Sub addAllNodes(ByVal result As PNMLNodes, ByVal net As PNMLNet)
            For Each n As PNMLNode In net.Nodes
                result.Add(n)
            Next
            For Each p As PNMLPage In net.page
                addAllNodes(result, p.net)
            Next
        End Sub

        ''' <summary>
        ''' Builds a fresh selection over all nodes and all arcs, virtual ones included, on every
        ''' call.
        ''' </summary>
        Public ReadOnly Property ContentAsSelection() As IPNMLSelection
            Get
                Dim res As IPNMLSelection = New PNMLSelection(Me)
                res.AddRange(NodesThenArcsWithVirtual)

                Return res
            End Get
        End Property

        ''' <summary>
        ''' A net stores no position: both getting and setting go through a new selection of its
        ''' whole content.
        ''' </summary>
        Public Overrides Property Center() As System.Drawing.Point
            Get
                Return ContentAsSelection.Center
            End Get
            Set(ByVal Value As System.Drawing.Point)
                ContentAsSelection.Center = Value
            End Set
        End Property

    End Class
End Namespace
