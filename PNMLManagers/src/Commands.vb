Imports PNML
Imports Drawing

Namespace Global.PNMLModifiers

#Region "selection"

    ''' <summary>
    ''' Each element of the net that is not yet selected gets selected: Applies reports whether any
    ''' such element exists, and Apply adds them.
    ''' </summary>
    Public Class PNMLSelectAll
        Implements IPNMLModifier

        ''' <summary>
        ''' Returns True at the first element of the net that the selection lacks, so an empty net,
        ''' or a net whose elements are all selected, gives False.
        ''' </summary>
        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            ' Arcs, including virtual ones, are visited as well as nodes, so Select All also picks
            ' up arcs that no node selection would bring in.
            For Each e As PNMLNetElement In sel.Net.NodesThenArcsWithVirtual
                If Not sel.Contains(e) Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each e As PNMLNetElement In sel.Net.NodesThenArcsWithVirtual
                ' The Contains test keeps an element that is already selected from being added a
                ' second time.
                If Not sel.Contains(e) Then sel.Add(e)
            Next
        End Sub
    End Class

    Public Class PNMLClearSelection
        Implements IPNMLModifier

        ''' <summary>
        ''' Clearing an empty selection would change nothing, so the command is offered only while
        ''' something is selected.
        ''' </summary>
        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return Not sel.IsEmpty
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            sel.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Deletes the selected elements; a node takes its arcs with it.
    ''' </summary>
    Public Class PNMLDelete
        Implements IPNMLModifier

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            ' The command is offered exactly when Snapshot yields at least one element, the same
            ' list Apply works through.
            Return Snapshot(sel).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            ' The list is taken once, before anything is deleted, so both loops below walk the
            ' same elements.
            Dim elements As ArrayList = Snapshot(sel)
            For Each e As PNMLNetElement In elements
                ' Deleting a node takes its arcs with it, so an arc later in the list may already
                ' be deleted by the time it is reached; the Deleted test skips it.
                If Not e.Deleted Then e.Delete()
            Next
            ' The selection is emptied of these elements only after every deletion has run.
            For Each e As PNMLNetElement In elements
                sel.Remove(e)
            Next
        End Sub
    End Class

#End Region

#Region "attributes"

    Public Class PNMLSetTimedness
        Inherits PNMLElementModifier

        Private _timed As Boolean

        Public Sub New(ByVal timed As Boolean)
            _timed = timed
        End Sub

        ''' <summary>
        ''' Only transitions whose timed flag differs from the wanted value qualify, so applying
        ''' always changes something.
        ''' </summary>
        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            Return TypeOf e Is PNMLTransition AndAlso DirectCast(e, PNMLTransition).IsTimed <> _timed
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            ' Apply casts without a type test, so it relies on Applies having passed; any other
            ' element would raise an InvalidCastException.
            DirectCast(e, PNMLTransition).IsTimed = _timed
        End Sub
    End Class

    Public Class PNMLSetXorness
        Inherits PNMLElementModifier

        Private _xor As Boolean

        Public Sub New(ByVal isXor As Boolean)
            _xor = isXor
        End Sub

        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            Return TypeOf e Is PNMLTransition AndAlso DirectCast(e, PNMLTransition).IsXor <> _xor
        End Function

        ''' <summary>
        ''' The XOR flag is set before EnforceConstraints runs, so the constraints are checked
        ''' against the new value.
        ''' </summary>
        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            Dim t As PNMLTransition = DirectCast(e, PNMLTransition)
            t.IsXor = _xor
            t.EnforceConstraints()
        End Sub
    End Class

    ''' <summary>
    ''' The place of a place or a reference place.
    ''' </summary>
    Friend Module Places
        Public Function PlaceOf(ByVal e As PNMLNetElement) As PNMLPlace
            ' Places and reference places both yield their place, and every other element yields
            ' Nothing, which callers test for.
            If TypeOf e Is PNMLRefOrPlace Then Return DirectCast(e, PNMLRefOrPlace).MyPlace
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds n tokens, each with a case of its own when the place is case sensitive.
        ''' </summary>
        Public Sub AddTokens(ByVal place As PNMLPlace, ByVal n As Integer)
            ' A zero or negative n runs the loop no times, which PNMLSetNrOfTokens relies on when
            ' its delta is negative.
            For i As Integer = 1 To n
                ' The flag is read at each token, so a caller that has just changed it gets tokens
                ' of the new kind.
                If place.IsCaseSensitive Then
                    place.Marking.Add(New PNMLTokenContent(New PNMLCase()))
                Else
                    place.Marking.Add(New PNMLTokenContent())
                End If
            Next
        End Sub
    End Module

    ''' <summary>
    ''' Makes places case sensitive or not, keeping the number of tokens they hold.
    ''' </summary>
    Public Class PNMLSetCaseSensitivity
        Inherits PNMLElementModifier

        Private _sensitive As Boolean

        Public Sub New(ByVal sensitive As Boolean)
            _sensitive = sensitive
        End Sub

        ''' <summary>
        ''' Goes through PlaceOf, so selecting a reference place changes the sensitivity of its
        ''' place.
        ''' </summary>
        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            Dim p As PNMLPlace = PlaceOf(e)
            Return p IsNot Nothing AndAlso p.IsCaseSensitive <> _sensitive
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            Dim p As PNMLPlace = PlaceOf(e)
            ' The count is taken before the flag changes. For example, with 3 tokens, a new bag
            ' that keeps 1 gets 2 added back. A new bag that keeps all 3 gets 0 added.
            Dim n As Integer = p.Marking.Count
            p.IsCaseSensitive = _sensitive
            ' Reading the marking swaps in a bag of the new kind, which drops tokens it cannot hold.
            AddTokens(p, n - p.Marking.Count)
        End Sub
    End Class

    Public Class PNMLSetStoreness
        Inherits PNMLElementModifier

        Private _store As Boolean

        Public Sub New(ByVal store As Boolean)
            _store = store
        End Sub

        ''' <summary>
        ''' Like the case sensitivity command, this reaches the place behind a reference place.
        ''' </summary>
        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            Dim p As PNMLPlace = PlaceOf(e)
            Return p IsNot Nothing AndAlso p.IsStore <> _store
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            ' PlaceOf is not tested for Nothing here, because Applies has already required a
            ' place.
            PlaceOf(e).IsStore = _store
        End Sub
    End Class

    ''' <summary>
    ''' Adds tokens to places (a positive delta) or removes them (a negative one).
    ''' </summary>
    Public Class PNMLSetNrOfTokens
        Inherits PNMLElementModifier

        Private _delta As Integer

        Public Sub New(ByVal delta As Integer)
            _delta = delta
        End Sub

        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            ' Only a PNMLPlace itself qualifies, not a reference place, since PlaceOf is not used
            ' here.
            If Not TypeOf e Is PNMLPlace Then Return False
            Dim p As PNMLPlace = DirectCast(e, PNMLPlace)
            ' Adding needs only that the place can hold tokens; a zero delta falls through to the
            ' next line and gives False.
            If _delta > 0 Then Return p.CanHaveTokens
            ' Removal is offered only when at least -delta tokens are present, so Apply never
            ' removes more tokens than the marking holds.
            Return _delta < 0 AndAlso p.Marking.Count >= -_delta
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            Dim p As PNMLPlace = DirectCast(e, PNMLPlace)
            ' Exactly one of the two steps does anything. A delta of 3 adds 3 tokens, and the
            ' removal loop, running from 1 to -3, runs no times. A delta of -2 adds none and
            ' removes 2.
            AddTokens(p, _delta)
            For i As Integer = 1 To -_delta
                p.Marking.RemoveOne()
            Next
        End Sub
    End Class

