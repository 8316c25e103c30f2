Imports PNML
Imports PNML.Collections

Public Class CoreTests

    <Fact>
    Public Sub ArcTypesSetTheirTokenCounts()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Chain(p1, t, p2)
        Dim a As PNMLTransPlaceArc = t.ConnectingArcsFor("inflow").One
        a.SetNrTokensConsumed(3)
        a.SetFullType("biflow")
        Assert.Equal(3, a.NrTokensConsumed)
        Assert.Equal(3, a.NrTokensProduced)
        a.SetNrTokensConsumed(0)
        Assert.Equal("outflow", a.FullType)
        Assert.Same(t, a.sourceNode)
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
        Dim box As Rectangle = sel.BoundingBox
        Assert.Equal(Rectangle.Union(p1.Bounds, p2.Bounds), box)
        Assert.Equal(New Point(box.X + box.Width \ 2, box.Y + box.Height \ 2), sel.Center)
        sel.Offset(New Point(5, -3))
        Assert.Equal(New Point(45, 37), p1.Center)
        Assert.Equal(New Point(100, 40), t.Center)
        Assert.Equal(2, sel.Except(New PNMLSelection(t)).Nodes.Count)
        Assert.Equal(1, sel.Except(New PNMLSelection(p1)).Nodes.Count)
    End Sub

    <Fact>
    Public Sub MarkingsKeepTokensPerPlace()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim m As IPNMLPlaceMarking = doc.GameState.PlaceMarking
        m(p2).Add(New PNMLTokenContent())
        m(p2).Add(New PNMLTokenContent())
        Assert.Equal(2, p2.Marking.Count)
        Assert.Equal(3, m.TotalCount)
        Assert.True(m.HasTokensInMultiplePlaces)
        Assert.NotNull(p2.Marking.RemoveOne())
        Assert.Equal(1, m(p2).Count)
        ' A case sensitive bag keeps the tokens that carry a case.
        p1.IsCaseSensitive = True
        p1.Marking.Add(New PNMLTokenContent(New PNMLCase()))
        Assert.Equal(1, p1.Marking.Count)
        Assert.NotNull(m.SomeCasedToken)
    End Sub

    <Fact>
    Public Sub DeletingANodeDeletesItsArcs()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        t.Delete()
        Assert.True(doc.arc.IsEmpty)
        Assert.True(p1.ConnectingArcs.IsEmpty)
        Assert.Equal(2, doc.Nodes.Count)
    End Sub

    <Fact>
    Public Sub GameStateBackupAndRestore()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        Dim state As PNMLUtilities.IRestorable = doc.GameState
        Dim snap As Object = state.Backup()
        p1.Marking.RemoveOne()
        p2.Marking.Add(New PNMLTokenContent())
        state.Restore(snap)
        Assert.Equal(1, p1.Marking.Count)
        Assert.Equal(0, p2.Marking.Count)

        Dim edit As New PNMLEditState()
        edit.Net = doc
        Dim restorable As New PNMLRestorableGameState(edit)
        snap = restorable.Backup()
        p1.Marking.Clear()
        restorable.Restore(snap)
        Assert.Equal(1, p1.Marking.Count)
    End Sub

End Class
