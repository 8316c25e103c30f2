Imports PNML
Imports PNML.Collections

''' <summary>
''' Most tests start from Chain(p1, t, p2). The assertions expect it to build marked place p1 →
''' transition t → place p2, with one token on p1 and centres at (40,40) and (100,40) for p1 and t.
''' Because the variables start as Nothing and are used afterwards, Chain fills them ByRef.
''' </summary>
Public Class CoreTests

    <Fact>
    Public Sub ArcTypesSetTheirTokenCounts()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Chain(p1, t, p2)
        ' The inflow arc connecting to t is the arc p1 → t.
        Dim a As PNMLTransPlaceArc = t.ConnectingArcsFor("inflow").One
        a.SetNrTokensConsumed(3)
        ' The test expects biflow to keep the consumed count of 3 and to produce the same 3.
        a.SetFullType("biflow")
        Assert.Equal(3, a.NrTokensConsumed)
        Assert.Equal(3, a.NrTokensProduced)
        ' With consumption at 0 only the production of the biflow is left, so the arc is expected
        ' to read as an outflow whose source is t.
        a.SetNrTokensConsumed(0)
        Assert.Equal("outflow", a.FullType)
        Assert.Same(t, a.sourceNode)
        ' An inhibitor arc is expected to move no tokens either way. This arc, between a
        ' transition and a plain place, is expected to refuse the "CR" type.
        a.SetFullType("inhibitor")
        Assert.Equal(0, a.NrTokensConsumed + a.NrTokensProduced)
        Assert.False(a.CanSetFullType("CR"))
    End Sub

    <Fact>
    Public Sub SelectionBoxAndOffset()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim sel As IPNMLSelection = New PNMLSelection(p1)
        sel.Add(p2)
        ' Centre uses integer division, e.g. a box at X 20 with Width 101 has centre X 20 + 50 =
        ' 70.
        Dim box As Rectangle = sel.BoundingBox
        Assert.Equal(Rectangle.Union(p1.Bounds, p2.Bounds), box)
        Assert.Equal(New Point(box.X + box.Width \ 2, box.Y + box.Height \ 2), sel.Center)
        ' Only the selected places move: p1 goes from (40,40) by (5,-3) to (45,37), while t, which
        ' is not in the selection, stays at (100,40).
        sel.Offset(New Point(5, -3))
        Assert.Equal(New Point(45, 37), p1.Center)
        Assert.Equal(New Point(100, 40), t.Center)
        ' Removing t, which is not selected, leaves both places; removing p1 leaves one.
        Assert.Equal(2, sel.Except(New PNMLSelection(t)).Nodes.Count)
        Assert.Equal(1, sel.Except(New PNMLSelection(p1)).Nodes.Count)
        doc.Dimension = New Size(300, 100)
        Assert.Equal({300, 100}, {doc.Width, doc.Height})
    End Sub

    <Fact>
    Public Sub MarkingsKeepTokensPerPlace()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim m As IPNMLPlaceMarking = doc.GameState.PlaceMarking
        ' Tokens added through the marking appear in p2.Marking, so both views reach one bag. With
        ' p1's token the total is 1 + 2 = 3.
        m(p2).Add(New PNMLTokenContent())
        m(p2).Add(New PNMLTokenContent())
        Assert.Equal(2, p2.Marking.Count)
        Assert.Equal(3, m.TotalCount)
        Assert.True(m.HasTokensInMultiplePlaces)
        Assert.NotNull(p2.Marking.RemoveOne())
        Assert.Equal(1, m(p2).Count)
        ' A case sensitive bag keeps the tokens that carry a case.
        p1.IsCaseSensitive = True
        ' p1 already held one caseless token from the chain, so the count of 1 after adding a
        ' cased token shows that the caseless one is no longer kept.
        p1.Marking.Add(New PNMLTokenContent(New PNMLCase()))
        Assert.Equal(1, p1.Marking.Count)
        Assert.NotNull(m.SomeCasedToken)
        ' Setting a count adds or removes tokens until it is reached.
        m.SetCount(p2, 3)
        Assert.Equal(3, p2.Marking.Count)
        m.SetCount(p2, 1)
        Assert.Equal(1, p2.Marking.Count)
        ' Caseless tokens sort first and equal one another.
        Dim order As New PNMLTokenComparer()
        Assert.Equal(0, order.Compare(New PNMLTokenContent(), New PNMLTokenContent()))
        Assert.Equal(-1, order.Compare(New PNMLTokenContent(), New PNMLTokenContent(New PNMLCase())))
    End Sub

    <Fact>
    Public Sub DeletingANodeDeletesItsArcs()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        ' Deleting t takes both of its arcs with it, so only p1 and p2 remain.
        t.Delete()
        Assert.True(doc.arc.IsEmpty)
        Assert.True(p1.ConnectingArcs.IsEmpty)
        Assert.Equal(2, doc.Nodes.Count)
        ' An arc on a reference leaves the referred place too.
        Dim page As New PNMLPage(New Point(300, 80), New Size(40, 40), doc)
        ' pin stands inside the page for p2. An inflow arc from pin counts toward p2's
        ' dereferenced postset, and deleting that arc is expected to clear it there too.
        Dim pin As New PNMLReferencePlace(New Point(-20, 0), PNMLRefOrPlace.DefaultSize, p2, page.net)
        Dim inner As PNMLTransition = Trans(page.net, 20, 0)
        Arc(pin, inner, True).Delete()
        Assert.Equal(0, p2.PostDerefBag.Count(inner))
        Assert.True(p2.ConnectingArcsInclRefs.IsEmpty)
    End Sub

    <Fact>
    Public Sub GameStateBackupAndRestore()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim state As PNMLUtilities.IRestorable = doc.GameState
        ' The snapshot is opaque. Restoring it undoes both changes made after it: p1 goes back to
        ' 1 token and p2 back to 0.
        Dim snap As Object = state.Backup()
        p1.Marking.RemoveOne()
        p2.Marking.Add(New PNMLTokenContent())
        state.Restore(snap)
        Assert.Equal(1, p1.Marking.Count)
        Assert.Equal(0, p2.Marking.Count)

        Dim edit As New PNMLEditState()
        edit.Net = doc
        ' The same backup contract is reached through an edit state whose Net is doc.
        Dim restorable As New PNMLRestorableGameState(edit)
        snap = restorable.Backup()
        p1.Marking.Clear()
        restorable.Restore(snap)
        Assert.Equal(1, p1.Marking.Count)
    End Sub

    ''' <summary>
    ''' Undo and redo on a stack with a cursor: what is added after an undo replaces the undone
    ''' entry, Nothing is no entry, and Remove and Clear leave the cursor on what stays.
    ''' </summary>
    Private Shared Sub undoAndRedo(ByVal stack As Object, ByVal a As Object, ByVal b As Object, ByVal c As Object)
        ' The stack is typed Object, so these calls are late-bound and the one routine runs on
        ' every typed stack class; this compiles only with Option Strict Off.
        stack.Add(a) : stack.Add(b)
        ' Right after two adds nothing has been undone, so there is nothing to redo.
        Assert.Null(stack.Unpop())
        Assert.Same(b, stack.Pop())
        Assert.Same(b, stack.Unpop())
        Assert.Same(b, stack.Pop())
        ' Adding c after b was popped puts c in b's place, and adding Nothing adds no entry, so
        ' the pops that follow give c, then a, then Nothing at the bottom.
        stack.Add(c) : stack.Add(Nothing)
        Assert.Same(c, stack.Pop())
        Assert.Same(a, stack.Pop())
        Assert.Null(stack.Pop())
        Assert.Same(a, stack.Unpop())
        stack.Add(b)
        ' Removing a leaves b as the only entry, with the cursor on it.
        stack.Remove(a)
        Assert.Same(b, stack.Pop())
        Assert.Same(b, stack.Unpop())
        ' After Clear only c is on the stack, so a second Pop finds nothing.
        stack.Clear()
        stack.Add(c)
        Assert.Same(c, stack.Pop())
        Assert.Null(stack.Pop())
    End Sub

    <Fact>
    Public Sub UpStacksUndoAndRedo()
        Dim doc As New PNMLDocument()
        Dim p() As PNMLPlace = {Place(doc, 0, 0), Place(doc, 50, 0), Place(doc, 100, 0)}
        Dim t() As PNMLTransition = {Trans(doc, 0, 50), Trans(doc, 50, 50), Trans(doc, 100, 50)}
        Dim a() As PNMLTransPlaceArc = {Arc(p(0), t(0), True), Arc(p(1), t(1), True), Arc(p(2), t(2), True)}
        Dim pg(2) As PNMLPage, pin(2) As PNMLReferencePlace, va(2) As PNMLPagePlaceArc, c(2) As PNMLCase
        Dim r(2) As PNMLRole, d(2) As PNMLDocument, task(2) As PNMLTask, half(2) As PNMLHalfFiring
        ' Three objects of each kind are built, so every stack type gets three distinct entries of
        ' its own element type.
        For i As Integer = 0 To 2
            pg(i) = New PNMLPage(New Point(50 * i, 100), New Size(40, 40), doc)
            pin(i) = New PNMLReferencePlace(New Point(0, 0), PNMLRefOrPlace.DefaultSize, p(i), pg(i).net)
            Arc(pin(i), Trans(pg(i).net, 20, 0), True)
            va(i) = New PNMLPagePlaceArc(pin(i))
            c(i) = New PNMLCase()
            r(i) = New PNMLRole("r" & i, doc, "")
            d(i) = New PNMLDocument()
            task(i) = New PNMLTask(t(i), c(i))
            half(i) = New PNMLHalfFiring(True, Nothing, t(i), Nothing)
        Next
        undoAndRedo(New PNMLObjectUpStack(), p(0), p(1), p(2))
        ' Where a stack takes a base type, mixed kinds are passed, e.g. a place, a transition and
        ' an arc for net elements.
        undoAndRedo(New PNMLNetElementUpStack(), p(0), t(1), a(2))
        undoAndRedo(New PNMLNodeUpStack(), p(0), t(1), pg(2))
        undoAndRedo(New PNMLRefOrPlaceUpStack(), p(0), pin(1), p(2))
        undoAndRedo(New PNMLPlaceUpStack(), p(0), p(1), p(2))
        undoAndRedo(New PNMLReferencePlaceUpStack(), pin(0), pin(1), pin(2))
        undoAndRedo(New PNMLTransitionUpStack(), t(0), t(1), t(2))
        undoAndRedo(New PNMLTransPlaceArcUpStack(), a(0), a(1), a(2))
        undoAndRedo(New PNMLArcUpStack(), a(0), va(1), a(2))
        undoAndRedo(New PNMLPagePlaceArcUpStack(), va(0), va(1), va(2))
        undoAndRedo(New PNMLPageUpStack(), pg(0), pg(1), pg(2))
        ' The net of a page is accepted beside whole documents.
        undoAndRedo(New PNMLNetUpStack(), d(0), pg(1).net, d(2))
        undoAndRedo(New PNMLDocumentUpStack(), d(0), d(1), d(2))
        undoAndRedo(New PNMLCaseUpStack(), c(0), c(1), c(2))
        undoAndRedo(New PNMLRoleUpStack(), r(0), r(1), r(2))
        undoAndRedo(New PNMLTaskUpStack(), task(0), task(1), task(2))
        undoAndRedo(New PNMLHalfFiringUpStack(), half(0), half(1), half(2))
    End Sub

    <Fact>
    Public Sub RolesAndWorkflowValidity()
        Dim doc As New PNMLDocument()
        Dim emit As PNMLTransition = Trans(doc, 0, 0), collect As PNMLTransition = Trans(doc, 200, 0)
        Dim plain As PNMLPlace = Place(doc, 100, 0)
        Dim cased As New PNMLPlace(False, True, New Point(100, 80), PNMLRefOrPlace.DefaultSize, doc)
        Dim casedIn As New PNMLPlace(False, True, New Point(100, 160), PNMLRefOrPlace.DefaultSize, doc)
        ' plain links emit to collect. cased is only filled by emit, and casedIn only feeds
        ' collect.
        Arc(plain, emit, False) : Arc(cased, emit, False) : Arc(plain, collect, True) : Arc(casedIn, collect, True)
        ' A role links a transition also before its transitions were read.
        Dim clerk As New PNMLRole("clerk", doc, "")
        ' Adding the transition to the role is expected to link the role from the transition's
        ' side as well.
        clerk.AddTransition(emit)
        Assert.True(emit.PossibleRoles.Contains(clerk))
        Dim other As New PNMLRole("other", doc, "")
        emit.AddRole(other)
        ' A link made from the transition's side is undone from the role's side.
        other.RemoveTransition(emit)
        Assert.False(emit.PossibleRoles.Contains(other))
        ' The emitter reaches the collector only through a place without cases.
        Assert.False(doc.IsValid4WE)
        ' With cased now feeding collect, a path through a place with cases joins the two
        ' transitions, and the net is expected to become valid.
        Arc(cased, collect, True)
        Assert.True(doc.IsValid4WE)
    End Sub

    <Fact>
    Public Sub MappingsAndIdsStayTwoWay()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Chain(p1, t, p2)
        Dim elements As New PNMLNetElementBijection()
        elements.SetOf(p1, t)
        ' Giving p1 the image p2 takes t's original away, so each image has at most one original.
        elements.SetOf(p1, p2)
        Assert.Null(elements.Original(t))
        Assert.Same(p1, elements.Original(p2))
        Dim nodes As New PNMLNodeBijection()
        nodes.SetOf(p1, t)
        ' Setting the image to Nothing also clears t's original.
        nodes.SetOf(p1, Nothing)
        Assert.Null(nodes.Original(t))
        Dim ids As New PNMLObject2Id()
        ids.SetId(p1, "a")
        ' The second id replaces the first, so "a" no longer finds p1.
        ids.SetId(p1, "b")
        Assert.Null(ids.Obj("a"))
        Assert.Same(p1, ids.Obj("b"))
    End Sub

    <Fact>
    Public Sub ObserversHearTheirOwnType()
        Dim doc As New PNMLDocument()
        Dim heard As New List(Of PNMLObject)
        Dim perType As New PNML.Observation.PNMLObjectAdditionObservatoryPerType(doc, False)
        ' Only additions of the observed type reach the listener, so the transition added first is
        ' not heard.
        perType.Observable(GetType(PNMLPlace)).Attach(Sub(o) heard.Add(o))
        Trans(doc, 0, 0)
        Dim p As PNMLPlace = Place(doc, 50, 0)
        Assert.Equal(New PNMLObject() {p}, heard.ToArray())
        Dim elements As New PNMLObservableNetElements()
        ' Clearing an empty collection does not count as a change; clearing one that held p's
        ' does.
        elements.Clear()
        Assert.False(elements.Changed)
        elements.Add(p)
        elements.Clear()
        Assert.True(elements.Changed)
    End Sub

    <Fact>
    Public Sub TimedMarkingKeepsJobsPerTime()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim other As PNMLTransition = Trans(doc, 100, 100)
        Dim marking As IPNMLTimedTransitionMarking = doc.GameState.TransitionMarking
        Dim job As New PNMLJob(New PNMLTokenContent(), Nothing, 0)
        Dim later As New PNMLJob(New PNMLTokenContent(), Nothing, 0)
        ' t's job is due at 1.0 and other's job at 2.0.
        marking.Add(t, 1.0, job)
        marking.Add(other, 2.0, later)
        Dim times As New List(Of Double)
        For Each time As Double In marking.ProductionTimesFor(other)
            times.Add(time)
        Next
        Assert.Equal({2.0}, times.ToArray())
        ' The job due at 2.0 is expected to stay, while the job at 1.0 is removed and returned.
        Assert.Null(marking.RemoveSomeMatchIfNext(other, later))
        Assert.Same(job, marking.RemoveSomeMatchIfNext(t, job))
    End Sub

End Class