#End Region

#Region "arcs"

    ''' <summary>
    ''' Turns inflow arcs into outflow arcs and back, keeping their weight.
    ''' </summary>
    Public Class PNMLInvertArcFlow
        Inherits PNMLElementModifier

        ''' <summary>
        ''' Only arcs that can be given the opposite flow qualify; OppositeFullType is compared with
        ''' the current type as well, so a type it returns unchanged is left out.
        ''' </summary>
        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            If Not TypeOf e Is PNMLTransPlaceArc Then Return False
            Dim a As PNMLTransPlaceArc = DirectCast(e, PNMLTransPlaceArc)
            Dim t As String = PNMLTransPlaceArc.OppositeFullType(a.FullType)
            Return t <> a.FullType AndAlso a.CanSetFullType(t)
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            Dim a As PNMLTransPlaceArc = DirectCast(e, PNMLTransPlaceArc)
            ' The weight is read before the type changes. For example, an inflow arc that consumes
            ' 2 and produces 0 has a weight of 2, which becomes its produced count once it is an
            ' outflow arc.
            Dim weight As Integer = Math.Max(a.NrTokensConsumed, a.NrTokensProduced)
            a.SetFullType(PNMLTransPlaceArc.OppositeFullType(a.FullType))
            ' The weight goes to the count that belongs to the new direction: consumed for inflow
            ' and produced for outflow.
            If a.FullType = "inflow" Then a.SetNrTokensConsumed(weight) Else a.SetNrTokensProduced(weight)
        End Sub
    End Class

    Public Class PNMLChangeChannelArcType
        Inherits PNMLElementModifier

        Private _arcType As String

        Public Sub New(ByVal arcType As String)
            _arcType = arcType
        End Sub

        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            If Not TypeOf e Is PNMLTransPlaceArc Then Return False
            Dim a As PNMLTransPlaceArc = DirectCast(e, PNMLTransPlaceArc)
            ' Offered only when the arc's type actually changes and the arc allows the new type.
            Return a.FullType <> _arcType AndAlso a.CanSetFullType(_arcType)
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            DirectCast(e, PNMLTransPlaceArc).SetFullType(_arcType)
        End Sub
    End Class

    ''' <summary>
    ''' Gives store arcs an aspect (creator, reader, updater, deleter) or takes it away ("non...").
    ''' </summary>
    Public Class PNMLChangeStoreArcAspect
        Inherits PNMLElementModifier

        ''' <summary>
        ''' The upper-case first letter of the aspect name, passed to WithAspect.
        ''' </summary>
        Private _letter As Char
        ''' <summary>
        ''' True to add the aspect, False to remove it.
        ''' </summary>
        Private _wanted As Boolean

        Public Sub New(ByVal aspect As String)
            ' For example, "nonreader" gives False and leaves "reader", which yields the letter R.
            ' "creator" gives True and the letter C. The "non" test is case sensitive.
            _wanted = Not aspect.StartsWith("non")
            If Not _wanted Then aspect = aspect.Substring(3)
            ' An empty aspect, or "non" alone, leaves no first character, so this indexing throws.
            _letter = Char.ToUpper(aspect(0))
        End Sub

        Private Function newType(ByVal a As PNMLTransPlaceArc) As String
            Return PNMLTransPlaceArc.WithAspect(a.FullType, _letter, _wanted)
        End Function

        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            If Not TypeOf e Is PNMLTransPlaceArc Then Return False
            Dim a As PNMLTransPlaceArc = DirectCast(e, PNMLTransPlaceArc)
            ' Only store arcs qualify, and only when the aspect actually changes the type and the
            ' arc allows the result.
            Return PNMLTransPlaceArc.IsStoreType(a.FullType) AndAlso newType(a) <> a.FullType AndAlso a.CanSetFullType(newType(a))
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            Dim a As PNMLTransPlaceArc = DirectCast(e, PNMLTransPlaceArc)
            a.SetFullType(newType(a))
        End Sub
    End Class

    ''' <summary>
    ''' Connects every other selected node to the primary one: by an outflow arc towards a place,
    ''' by an inflow arc otherwise, with a node between two nodes of one kind.
    ''' </summary>
    Public Class PNMLConnectHere
        Implements IPNMLModifier

        ''' <summary>
        ''' Called again on every use, so the target follows whatever the provider returns at that
        ''' moment.
        ''' </summary>
        Private _primary As PNMLNetElementProvider

        Public Sub New(ByVal primary As PNMLNetElementProvider)
            _primary = primary
        End Sub

        Private Function target() As PNMLNode
            Dim p As PNMLNetElement = _primary()
            ' A primary element that is not a node, or that is deleted, gives Nothing, and the
            ' command is then not offered.
            If TypeOf p Is PNMLNode AndAlso Not p.Deleted Then Return DirectCast(p, PNMLNode)
            Return Nothing
        End Function

        Private Shared Function arcType(ByVal tgt As PNMLNode) As String
            ' The arc type depends only on the target: a place or reference place target gets an
            ' outflow arc, and any other target gets an inflow arc.
            If TypeOf tgt Is PNMLRefOrPlace Then Return "outflow"
            Return "inflow"
        End Function

        Private Shared Function canConnect(ByVal n As PNMLNode, ByVal tgt As PNMLNode) As Boolean
            ' Whichever of the two nodes is place-like is passed to Connecting.CanConnect as the
            ' place, with the other node as its partner.
            If TypeOf n Is PNMLRefOrPlace Then Return Connecting.CanConnect(DirectCast(n, PNMLRefOrPlace), tgt, arcType(tgt))
            If TypeOf tgt Is PNMLRefOrPlace Then Return Connecting.CanConnect(DirectCast(tgt, PNMLRefOrPlace), n, arcType(tgt))
            ' When neither node is a place or reference place, only a process qualifies.
            Return TypeOf n Is PNMLProcess
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim tgt As PNMLNode = target()
            If tgt Is Nothing Then Return False
            For Each n As PNMLNode In sel.Nodes
                ' The target itself and deleted nodes are skipped, so selecting only the primary
                ' node offers nothing.
                If n IsNot tgt AndAlso Not n.Deleted AndAlso canConnect(n, tgt) Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim tgt As PNMLNode = target()
            For Each n As PNMLNode In sel.Nodes
                ' This is the same test as in Applies, so Apply connects exactly the nodes that
                ' made the command available.
                If n IsNot tgt AndAlso Not n.Deleted AndAlso canConnect(n, tgt) Then Connecting.Connect(n, tgt, arcType(tgt))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Adds the pointed point to the segment of the selected arc that holds it.
    ''' </summary>
    Public Class PNMLAddSupportPoint
        Implements IPNMLModifier

        Private _pointer As PointProvider
        Private _segment As SegmentProvider

        Public Sub New(ByVal pointer As PointProvider, ByVal segment As SegmentProvider)
            _pointer = pointer
            _segment = segment
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each a As PNMLArc In sel.ArcsWithVirtual
                ' A negative segment number means the pointer lies on no segment of that arc.
                If _segment(a, _pointer()) >= 0 Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each a As PNMLArc In sel.ArcsWithVirtual
                ' The pointer is read once per arc, and the same point is used both to find the
                ' segment and to insert.
                Dim pt As System.Drawing.Point = _pointer()
                Dim s As Integer = _segment(a, pt)
                ' Support points are numbered from 1, so segment s gets the new point at s + 1,
                ' after the s points before it; a hit on segment 0 makes it the first support
                ' point.
                If s >= 0 Then a.SupportPoints.Insert(s + 1, pt)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Removes the pointed support point from the selected arc.
    ''' </summary>
    Public Class PNMLRemoveSupportPoint
        Implements IPNMLModifier

        Private _supportPoint As SupportPointProvider

        Public Sub New(ByVal supportPoint As SupportPointProvider)
            _supportPoint = supportPoint
        End Sub

        Private Function index(ByVal a As PNMLArc) As Integer
            Dim i As Integer = _supportPoint(a)
            ' Any number outside 1 to Count, including none found, becomes 0, which the callers
            ' treat as nothing to remove.
            If i >= 1 AndAlso i <= a.SupportPoints.Count Then Return i
            Return 0
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each a As PNMLArc In sel.ArcsWithVirtual
                If index(a) > 0 Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each a As PNMLArc In sel.ArcsWithVirtual
                Dim i As Integer = index(a)
                If i > 0 Then a.SupportPoints.RemoveAt(i)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Joins the selected arcs between one transition and one place into one arc.
    ''' </summary>
    Public Class PNMLMergeArcs
        Implements IPNMLModifier

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each a As PNMLTransPlaceArc In sel.Arcs
                For Each b As PNMLTransPlaceArc In sel.Arcs
                    ' Every ordered pair is tried, an arc with itself included, and the command is
                    ' offered at the first pair that can combine.
                    If Not a.Deleted AndAlso Not b.Deleted AndAlso a.CanCombineWith(b) Then Return True
                Next
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each a As PNMLTransPlaceArc In sel.Arcs
                For Each b As PNMLTransPlaceArc In sel.Arcs
                    ' Both arcs are checked for deletion at every pair, so an arc deleted earlier
                    ' in the same pass takes no further part.
                    If Not a.Deleted AndAlso Not b.Deleted AndAlso a.CanCombineWith(b) Then
                        a.CombineWith(b)
                        sel.Remove(b)
                    End If
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Drops the support points of an arc that lie within the tolerance of a neighbour or of the
    ''' straight line between their neighbours.
    ''' </summary>
    Public Class PNMLNormalizeSupportPoints
        Inherits PNMLElementModifier

        ''' <summary>
        ''' The largest distance, in drawing units, at which a support point still counts as
        ''' redundant; the test is inclusive.
        ''' </summary>
        Private _tolerance As Single

        Public Sub New(ByVal tolerance As Single)
            _tolerance = tolerance
        End Sub

        ''' <summary>
        ''' Returns the 1-based index of the first redundant support point, or 0 when none lies
        ''' within the tolerance.
        ''' </summary>
        Private Function redundant(ByVal a As PNMLArc) As Integer
            Dim pts As PNML.Collections.Points = a.SupportPoints
            For i As Integer = 1 To pts.Count
                ' The first support point is measured against the source node's centre, and the
                ' last against the target node's centre.
                Dim prev As System.Drawing.Point = If(i = 1, a.sourceNode.Center, pts(i - 1))
                Dim nxt As System.Drawing.Point = If(i = pts.Count, a.targetNode.Center, pts(i + 1))
                If distance(pts(i), prev, nxt) <= _tolerance Then Return i
            Next
            Return 0
        End Function

        ''' <summary>
        ''' The distance of p to the segment from a to b.
        ''' </summary>
        Private Shared Function distance(ByVal p As System.Drawing.Point, ByVal a As System.Drawing.Point, ByVal b As System.Drawing.Point) As Double
            ' Projects p onto the line through a and b and clamps the projection to the segment.
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
            Dim len2 As Double = dx * dx + dy * dy
            Dim t As Double = 0
            ' When a and b coincide, len2 is 0 and t stays 0, so the result is just the distance
            ' from p to a. For example, p = (5,3) with a = (0,0) and b = (10,0) gives t = 0.5 and
            ' a distance of 3.
            If len2 > 0 Then t = Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len2))
            Dim cx As Double = a.X + t * dx - p.X, cy As Double = a.Y + t * dy - p.Y
            Return Math.Sqrt(cx * cx + cy * cy)
        End Function

        Public Overrides Function Applies(ByVal e As PNMLNetElement) As Boolean
            Return TypeOf e Is PNMLArc AndAlso redundant(DirectCast(e, PNMLArc)) > 0
        End Function

        Public Overrides Sub Apply(ByVal e As PNMLNetElement)
            Dim a As PNMLArc = DirectCast(e, PNMLArc)
            Dim i As Integer = redundant(a)
            ' One point is removed at a time and the search is rerun, because each removal gives
            ' the points beside it new neighbours; the loop ends once no point is within the
            ' tolerance.
            While i > 0
                a.SupportPoints.RemoveAt(i)
                i = redundant(a)
            End While
        End Sub
    End Class

#End Region

End Namespace
