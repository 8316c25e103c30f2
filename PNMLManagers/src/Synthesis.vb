Imports System.Drawing
Imports PNML
Imports PNML.Collections
Imports PNMLModifiers

Namespace Global.PNMLSynthesis.Murata

    ''' <summary>
    ''' What the synthesis rules build: the inverses of Murata's reductions. New nodes join the
    ''' selection, so that a stretcher run after a rule sees the grown selection.
    ''' </summary>
    Friend Module Growth
        Public Function NewPlace(ByVal at As Point, ByVal net As PNMLNet) As PNMLPlace
            Return New PNMLPlace(False, DefaultConfiguration.Features.NewPlacesAreCaseSensitive.Value, at, PNMLRefOrPlace.DefaultSize, net)
        End Function

        Public Function Below(ByVal n As PNMLNode) As Point
            Return New Point(n.cX, n.cY + 2 * PNMLNode.DefaultSize.Height)
        End Function

        Public Function Beside(ByVal n As PNMLNode, ByVal steps As Integer, ByVal g As Drawing.GridProvider) As Point
            Return New Point(n.cX + steps * g().Spacing.Width, n.cY)
        End Function

        Public Function SelectedPlaces(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As New ArrayList
            For Each p As PNMLPlace In sel.Places
                If Not p.Deleted AndAlso Not p.IsStore AndAlso p.ReferringRefs.IsEmpty Then result.Add(p)
            Next
            Return result
        End Function

        Public Function SelectedTransitions(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As New ArrayList
            For Each t As PNMLTransition In sel.Transitions
                If Not t.Deleted Then result.Add(t)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Moves the consuming part of arc a (or its producing part) to the new end node, keeping
        ''' the rest of a where it is.
        ''' </summary>
        Public Sub MoveFlow(ByVal a As PNMLTransPlaceArc, ByVal t As PNMLTransition, ByVal p As PNMLRefOrPlace, ByVal consuming As Boolean)
            If consuming Then
                Dim arc As New PNMLTransPlaceArc("inflow", t, p)
                arc.SetNrTokensConsumed(a.NrTokensConsumed)
                If a.NrTokensProduced > 0 Then a.SetNrTokensConsumed(0) Else a.Delete()
            Else
                Dim arc As New PNMLTransPlaceArc("outflow", t, p)
                arc.SetNrTokensProduced(a.NrTokensProduced)
                If a.NrTokensConsumed > 0 Then a.SetNrTokensProduced(0) Else a.Delete()
            End If
        End Sub
    End Module

    ''' <summary>
    ''' Adds to each selected place a new transition that takes a token from it and puts it back.
    ''' </summary>
    Public Class PNMLLoopAddition
        Implements IPNMLModifier

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return SelectedPlaces(sel).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each p As PNMLPlace In SelectedPlaces(sel)
                Dim t As New PNMLTransition(False, Below(p), PNMLNode.DefaultSize, p.Container)
                Dim loopArc As New PNMLTransPlaceArc("biflow", t, p)
                sel.Add(t)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Adds to each selected AND transition a new marked place that it takes a token from and puts
    ''' it back in. An XOR transition would take from one input place and put into one output
    ''' place, so the loop would change what it does.
    ''' </summary>
    Public Class PNMLPlaceLoopAddition
        Implements IPNMLModifier

        Private Shared Function transitions(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As New ArrayList
            For Each t As PNMLTransition In SelectedTransitions(sel)
                If Not t.IsXor Then result.Add(t)
            Next
            Return result
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return transitions(sel).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each t As PNMLTransition In transitions(sel)
                Dim p As PNMLPlace = NewPlace(Below(t), t.Container)
                Dim loopArc As New PNMLTransPlaceArc("biflow", t, p)
                AddTokens(p, 1)
                sel.Add(p)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Splits each selected place p into p, a new transition and a new place that takes over p's
    ''' outputs, one grid step apart.
    ''' </summary>
    Public Class ExpansionOfSeriesPlaces
        Implements IPNMLModifier

        Private _grid As Drawing.GridProvider

        Public Sub New(ByVal grid As Drawing.GridProvider)
            _grid = grid
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return SelectedPlaces(sel).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each p As PNMLPlace In SelectedPlaces(sel)
                Dim t As New PNMLTransition(False, Beside(p, 1, _grid), PNMLNode.DefaultSize, p.Container)
                Dim p2 As PNMLPlace = NewPlace(Beside(p, 2, _grid), p.Container)
                p2.IsCaseSensitive = p.IsCaseSensitive
                For Each a As PNMLTransPlaceArc In p.ConnectingArcs.Clone()
                    If a.NrTokensConsumed > 0 Then MoveFlow(a, a.transNode, p2, True)
                Next
                Dim into As New PNMLTransPlaceArc("inflow", t, p)
                Dim out As New PNMLTransPlaceArc("outflow", t, p2)
                sel.Add(t)
                sel.Add(p2)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Splits each selected transition t into t, a new place and a new transition that takes over
    ''' t's outputs, one grid step apart. The new transition is an XOR transition when t is, with
    ''' t's output weights.
    ''' </summary>
    Public Class ExpansionOfSeriesTransitions
        Implements IPNMLModifier

        Private _grid As Drawing.GridProvider

        Public Sub New(ByVal grid As Drawing.GridProvider)
            _grid = grid
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return SelectedTransitions(sel).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each t As PNMLTransition In SelectedTransitions(sel)
                Dim p As PNMLPlace = NewPlace(Beside(t, 1, _grid), t.Container)
                Dim t2 As New PNMLTransition(t.IsXor, Beside(t, 2, _grid), PNMLNode.DefaultSize, t.Container)
                For Each a As PNMLTransPlaceArc In t.ConnectingArcs.Clone()
                    If a.NrTokensProduced > 0 Then
                        Dim weight As Double = t.OutputWeight(a.placeNode)
                        MoveFlow(a, t2, a.placeNode, False)
                        t2.SetOutputWeight(a.placeNode, weight)
                    End If
                Next
                Dim out As New PNMLTransPlaceArc("outflow", t, p)
                Dim into As New PNMLTransPlaceArc("inflow", t2, p)
                sel.Add(p)
                sel.Add(t2)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Adds beside each selected place or transition a copy with the same neighbours, arcs and
    ''' tokens.
    ''' </summary>
    Public Class PNMLDuplicateNode
        Implements IPNMLModifier

        Private Shared Function nodes(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As ArrayList = SelectedPlaces(sel)
            result.AddRange(SelectedTransitions(sel))
            Return result
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return nodes(sel).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each n As PNMLNode In nodes(sel)
                Dim map As New PNMLNetElementBijection
                For Each a As PNMLTransPlaceArc In n.ConnectingArcs
                    Dim neighbour As PNMLNode = If(a.transNode Is n, CType(a.placeNode, PNMLNode), a.transNode)
                    map.SetOf(neighbour, neighbour)
                Next
                n.CopyToUsing(n.Container, map)
                For Each a As PNMLTransPlaceArc In n.ConnectingArcs.Clone()
                    a.CopyToUsing(n.Container, map)
                Next
                Dim copy As PNMLNode = DirectCast(map.Of(n), PNMLNode)
                If TypeOf n Is PNMLTransition Then DirectCast(n, PNMLTransition).CopyOutputWeightsTo(map)
                copy.Center = Below(n)
                sel.Add(copy)
            Next
        End Sub
    End Class

End Namespace
