Imports PNML
Imports PNMLManagers

''' <summary>
''' Commands are applied by name through one shared manager or a fresh PNMLEditor, and most results
''' are checked as shape strings.
''' </summary>
Public Class EditorTests

    ''' <summary>
    ''' One manager serves every test, and each test builds its own document, so no two tests share
    ''' a net.
    ''' </summary>
    Private Shared ReadOnly editor As New PNMLRecursiveNetManager(New PNMLEditor())

    ''' <summary>
    ''' Applies a command to the whole document, as Pnml2Any does.
    ''' </summary>
    Private Shared Sub apply(ByVal name As String, ByVal doc As PNMLDocument)
        editor.Apply(name, doc.ContentAsSelection)
    End Sub

    ''' <summary>
    ''' Only the net's own places, transitions and arcs are counted, not those inside its pages;
    ''' tokens are summed over its places. For Chain the result is "P2 T1 A2 M1".
    ''' </summary>
    Private Shared Function shape(ByVal net As PNMLNet) As String
        Dim tokens As Integer = 0
        For Each p As PNMLPlace In net.place
            tokens += p.Marking.Count
        Next
        Return String.Format("P{0} T{1} A{2} M{3}", net.place.Count, net.trans.Count, net.arc.Count, tokens)
    End Function

    <Fact>
    Public Sub SelectionCommands()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim sel As IPNMLSelection = New PNMLSelection(p1)
        ' Starting from p1 alone, select all is expected to take in t and the arc as well.
        editor.Apply("select all", sel)
        Assert.True(sel.Contains(t) AndAlso sel.Contains(doc.arc.One))
        editor.Apply("clear selection", sel)
        Assert.True(sel.IsEmpty)
        sel.Add(t)
        sel.Add(p2)
        ' Deleting t and p2 also removes both arcs and empties the selection. The unknown command
        ' that follows changes nothing, which leaves p1 with its token.
        editor.Apply("delete", sel)
        Assert.True(sel.IsEmpty)
        editor.Apply("no such command", doc.ContentAsSelection)
        Assert.Equal("P1 T0 A0 M1", shape(doc))
    End Sub

    <Fact>
    Public Sub AttributeCommandsAndTheirProperties()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim sel As IPNMLSelection = doc.ContentAsSelection
        Assert.False(editor.HoldsOn("is timed", sel) OrElse New PNMLEditor().HoldsOn("is timed", sel))
        ' The hyphenated name is expected to act like "change to timed".
        apply("change-to-timed", doc)
        Assert.True(t.IsTimed)
        Assert.True(New PNMLEditor().HoldsOn("is timed", sel))
        ' Applies holds exactly when Apply would change something.
        Assert.False(editor("change to timed", sel))
        Assert.True(editor("change to untimed", sel))
        apply("change to xor", doc)
        Assert.True(t.IsXor)
        Assert.True(New PNMLEditor().HoldsOn("is xor", sel))
        apply("change to case sensitive", doc)
        Assert.True(p1.IsCaseSensitive)
        ' Switching case sensitivity on and then off keeps p1's one token both times.
        Assert.Equal(1, p1.Marking.Count)
        apply("change to case insensitive", doc)
        Assert.False(p1.IsCaseSensitive)
        Assert.Equal(1, p1.Marking.Count)
        ' One token is added per place: p1 goes from 1 to 2 and p2 from 0 to 1.
        apply("add token", doc)
        Assert.Equal(2, p1.Marking.Count)
        Assert.Equal(1, p2.Marking.Count)
        apply("remove token", doc)
        ' Each removal takes at most one token per place and none below zero: p1 goes 2 → 1 → 0
        ' and p2 goes 1 → 0, so a third removal would change nothing.
        apply("remove token", doc)
        Assert.Equal(0, p1.Marking.Count + p2.Marking.Count)
        Assert.False(editor("remove token", doc.ContentAsSelection))
        ' Making p2 a store is expected to leave its arc with the empty type "".
        editor.Apply("change to store", New PNMLSelection(p2))
        Assert.True(p2.IsStore)
        Assert.Equal("", p2.ConnectingArcs.One.FullType)
        Assert.True(New PNMLEditor().HoldsOn("is store", New PNMLSelection(p2)))
        editor.Apply("change to channel", New PNMLSelection(p2))
        Assert.False(p2.IsStore)
    End Sub

    <Fact>
    Public Sub ArcCommands()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim a As PNMLTransPlaceArc = t.ConnectingArcsFor("inflow").One
        a.SetNrTokensConsumed(2)
        ' The inflow arc consuming 2 becomes an outflow producing 2, and p1 becomes its target.
        editor.Apply("invert flow", New PNMLSelection(a))
        Assert.Equal("outflow", a.FullType)
        Assert.Equal(2, a.NrTokensProduced)
        Assert.Same(p1, a.targetNode)

        ' From the command line there is no primary element, so the gated commands do nothing.
        apply("change to biflow", doc)
        Assert.Equal("outflow", a.FullType)
        Dim primary As PNMLNetElement = a
        ' The first function returns the arc as the primary element, which the gated inhibitor
        ' command needs.
        Dim gated As New PNMLEditor(Function() primary, Function() Point.Empty, Function(x) 0, Function(x, pt) -1, Nothing, Nothing)
        gated.Apply("change to inhibitor", New PNMLSelection(a))
        Assert.Equal("inhibitor", a.FullType)
        Assert.True(gated.HoldsOn("is inhibitor", doc.ContentAsSelection))

        Dim store As New PNMLPlace(True, False, New Point(100, 120), PNMLRefOrPlace.DefaultSize, doc)
        Dim s1 As New PNMLTransPlaceArc("R", t, store)
        Dim s2 As New PNMLTransPlaceArc("", t, store)
        ' s1 starts as "R". Creator is expected to give "CR", and nonreader to drop the "R",
        ' leaving "C".
        editor.Apply("change to creator", New PNMLSelection(s1))
        Assert.Equal("CR", s1.FullType)
        editor.Apply("change to nonreader", New PNMLSelection(s1))
        Assert.Equal("C", s1.FullType)
        Dim both As IPNMLSelection = New PNMLSelection(s1)
        both.Add(s2)
        s2.SetFullType("U")
        ' Merging is expected to combine s2's "U" into s1 as "CU" and delete s2.
        editor.Apply("merge arcs", both)
        Assert.True(s2.Deleted)
        Assert.Equal("CU", s1.FullType)
    End Sub

    <Fact>
    Public Sub CommandsOnTheCallersPrimaryAndPoints()
        Dim doc As New PNMLDocument()
        Dim target As PNMLPlace = Place(doc, 200, 40)
        Dim t1 As PNMLTransition = Trans(doc, 40, 40)
        Dim t2 As PNMLTransition = Trans(doc, 40, 120)
        Dim primary As PNMLNetElement = target
        Dim pointer As New Point(120, 10)
        Dim segment As Integer = 0, supportPoint As Integer = 0
        ' The lambdas capture the locals, so each later change to primary, pointer or supportPoint
        ' is seen by the next command.
        Dim ed As New PNMLEditor(Function() primary, Function() pointer, Function(x) supportPoint, Function(x, pt) segment, Nothing, Nothing)
        Dim sel As IPNMLSelection = New PNMLSelection(t1)
        sel.Add(t2)
        sel.Add(target)
        ' With target as primary, each selected transition is joined to it, giving two arcs in
        ' target's preset, and a new arc joins the selection.
        ed.Apply("connect here", sel)
        Assert.Equal(2, target.Preset.Count)
        Assert.True(sel.Contains(doc.arc.One))
        Dim arc As PNMLTransPlaceArc = doc.arc.One
        primary = arc
        ' The tests read the first support point at index 1; with segment 0 the pointer is
        ' expected to land there.
        ed.Apply("add point", doc.ContentAsSelection)
        Assert.Equal(pointer, arc.SupportPoints(1))
        supportPoint = 1
        ' With supportPoint 1 the point just added is removed, which leaves none.
        ed.Apply("delete point", doc.ContentAsSelection)
        Assert.Equal(0, arc.SupportPoints.Count)
        ' A place joins a primary transition by an inflow arc: a new one beside the outflow arc,
        ' none where one exists.
        primary = t1
        ' The second call finds the inflow arc already there, so the indexer reports no change.
        ed.Apply("connect here", New PNMLSelection(target))
        Assert.Equal(1, t1.Preset.Count)
        Assert.False(ed("connect here", New PNMLSelection(target)))
    End Sub

    <Fact>
    Public Sub AlignAndDistribute()
        Dim doc As New PNMLDocument()
        Dim a As PNMLPlace = Place(doc, 0, 0), b As PNMLPlace = Place(doc, 100, 40), c As PNMLPlace = Place(doc, 40, 100)
        ' halign puts every centre on one y. hdistr keeps the outer x values 0 and 100 and puts c
        ' halfway, at 50.
        apply("halign", doc)
        Assert.Equal(a.cY, b.cY)
        Assert.Equal(a.cY, c.cY)
        apply("hdistr", doc)
        Assert.Equal(New Integer() {0, 50, 100}, New Integer() {a.cX, c.cX, b.cX})
        ' Nodes already evenly spaced are left unchanged.
        Assert.False(editor("hdistr", doc.ContentAsSelection))
    End Sub

    <Fact>
    Public Sub FlipRotateAndSnap()
        Dim doc As New PNMLDocument()
        Dim a As PNMLPlace = Place(doc, 10, 10)
        Dim t As PNMLTransition = Trans(doc, 110, 50)
        t.Dimension = New Size(40, 20)
        Dim bend As PNMLTransPlaceArc = Arc(a, t, True)
        bend.SupportPoints.Add(New Point(30, 50))
        ' hflip mirrors about the content centre: x becomes 2·cx − x and y stays, for node centres
        ' and support points alike.
        Dim centre As Point = doc.ContentAsSelection.Center
        apply("hflip", doc)
        Assert.Equal(New Point(2 * centre.X - 10, 10), a.Center)
        Assert.Equal(New Point(2 * centre.X - 30, 50), bend.SupportPoints(1))
        centre = doc.ContentAsSelection.Center
        Dim before As Point = t.Center
        ' rrotate turns a quarter turn about the new centre: a node 20 to the right of it ends 20
        ' below it. Width and height swap, from 40×20 to 20×40.
        apply("rrotate", doc)
        Assert.Equal(New Point(centre.X - (before.Y - centre.Y), centre.Y + (before.X - centre.X)), t.Center)
        Assert.Equal(New Size(20, 40), t.Dimension)
        ' Snapping puts node centres and support points on multiples of 32.
        apply("snap", doc)
        For Each n As PNMLNode In doc.Nodes
            Assert.Equal(0, n.cX Mod 32)
            Assert.Equal(0, n.cY Mod 32)
        Next
        Assert.Equal(0, bend.SupportPoints(1).X Mod 32)
    End Sub

    <Fact>
    Public Sub UnoverlapAndSpringStep()
        Dim doc As New PNMLDocument()
        ' Three nodes overlap near (50,50); the fourth, at (300,50), is clear of them.
        Dim nodes As PNMLNode() = {Place(doc, 50, 50), Trans(doc, 55, 52), Place(doc, 60, 45), Place(doc, 300, 50)}
        apply("unoverlap", doc)
        For Each n As PNMLNode In nodes
            For Each m As PNMLNode In nodes
                If n Is m Then Continue For
                Dim w As Integer = Math.Max(n.Width, m.Width) \ 2, h As Integer = Math.Max(n.Height, m.Height) \ 2
                ' Two nodes overlap when their centres are closer than half the larger width and
                ' also closer than half the larger height.
                Assert.False(Math.Abs(n.cX - m.cX) < w AndAlso Math.Abs(n.cY - m.cY) < h)
            Next
        Next
        ' The node that overlapped nothing is not moved.
        Assert.Equal(New Point(300, 50), nodes(3).Center)
        Dim p As PNMLPlace = Place(doc, 0, 400), t As PNMLTransition = Trans(doc, 400, 400)
        Arc(p, t, True)
        Dim sel As IPNMLSelection = New PNMLSelection(p)
        sel.Add(t)
        editor.Apply("springstep", sel)
        ' One spring step is expected to pull the joined pair closer, from 400 apart to between
        ' 128 and 400.
        Assert.True(t.cX - p.cX < 400 AndAlso t.cX - p.cX > 128)
    End Sub

    <Fact>
    Public Sub SubnetThenFlattenGivesTheNetBack()
        Dim doc As New PNMLDocument()
        ' The counts in the shape strings show that a fourth Place argument marks the place with
        ' tokens and a fourth Arc argument sets the weight.
        Dim p1 As PNMLPlace = Place(doc, 40, 40, 1)
        Dim t1 As PNMLTransition = Trans(doc, 100, 40)
        Dim p2 As PNMLPlace = Place(doc, 160, 40)
        Dim t2 As PNMLTransition = Trans(doc, 220, 40)
        Dim p3 As PNMLPlace = Place(doc, 280, 40)
        Arc(p1, t1, True)
        Arc(p2, t1, False, 2)
        Arc(p2, t2, True, 2)
        Arc(p3, t2, False)
        Dim sel As IPNMLSelection = New PNMLSelection(t1)
        sel.Add(p2)
        sel.Add(t2)
        ' Going to a subnet leaves p1 and p3 (with p1's token) at the top level. The page holds
        ' p2, both transitions and four arcs, plus two reference places with virtual arcs out to
        ' p1 and p3.
        editor.Apply("change to subnet", sel)
        Dim page As PNMLPage = doc.page.One
        Assert.Equal("P2 T0 A0 M1", shape(doc))
        Assert.Equal("P1 T2 A4 M0", shape(page.net))
        Assert.Equal(2, page.net.refPlace.Count)
        Assert.Equal(2, page.InputArcsWithVirtual.Count + page.OutputArcsWithVirtual.Count)
        ' Flattening removes the page and brings p2's place back at (160,40), still with the
        ' weight-2 inflow, between p1 and p3.
        apply("flatten", doc)
        Assert.True(doc.page.IsEmpty)
        Assert.Equal("P3 T2 A4 M1", shape(doc))
        Dim middle As PNMLPlace = Nothing
        For Each p As PNMLPlace In doc.place
            If p IsNot p1 AndAlso p IsNot p3 Then middle = p
        Next
        Assert.Equal(New Point(160, 40), middle.Center)
        Assert.Equal(2, middle.Preset.One.PostDerefBag.Count(middle))
        Assert.Same(p1, middle.Preset.One.PreDerefSet.One)
        Assert.Same(p3, middle.Postset.One.PostDerefSet.One)
    End Sub

    <Fact>
    Public Sub XorTransitionsBecomePagesOrAndTransitions()
        Dim doc As New PNMLDocument()
        Dim i1 As PNMLPlace = Place(doc, 0, 0), i2 As PNMLPlace = Place(doc, 0, 100)
        Dim o1 As PNMLPlace = Place(doc, 200, 0), o2 As PNMLPlace = Place(doc, 200, 100)
        ' The last Trans argument makes x an XOR transition; i2 feeds it with weight 2.
        Dim x As PNMLTransition = Trans(doc, 100, 50, True)
        Arc(i1, x, True) : Arc(i2, x, True, 2) : Arc(o1, x, False) : Arc(o2, x, False)
        ' The clone is taken before the role and the fixed cost are set, so the copy has neither.
        Dim copy As PNMLDocument = DirectCast(doc.Clone(), PNMLDocument)
        Dim clerk As New PNMLRole("clerk", doc, "")
        x.AddRole(clerk)
        x.ProcessingCostFixed = 4
        ' Unfolding is expected to make one AND transition for each input–output pair: 2 × 2 = 4
        ' transitions with one input and one output each, 8 arcs in all. Each keeps the role and
        ' the cost, and two of them take 2 tokens from i2.
        apply("unfold xor", doc)
        Assert.Equal("P4 T4 A8 M0", shape(doc))
        For Each t As PNMLTransition In doc.trans
            Assert.False(t.IsXor)
            Assert.True(t.PossibleRoles.Contains(clerk))
            Assert.Equal(4.0, t.ProcessingCostFixed)
            Assert.Equal(1, t.Preset.Count)
            Assert.Equal(1, t.Postset.Count)
        Next
        Assert.Equal(2, i2.Postset.Count)
        Assert.Equal(2, i2.Postset.One.PreDerefBag.Count(i2))
        ' On the clone, place xor is expected to replace x by a page holding one place and four
        ' transitions with eight arcs, leaving no transition at the top level.
        apply("change to place xor", copy)
        Assert.True(copy.trans.IsEmpty)
        Assert.Equal(1, copy.page.Count)
        Assert.Equal("P1 T4 A8 M0", shape(copy.page.One.net))
    End Sub

    ''' <summary>
    ''' An XOR transition takes from one input place and puts into one output place: the rules
    ''' keep that, or leave the net alone.
    ''' </summary>
    <Fact>
    Public Sub RulesKeepWhatXorTransitionsDo()
        ' XOR t1 puts into p1 or pq; AND t2 takes from p1 and puts into p2 and p3.
        Dim doc As New PNMLDocument()
        Dim p0 As PNMLPlace = Place(doc, 0, 0, 1), p1 As PNMLPlace = Place(doc, 100, 0), pq As PNMLPlace = Place(doc, 100, 80)
        Dim t1 As PNMLTransition = Trans(doc, 50, 0, True), t2 As PNMLTransition = Trans(doc, 150, 0)
        ' p1 is fed only by t1's XOR choice, so fusing t1 with t2, or reducing, would turn that
        ' choice into firing both branches.
        Arc(p0, t1, True) : Arc(p1, t1, False) : Arc(pq, t1, False)
        Arc(p1, t2, True) : Arc(Place(doc, 200, 0), t2, False) : Arc(Place(doc, 200, 80), t2, False)
        Assert.False(editor("fusion of series transitions", doc.ContentAsSelection))
        Assert.False(editor("well formed free choice reduction", doc.ContentAsSelection))
        ' An XOR transition that moves a token between two places is no identity.
        doc = New PNMLDocument()
        Dim x As PNMLTransition = Trans(doc, 50, 0, True)
        For Each p As PNMLPlace In {Place(doc, 0, 0, 1), Place(doc, 100, 0)}
            ' Each place has both an arc in and an arc out, so x moves a token from one place to
            ' the other.
            Arc(p, x, True) : Arc(p, x, False)
        Next
        Assert.False(editor("identity transitions", doc.ContentAsSelection))
        ' Expanding an XOR transition leaves the choice of output to an XOR transition.
        doc = New PNMLDocument()
        x = Trans(doc, 50, 0, True)
        Arc(Place(doc, 0, 0, 1), x, True) : Arc(Place(doc, 100, 0), x, False) : Arc(Place(doc, 100, 80), x, False)
        ' Expansion adds a place after x and then a chooser, which keeps the choice between the
        ' two outputs.
        editor.Apply("transition expansion", New PNMLSelection(x))
        Dim chooser As PNMLTransition = x.Postset.One.Postset.One
        Assert.True(chooser.IsXor)
        Assert.Equal(2, chooser.Postset.Count)
    End Sub

    ''' <summary>
    ''' The net the rule's inverse makes, on one node, reduces back to the starting net when the
    ''' reduction runs on that node and the new ones.
    ''' </summary>
    <Theory>
    <InlineData("transition loop addition", "elimination of self-loop transitions", False)>
    <InlineData("place loop addition", "elimination of self-loop places", True)>
    <InlineData("place expansion", "fusion of series places", False)>
    <InlineData("transition expansion", "fusion of series transitions", True)>
    <InlineData("duplicate node", "fusion of parallel transitions", True)>
    Public Sub SynthesisThenReduction(ByVal synthesis As String, ByVal reduction As String, ByVal onTransition As Boolean)
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim original As String = shape(doc)
        ' Chain is reassigned nothing here; the rule works on t when onTransition is True,
        ' otherwise on p2.
        Dim node As PNMLNode = If(onTransition, CType(t, PNMLNode), p2)
        ' Nodes present before the synthesis are recorded, so the ones it adds can be found
        ' afterwards.
        Dim before As New List(Of PNMLNode)
        For Each n As PNMLNode In doc.Nodes
            before.Add(n)
        Next
        editor.Apply(synthesis, New PNMLSelection(node))
        Assert.NotEqual(original, shape(doc))
        ' The reduction is given the starting node together with every node the synthesis added.
        Dim grown As IPNMLSelection = New PNMLSelection(node)
        For Each n As PNMLNode In doc.Nodes
            If Not before.Contains(n) Then grown.Add(n)
        Next
        editor.Apply(reduction, grown)
        Assert.Equal(original, shape(doc))
    End Sub

    <Fact>
    Public Sub MurataRulesHoldOnlyWhereTheirConditionsDo()
        ' Series places p1 -> t -> p2 fuse into one place with p1's token; a place with a second
        ' output does not.
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        ' p1 → t → p2 fuses into one place that keeps p1's token.
        apply("fusion of series places", doc)
        Assert.Equal("P1 T0 A0 M1", shape(doc))
        ' Chain fills p1, t and p2 ByRef with the nodes of the new document.
        doc = Chain(p1, t, p2)
        ' p1 gets a second output, so it is no longer a series place.
        Arc(p1, Trans(doc, 40, 100), True)
        Assert.False(editor("fusion of series places", doc.ContentAsSelection))
        ' A marked place between two transitions is no series place for transitions.
        doc = Chain(p1, t, p2)
        Dim t0 As PNMLTransition = Trans(doc, 0, 40)
        ' t0 feeds the marked p1, so fusing t0 with t is refused; once p1 is empty, the two fuse
        ' to give "P1 T1 A1 M0".
        Arc(p1, t0, False)
        Assert.False(editor("fusion of series transitions", doc.ContentAsSelection))
        p1.Marking.Clear()
        apply("fusion of series transitions", doc)
        Assert.Equal("P1 T1 A1 M0", shape(doc))
        ' Parallel transitions: one of the two goes; parallel places: the one with more tokens goes.
        doc = Chain(p1, t, p2)
        Dim t2 As PNMLTransition = Trans(doc, 100, 80)
        ' t2 repeats t's arcs, so the transitions are parallel while the places are not.
        Arc(p1, t2, True) : Arc(p2, t2, False)
        Assert.False(editor("fusion of parallel places", doc.ContentAsSelection))
        apply("fusion of parallel transitions", doc)
        Assert.Equal("P2 T1 A2 M1", shape(doc))
        doc = New PNMLDocument()
        Dim ta As PNMLTransition = Trans(doc, 0, 0), tb As PNMLTransition = Trans(doc, 200, 0)
        ' few has 0 tokens and many has 2, so many is the one deleted.
        Dim few As PNMLPlace = Place(doc, 100, 0), many As PNMLPlace = Place(doc, 100, 80, 2)
        Arc(few, ta, False) : Arc(few, tb, True) : Arc(many, ta, False) : Arc(many, tb, True)
        apply("fusion of parallel places", doc)
        Assert.True(many.Deleted)
        Assert.Equal("P1 T2 A2 M0", shape(doc))
        ' Weights other than 1 and inhibitor arcs keep a net out of the rules.
        doc = Chain(p1, t, p2)
        ' A produced weight of 2 on a single arc is enough to block every Murata rule.
        t.ConnectingArcsFor("outflow").One.SetNrTokensProduced(2)
        Assert.False(editor("murata rules", doc.ContentAsSelection))
    End Sub

    <Fact>
    Public Sub BerthelotRules()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim same As PNMLTransition = Trans(doc, 100, 100)
        ' same repeats t's arcs. identity takes 2 tokens from p1 and puts 2 back, which leaves the
        ' marking unchanged.
        Arc(p1, same, True) : Arc(p2, same, False)
        Dim identity As PNMLTransition = Trans(doc, 40, 100)
        Arc(p1, identity, True, 2).SetNrTokensProduced(2)
        Assert.True(editor("identity transitions", doc.ContentAsSelection))
        ' Both added transitions go, leaving the chain's counts, and no rule applies after that.
        apply("berthelot rules", doc)
        Assert.Equal("P2 T1 A2 M1", shape(doc))
        Assert.False(editor("berthelot rules", doc.ContentAsSelection))
    End Sub

    ''' <summary>
    ''' A cycle through two places and two transitions, the first place marked.
    ''' </summary>
    Private Shared Function cycle() As PNMLDocument
        Dim doc As New PNMLDocument()
        Dim a As PNMLPlace = Place(doc, 0, 0, 1), b As PNMLPlace = Place(doc, 100, 100)
        Dim t1 As PNMLTransition = Trans(doc, 100, 0), t2 As PNMLTransition = Trans(doc, 0, 100)
        Arc(a, t1, True) : Arc(b, t1, False) : Arc(b, t2, True) : Arc(a, t2, False)
        Return doc
    End Function

    <Fact>
    Public Sub AbstractionAndFreeChoiceReduction()
        Dim doc As PNMLDocument = cycle()
        ' The marked two-place cycle is expected to reduce to one marked place with a biflow arc
        ' to one transition.
        apply("desel/esparza abstraction", doc)
        Assert.Equal("P1 T1 A1 M1", shape(doc))
        Assert.Equal("biflow", doc.arc.One.FullType)
        ' Two parallel branches between a fork and a join reduce to one place and one transition.
        doc = cycle()
        Dim t1 As PNMLTransition = doc.place.One.Postset.One
        Dim t2 As PNMLTransition = doc.place.One.Preset.One
        Dim c As PNMLPlace = Place(doc, 100, 200)
        ' c adds a parallel branch t1 → c → t2 beside the cycle.
        Arc(c, t1, False) : Arc(c, t2, True)
        apply("well formed free choice reduction", doc)
        Assert.Equal("P1 T1 A1 M1", shape(doc))
        ' A net that is not free choice is left alone.
        doc = cycle()
        ' extra feeds both transitions, and the first place gets a second output, so the net is no
        ' longer free choice.
        Dim extra As PNMLPlace = Place(doc, 50, 50)
        For Each t As PNMLTransition In doc.trans
            Arc(extra, t, True)
        Next
        Arc(doc.place.One, Trans(doc, 300, 300), True)
        Assert.False(editor("well formed free choice reduction", doc.ContentAsSelection))
    End Sub

    <Fact>
    Public Sub WorkflowNetsReduceToSourceTransitionSink()
        Dim doc As New PNMLDocument()
        ' A fifth Place argument gives the place a name; these two are called source and sink.
        Dim source As PNMLPlace = Place(doc, 0, 0, 0, "source")
        Dim sink As PNMLPlace = Place(doc, 400, 0, 0, "sink")
        Dim a As PNMLTransition = Trans(doc, 50, 0), b As PNMLTransition = Trans(doc, 350, 0)
        Dim p As PNMLPlace = Place(doc, 100, -50), q As PNMLPlace = Place(doc, 100, 50)
        Dim c As PNMLTransition = Trans(doc, 200, -50), d As PNMLTransition = Trans(doc, 200, 50)
        Dim r As PNMLPlace = Place(doc, 300, -50), s As PNMLPlace = Place(doc, 300, 50)
        ' a forks into p and q, c and d carry the two branches, and b joins r and s into sink.
        Arc(source, a, True) : Arc(p, a, False) : Arc(q, a, False)
        Arc(p, c, True) : Arc(r, c, False) : Arc(q, d, True) : Arc(s, d, False)
        Arc(r, b, True) : Arc(s, b, True) : Arc(sink, b, False)
        ' One reduction step goes from P6 T4 A10 M0 to P5 T3 A8 M0, removing one place, one
        ' transition and two arcs.
        apply("workflowreduction", doc)
        Assert.Equal("P5 T3 A8 M0", shape(doc))
        apply("allworkflowreduced", doc)
        ' Full reduction leaves source → one transition → sink, with source and sink themselves
        ' kept.
        Assert.Equal("P2 T1 A2 M0", shape(doc))
        Assert.False(source.Deleted OrElse sink.Deleted)
        ' On the fully reduced net this command is expected to report no change.
        Assert.False(editor("workflow reduction", doc.ContentAsSelection))
    End Sub

End Class
