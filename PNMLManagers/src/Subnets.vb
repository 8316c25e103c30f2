Imports System.Drawing
Imports PNML
Imports PNML.Collections

Namespace Global.PNMLModifiers

    ''' <summary>
    ''' Arcs copied onto other nodes, with their type, weights and support points.
    ''' </summary>
    Friend Module ArcCopies
        ''' <summary>
        ''' A new arc between t and p like a, joined with an arc that already lies between them.
        ''' </summary>
        Public Function CopyArc(ByVal a As PNMLArc, ByVal t As PNMLTransition, ByVal p As PNMLRefOrPlace, ByVal shift As Point) As PNMLTransPlaceArc
            ' The copy keeps a's full type, both token weights and support points; only the
            ' transition and place change, and shift moves the bends together with the nodes.
            Dim arc As New PNMLTransPlaceArc(a.FullType, t, p)
            arc.SetNrTokensConsumed(a.NrTokensConsumed)
            arc.SetNrTokensProduced(a.NrTokensProduced)
            ' Cloning before offsetting leaves a's own support points where they are.
            arc.SupportPoints = a.SupportPoints.Clone()
            arc.SupportPoints.Offset(shift.X, shift.Y)
            ' Merging here means copying several arcs onto the same transition and place pair does
            ' not leave parallel arcs.
            Return Combined(arc)
        End Function

        ''' <summary>
        ''' A new arc, joined with an arc that already lies between its transition and its place.
        ''' </summary>
        Public Function Combined(ByVal arc As PNMLTransPlaceArc) As PNMLTransPlaceArc
            ' The loop runs over a copy of the place's arcs, so combining can change that list
            ' without disturbing the enumeration. Only the first arc the new one can combine with
            ' is merged, and the new arc is returned in either case.
            For Each other As PNMLTransPlaceArc In arc.placeNode.ConnectingArcs.Clone()
                If arc.CanCombineWith(other) Then
                    arc.CombineWith(other)
                    Exit For
                End If
            Next
            Return arc
        End Function

        ''' <summary>
        ''' Gives copy the output weights that the XOR transition t gives its outputs, found through
        ''' places (original to new).
        ''' </summary>
        Public Sub CopyOutputWeights(ByVal t As PNMLTransition, ByVal copy As PNMLTransition, ByVal places As Hashtable)
            ' Only XOR transitions carry per-output weights, so AND transitions need nothing here.
            If Not t.IsXor Then Return
            For Each o As PNMLRefOrPlace In t.Postset
                ' An output place with no entry in places has no counterpart, so its weight is not
                ' carried over.
                If places.Contains(o) Then copy.SetOutputWeight(DirectCast(places(o), PNMLRefOrPlace), t.OutputWeight(o))
            Next
        End Sub
    End Module

    ''' <summary>
    ''' Replaces each selected page by one transition with the page's connections, or, to flatten,
    ''' by the page's content placed where the page is.
    ''' </summary>
    Public Class PNMLChangeToTransition
        Implements IPNMLModifier

        ''' <summary>
        ''' Chooses between collapsing each page to one transition and inlining its content.
        ''' </summary>
        Private _flatten As Boolean

        Public Sub New(ByVal flatten As Boolean)
            _flatten = flatten
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            ' A selection holding only deleted pages gives nothing to do.
            For Each p As PNMLPage In sel.Pages
                If Not p.Deleted Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            ' Pages already deleted are skipped. Every other page is replaced, dropped from the
            ' selection and then deleted, so its content has been copied out before it goes.
            For Each page As PNMLPage In sel.Pages
                If page.Deleted Then Continue For
                If _flatten Then flatten(page) Else toTransition(page)
                sel.Remove(page)
                page.Delete()
            Next
        End Sub

        Private Shared Sub toTransition(ByVal page As PNMLPage)
            ' The transition is XOR exactly when the page is, and it takes the page's position in
            ' the page's own containing net.
            Dim t As New PNMLTransition(page.IsPlaceXor, page.Center, PNMLNode.DefaultSize, page.Container)
            t.Name = page.Name
            t.Description = page.Description
            For Each va As PNMLPagePlaceArc In page.ConnectingVirtualArcs
                ' Each virtual arc of the page becomes a real arc from the new transition to the
                ' same outer place. There is no shift, because both ends already lie in the outer
                ' net.
                CopyArc(va, t, va.placeNode, Point.Empty)
            Next
        End Sub

        Private Shared Sub flatten(ByVal page As PNMLPage)
            Dim outer As PNMLNet = page.Container
            ' Page content is stored relative to the page centre, which PNMLChangeToSubnet sets up
            ' by shifting by the negated centre. Adding the centre back restores outer
            ' coordinates: a node at (-30, 10) in a page centred at (200, 100) lands at (170,
            ' 110).
            Dim shift As Point = page.Center
            Dim map As New PNMLNetElementBijection
            Dim places As New Hashtable
            For Each n As PNMLNode In page.net.Nodes
                ' Reference places are not copied. Arcs that reach them are redirected to the
                ' outer place they refer to, which rejoins the inlined content to the rest of the
                ' net.
                If TypeOf n Is PNMLReferencePlace Then
                    places(n) = DirectCast(n, PNMLReferencePlace).Ref
                Else
                    ' map records each original element and its copy, so that arcs and weights can
                    ' be translated afterwards.
                    n.CopyToUsing(outer, map)
                    Dim copy As PNMLNode = DirectCast(map.Of(n), PNMLNode)
                    copy.Offset(shift.X, shift.Y)
                    places(n) = copy
                End If
            Next
            ' Arcs are copied only after every node exists in the outer net. Both ends are looked
            ' up: the transition through map, and the place through places, which yields either a
            ' copy or a referred outer place.
            For Each a As PNMLTransPlaceArc In page.net.arc
                CopyArc(a, DirectCast(map.Of(a.transNode), PNMLTransition), DirectCast(places(a.placeNode), PNMLRefOrPlace), shift)
            Next
            ' Output weights are copied last, since they refer to places that must already be
            ' mapped.
            For Each t As PNMLTransition In page.net.trans
                CopyOutputWeights(t, DirectCast(map.Of(t), PNMLTransition), places)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Moves the selected places and transitions, with the arcs between them, into a new page. The
    ''' arcs to the rest of the net pass through reference places; a selected place joined to an
    ''' unselected transition stays outside.
    ''' </summary>
    Public Class PNMLChangeToSubnet
        Implements IPNMLModifier

        Private Shared Function moved(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As New ArrayList
            For Each t As PNMLTransition In sel.Transitions
                If Not t.Deleted Then result.Add(t)
            Next
            For Each p As PNMLPlace In sel.Places
                ' Places joined to a page by virtual arcs are not moved.
                If p.Deleted OrElse Not p.ConnectingVirtualArcs.IsEmpty Then Continue For
                Dim inside As Boolean = True
                ' A place moves only if every transition it touches is selected. A selected place
                ' with no arcs at all therefore moves too.
                For Each a As PNMLTransPlaceArc In p.ConnectingArcs
                    If Not sel.Contains(a.transNode) Then inside = False
                Next
                If inside Then result.Add(p)
            Next
            Return result
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return moved(sel).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim nodes As ArrayList = moved(sel)
            ' The page is centred on the middle of the moved nodes' bounding box. Integer division
            ' rounds down, so X = 100 and Width = 51 give a centre X of 125.
            Dim box As Rectangle = Layout.NodesBox(nodes)
            Dim centre As New Point(box.X + box.Width \ 2, box.Y + box.Height \ 2)
            Dim page As New PNMLPage(centre, PNMLNode.DefaultSize, sel.Net)
            ' Content is stored relative to the page centre. flatten undoes this by adding the
            ' centre back.
            Dim shift As New Point(-centre.X, -centre.Y)
            Dim map As New PNMLNetElementBijection
            Dim places As New Hashtable
            For Each n As PNMLNode In nodes
                n.CopyToUsing(page.net, map)
                DirectCast(map.Of(n), PNMLNode).Offset(shift.X, shift.Y)
                ' places maps each moved node to its copy. Outer places are added below as their
                ' reference places are created.
                places(n) = map.Of(n)
            Next
            For Each n As PNMLNode In nodes
                If Not TypeOf n Is PNMLTransition Then Continue For
                Dim t As PNMLTransition = DirectCast(n, PNMLTransition)
                Dim copy As PNMLTransition = DirectCast(map.Of(t), PNMLTransition)
                For Each a As PNMLTransPlaceArc In t.ConnectingArcs
                    ' The first arc to a place that stays outside connects that place to the page
                    ' and caches the reference place it gets. Later arcs to the same outer place
                    ' reuse that reference place instead of connecting again.
                    If Not places.Contains(a.placeNode) Then
                        ' The outer place gets a reference place in the page.
                        Dim pageArc As PNMLPagePlaceArc = Connecting.Connect(a.placeNode, page, a.FullType).ArcsVirtual.One
                        places(a.placeNode) = pageArc.Pin
                    End If
                    ' Arcs between two moved nodes are copied once, here, through their
                    ' transition's arcs.
                    CopyArc(a, copy, DirectCast(places(a.placeNode), PNMLRefOrPlace), shift)
                Next
                ' Runs after all of the transition's arcs are copied, so every output place
                ' already has its counterpart in places.
                CopyOutputWeights(t, copy, places)
            Next
            ' The originals are deleted only after all copying, because the loops above still read
            ' their arcs.
            For Each n As PNMLNode In nodes
                sel.Remove(n)
                n.Delete()
            Next
            sel.Add(page)
        End Sub
    End Class

    ''' <summary>
    ''' Replaces each selected XOR transition by the place-based pattern of Converting.Xor4Trans.
    ''' </summary>
    Public Class PNMLChangeToPlaceXor
        Implements IPNMLModifier

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each t As PNMLTransition In sel.Transitions
                If t.IsXor AndAlso Not t.Deleted Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each t As PNMLTransition In sel.Transitions
                If Not t.IsXor OrElse t.Deleted Then Continue For
                ' The pattern returned for t enters the selection in t's place.
                sel.Add(Converting.Xor4Trans(t))
                sel.Remove(t)
                t.Delete()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Replaces each selected XOR transition by one AND transition for each pair of an input and an
    ''' output place, with the arcs' weights; the other arcs go to every new transition. Each new
    ''' transition carries the XOR transition's name, texts, roles, processing time and costs.
    ''' </summary>
    Public Class PNMLXor2And
        Implements IPNMLModifier

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each t As PNMLTransition In sel.Transitions
                If t.IsXor AndAlso Not t.Deleted AndAlso Not t.ConnectingArcs.IsEmpty Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each t As PNMLTransition In sel.Transitions
                ' XOR transitions without arcs are left alone, matching Applies.
                If Not t.IsXor OrElse t.Deleted OrElse t.ConnectingArcs.IsEmpty Then Continue For
                unfold(t, sel)
                sel.Remove(t)
                t.Delete()
            Next
        End Sub

        Private Shared Sub unfold(ByVal t As PNMLTransition, ByVal sel As IPNMLSelection)
            ' A biflow arc both consumes and produces, so it can be in inputs and in outputs at
            ' once.
            Dim inputs As New ArrayList, outputs As New ArrayList, others As New ArrayList
            For Each a As PNMLTransPlaceArc In t.ConnectingArcs
                If a.NrTokensConsumed > 0 Then inputs.Add(a)
                If a.NrTokensProduced > 0 Then outputs.Add(a)
                ' Arcs whose type is not a directed channel go to others and are copied unchanged
                ' onto every new transition.
                If Not PNMLTransPlaceArc.IsDirectedChannelType(a.FullType) Then others.Add(a)
            Next
            ' A Nothing placeholder stands in for an empty side, so a transition with only outputs
            ' still yields one new transition per output, and the same holds for only inputs.
            If inputs.Count = 0 Then inputs.Add(Nothing)
            If outputs.Count = 0 Then outputs.Add(Nothing)
            Dim n As Integer = inputs.Count * outputs.Count
            Dim k As Integer = 0
            For Each i As PNMLTransPlaceArc In inputs
                For Each output As PNMLTransPlaceArc In outputs
                    Dim o As PNMLTransPlaceArc = output
                    If i Is Nothing AndAlso o Is Nothing Then Continue For
                    ' The new transitions are spread symmetrically around t's centre, two heights
                    ' apart. With n = 3, k = 0, 1 and 2 give offsets of -2, 0 and +2 times the
                    ' default height.
                    Dim offset As Integer = CInt((2 * k - (n - 1)) * PNMLNode.DefaultSize.Height)
                    Dim nt As New PNMLTransition(False, New Point(t.cX, t.cY + offset), t.Dimension, t.Container)
                    nt.Name = t.Name : nt.Description = t.Description : nt.Transformation = t.Transformation
                    nt.ProcessingTimeMean = t.ProcessingTimeMean
                    nt.ProcessingTimeDeviation = t.ProcessingTimeDeviation
                    nt.ProcessingCostFixed = t.ProcessingCostFixed : nt.ProcessingCostPerTimeUnit = t.ProcessingCostPerTimeUnit
                    ' Every new transition can be performed by the same roles as t.
                    For Each role As PNMLRole In t.PossibleRoles
                        nt.AddRole(role)
                    Next
                    If i IsNot Nothing Then
                        Dim arc As New PNMLTransPlaceArc("inflow", nt, i.placeNode)
                        arc.SetNrTokensConsumed(i.NrTokensConsumed)
                        ' When the output place is also the input place, one inflow arc carries
                        ' both weights. Clearing o, a working copy of the loop variable, stops a
                        ' second outflow arc from being added.
                        If o IsNot Nothing AndAlso o.placeNode Is i.placeNode Then
                            arc.SetNrTokensProduced(o.NrTokensProduced)
                            nt.Weight = t.OutputWeight(o.placeNode)
                            o = Nothing
                        End If
                    End If
                    ' The AND transition's Weight takes the XOR output weight of the place it puts
                    ' into.
                    If o IsNot Nothing Then
                        Dim arc As New PNMLTransPlaceArc("outflow", nt, o.placeNode)
                        arc.SetNrTokensProduced(o.NrTokensProduced)
                        nt.Weight = t.OutputWeight(o.placeNode)
                    End If
                    ' Arcs that are not directed channels were kept out of inputs and outputs, so
                    ' each of them is copied onto every new transition.
                    For Each a As PNMLTransPlaceArc In others
                        CopyArc(a, nt, a.placeNode, Point.Empty)
                    Next
                    sel.Add(nt)
                    ' k counts only the transitions actually created, so the skipped Nothing and
                    ' Nothing pair leaves no gap in the spacing.
                    k += 1
                Next
            Next
        End Sub
    End Class

End Namespace
