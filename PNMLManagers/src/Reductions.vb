Imports PNML
Imports PNML.Collections
Imports PNMLModifiers

Namespace Global.PNMLReductions

    ''' <summary>
    ''' What the reduction rules read of a net.
    ''' </summary>
    Friend Module NetRules
        ''' <summary>
        ''' A node the rules may change: an AND transition, or a place that is no store and has no
        ''' reference places, whose arcs are inflow, outflow or biflow arcs of weight 1.
        ''' </summary>
        Public Function IsPlain(ByVal n As PNMLNode) As Boolean
            If n Is Nothing OrElse n.Deleted Then Return False
            If TypeOf n Is PNMLPlace Then
                Dim p As PNMLPlace = DirectCast(n, PNMLPlace)
                If p.IsStore OrElse Not p.ReferringRefs.IsEmpty OrElse Not p.ConnectingVirtualArcs.IsEmpty Then Return False
            ElseIf Not TypeOf n Is PNMLTransition OrElse DirectCast(n, PNMLTransition).IsXor Then
                Return False
            End If
            For Each a As PNMLTransPlaceArc In n.ConnectingArcs
                If Not PNMLTransPlaceArc.IsDirectedChannelType(a.FullType) Then Return False
                If a.NrTokensConsumed > 1 OrElse a.NrTokensProduced > 1 Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Joins transition t and place p by an arc of the given type, added to any arc between them.
        ''' </summary>
        Public Sub Join(ByVal t As PNMLTransition, ByVal p As PNMLRefOrPlace, ByVal arcType As String)
            Combined(New PNMLTransPlaceArc(arcType, t, p))
        End Sub

        ''' <summary>
        ''' Whether one of the transitions is an XOR transition, which takes from one input place
        ''' and puts into one output place.
        ''' </summary>
        Public Function AnyXor(ByVal transitions As IPNMLTransitionEnumerable) As Boolean
            For Each t As PNMLTransition In transitions
                If t.IsXor Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Whether t puts tokens into p.
        ''' </summary>
        Public Function Produces(ByVal t As PNMLTransition, ByVal p As PNMLRefOrPlace) As Boolean
            For Each a As PNMLTransPlaceArc In t.ConnectingArcs
                If a.placeNode Is p AndAlso a.NrTokensProduced > 0 Then Return True
            Next
            Return False
        End Function
    End Module

    ''' <summary>
    ''' A rule that removes part of a net where its condition holds. Applies tells whether it holds
    ''' somewhere in the selection; Apply reduces there until it holds nowhere.
    ''' </summary>
    Public MustInherit Class PNMLReductionRule
        Implements IPNMLModifier

        ''' <summary>
        ''' Places that the rule must not remove.
        ''' </summary>
        Friend Keep As New ArrayList

        ''' <summary>
        ''' The nodes of one place where the rule holds, or Nothing.
        ''' </summary>
        Protected MustOverride Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()

        ''' <summary>
        ''' Removes the first node of the match, which is all most rules do.
        ''' </summary>
        Protected Overridable Sub Reduce(ByVal m As PNMLNode())
            m(0).Delete()
        End Sub

        Protected Function Removable(ByVal sel As IPNMLSelectionRO, ByVal n As PNMLNode) As Boolean
            Return sel.Contains(n) AndAlso IsPlain(n) AndAlso Not Keep.Contains(n)
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return Match(sel) IsNot Nothing
        End Function

        Public Overridable Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            While ApplyOnce(sel)
            End While
        End Sub

        ''' <summary>
        ''' One reduction; False when the rule holds nowhere.
        ''' </summary>
        Friend Overridable Function ApplyOnce(ByVal sel As IPNMLSelectionRO) As Boolean
            Dim m As PNMLNode() = Match(sel)
            If m Is Nothing Then Return False
            Reduce(m)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Applies its rules until none holds.
    ''' </summary>
    Public Class PNMLRuleSet
        Inherits PNMLReductionRule

        Private _rules As PNMLReductionRule()

        Public Sub New(ByVal ParamArray rules As PNMLReductionRule())
            _rules = rules
        End Sub

        Friend Sub KeepPlaces(ByVal places As ArrayList)
            Keep = places
            For Each r As PNMLReductionRule In _rules
                r.Keep = places
                If TypeOf r Is PNMLRuleSet Then DirectCast(r, PNMLRuleSet).KeepPlaces(places)
            Next
        End Sub

        ''' <summary>
        ''' Whether the rules may run on the selection's net at all.
        ''' </summary>
        Protected Overridable Function Holds(ByVal sel As IPNMLSelectionRO) As Boolean
            Return True
        End Function

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            If Not Holds(sel) Then Return Nothing
            For Each r As PNMLReductionRule In _rules
                If r.Applies(sel) Then Return New PNMLNode() {}
            Next
            Return Nothing
        End Function

        Friend Overrides Function ApplyOnce(ByVal sel As IPNMLSelectionRO) As Boolean
            If Not Holds(sel) Then Return False
            For Each r As PNMLReductionRule In _rules
                If r.ApplyOnce(sel) Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Desel and Esparza's abstraction: an unmarked place s and a transition t with s• = {t},
    ''' •t = {s}, •s and t• not empty and no arc from •s to t• are replaced by arcs from every
    ''' transition of •s to every place of t•.
    ''' </summary>
    Public Class PNMLAbstractionRule
        Inherits PNMLReductionRule

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each s As PNMLPlace In sel.Places
                If Not Removable(sel, s) OrElse s.Marking.Count > 0 Then Continue For
                If s.Postset.Count <> 1 OrElse s.Preset.IsEmpty Then Continue For
                Dim t As PNMLTransition = s.Postset.One
                If Not Removable(sel, t) OrElse t.Preset.Count <> 1 OrElse t.Postset.IsEmpty OrElse t.Postset.Contains(s) Then Continue For
                Dim free As Boolean = True
                For Each u As PNMLTransition In s.Preset
                    For Each r As PNMLRefOrPlace In t.Postset
                        If Produces(u, r) OrElse Not IsPlain(r) Then free = False
                    Next
                    If u Is t OrElse Not IsPlain(u) Then free = False
                Next
                If free Then Return New PNMLNode() {s, t}
            Next
            Return Nothing
        End Function

        Protected Overrides Sub Reduce(ByVal m As PNMLNode())
            Dim s As PNMLPlace = DirectCast(m(0), PNMLPlace)
            Dim t As PNMLTransition = DirectCast(m(1), PNMLTransition)
            For Each u As PNMLTransition In s.Preset
                For Each r As PNMLRefOrPlace In t.Postset
                    Join(u, r, "outflow")
                Next
            Next
            s.Delete()
            t.Delete()
        End Sub
    End Class

End Namespace

Namespace Global.PNMLReductions.Murata

    ''' <summary>
    ''' A transition t with •t = {p1}, t• = {p2}, p1• = {t} and p1 ≠ p2: p1 and t go, p2 takes over
    ''' p1's input arcs and tokens.
    ''' </summary>
    Public Class FusionOfSeriesPlaces
        Inherits PNMLReductionRule

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each t As PNMLTransition In sel.Transitions
                If Not Removable(sel, t) OrElse t.Preset.Count <> 1 OrElse t.Postset.Count <> 1 Then Continue For
                Dim p1 As PNMLRefOrPlace = t.Preset.One, p2 As PNMLRefOrPlace = t.Postset.One
                If p1 Is p2 OrElse Not Removable(sel, p1) OrElse Not IsPlain(p2) OrElse p1.Postset.Count <> 1 OrElse AnyXor(p1.Preset) Then Continue For
                Return New PNMLNode() {t, p1, p2}
            Next
            Return Nothing
        End Function

        Protected Overrides Sub Reduce(ByVal m As PNMLNode())
            Dim t As PNMLTransition = DirectCast(m(0), PNMLTransition)
            Dim p1 As PNMLPlace = DirectCast(m(1), PNMLPlace), p2 As PNMLPlace = DirectCast(m(2), PNMLPlace)
            For Each u As PNMLTransition In p1.Preset
                Join(u, p2, "outflow")
            Next
            p2.Marking.AddBag(p1.Marking)
            t.Delete()
            p1.Delete()
        End Sub
    End Class

    ''' <summary>
    ''' An unmarked place p with •p = {t1}, p• = {t2}, •t2 = {p} and t1 ≠ t2: p and t2 go, t1 takes
    ''' over t2's output arcs.
    ''' </summary>
    Public Class FusionOfSeriesTransitions
        Inherits PNMLReductionRule

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each p As PNMLPlace In sel.Places
                If Not Removable(sel, p) OrElse p.Marking.Count > 0 OrElse p.Preset.Count <> 1 OrElse p.Postset.Count <> 1 Then Continue For
                Dim t1 As PNMLTransition = p.Preset.One, t2 As PNMLTransition = p.Postset.One
                If t1 Is t2 OrElse Not Removable(sel, t2) OrElse Not IsPlain(t1) OrElse t2.Preset.Count <> 1 Then Continue For
                Return New PNMLNode() {p, t1, t2}
            Next
            Return Nothing
        End Function

        Protected Overrides Sub Reduce(ByVal m As PNMLNode())
            Dim t1 As PNMLTransition = DirectCast(m(1), PNMLTransition), t2 As PNMLTransition = DirectCast(m(2), PNMLTransition)
            For Each r As PNMLRefOrPlace In t2.Postset
                Join(t1, r, "outflow")
            Next
            m(0).Delete()
            t2.Delete()
        End Sub
    End Class

    ''' <summary>
    ''' Two places with the same single input transition and the same single output transition: the
    ''' one with more tokens goes.
    ''' </summary>
    Public Class FusionOfParallelPlaces
        Inherits PNMLReductionRule

        Private Shared Function alone(ByVal p As PNMLPlace) As Boolean
            Return p.Preset.Count = 1 AndAlso p.Postset.Count = 1 AndAlso Not AnyXor(p.Preset) AndAlso Not AnyXor(p.Postset)
        End Function

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each p1 As PNMLPlace In sel.Places
                If Not Removable(sel, p1) OrElse Not alone(p1) Then Continue For
                For Each p2 As PNMLPlace In sel.Places
                    If p2 Is p1 OrElse Not Removable(sel, p2) OrElse Not alone(p2) Then Continue For
                    If p1.Preset.One IsNot p2.Preset.One OrElse p1.Postset.One IsNot p2.Postset.One Then Continue For
                    If p1.Marking.Count > p2.Marking.Count Then Return New PNMLNode() {p1}
                    Return New PNMLNode() {p2}
                Next
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Two transitions with the same single input place and the same single output place: one goes.
    ''' </summary>
    Public Class FusionOfParallelTransitions
        Inherits PNMLReductionRule

        Private Shared Function alone(ByVal t As PNMLTransition) As Boolean
            Return t.Preset.Count = 1 AndAlso t.Postset.Count = 1
        End Function

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each t1 As PNMLTransition In sel.Transitions
                If Not Removable(sel, t1) OrElse Not alone(t1) Then Continue For
                For Each t2 As PNMLTransition In sel.Transitions
                    If t2 Is t1 OrElse Not Removable(sel, t2) OrElse Not alone(t2) Then Continue For
                    If t1.Preset.One Is t2.Preset.One AndAlso t1.Postset.One Is t2.Postset.One Then Return New PNMLNode() {t2}
                Next
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A marked place whose only transition both takes a token from it and puts one back: it goes.
    ''' </summary>
    Public Class EliminationOfSelfLoopPlaces
        Inherits PNMLReductionRule

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each p As PNMLPlace In sel.Places
                If Removable(sel, p) AndAlso p.Marking.Count > 0 AndAlso p.CapacityFor IsNot Nothing AndAlso Not AnyXor(p.Preset) Then Return New PNMLNode() {p}
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A transition whose only place it both takes a token from and puts one back in: it goes.
    ''' </summary>
    Public Class EliminationOfSelfLoopTransitions
        Inherits PNMLReductionRule

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each t As PNMLTransition In sel.Transitions
                If Not Removable(sel, t) OrElse t.Preset.Count <> 1 OrElse t.Postset.Count <> 1 Then Continue For
                If t.Preset.One Is t.Postset.One Then Return New PNMLNode() {t}
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Murata's six rules, until none holds.
    ''' </summary>
    Public Class MurataRules
        Inherits PNMLRuleSet

        Public Sub New()
            MyBase.New(New FusionOfSeriesPlaces(), New FusionOfSeriesTransitions(), New FusionOfParallelPlaces(), _
                       New FusionOfParallelTransitions(), New EliminationOfSelfLoopPlaces(), New EliminationOfSelfLoopTransitions())
        End Sub
    End Class

End Namespace

Namespace Global.PNMLReductions.Berthelot

    ''' <summary>
    ''' Transitions with inflow, outflow and biflow arcs only.
    ''' </summary>
    Friend Module Channels
        Public Function OnlyChannels(ByVal t As PNMLTransition) As Boolean
            For Each a As PNMLTransPlaceArc In t.ConnectingArcs
                If Not PNMLTransPlaceArc.IsDirectedChannelType(a.FullType) Then Return False
            Next
            Return Not t.Deleted
        End Function
    End Module

    ''' <summary>
    ''' An AND transition with inputs that puts back exactly the tokens it takes: it goes.
    ''' </summary>
    Public Class IdentityTransition
        Inherits PNMLReductionRule

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each t As PNMLTransition In sel.Transitions
                If OnlyChannels(t) AndAlso Not t.IsXor AndAlso Not t.Preset.IsEmpty AndAlso t.PreRefBag.Equals(t.PostRefBag) Then Return New PNMLNode() {t}
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Two transitions of one kind (AND or XOR) that take and put the same tokens: one goes.
    ''' </summary>
    Public Class IdenticalTransition
        Inherits PNMLReductionRule

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            For Each t1 As PNMLTransition In sel.Transitions
                If Not OnlyChannels(t1) Then Continue For
                For Each t2 As PNMLTransition In sel.Transitions
                    If t2 Is t1 OrElse Not OnlyChannels(t2) OrElse t1.IsXor <> t2.IsXor Then Continue For
                    If t1.PreRefBag.Equals(t2.PreRefBag) AndAlso t1.PostRefBag.Equals(t2.PostRefBag) Then Return New PNMLNode() {t2}
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Class BerthelotRules
        Inherits PNMLRuleSet

        Public Sub New()
            MyBase.New(New IdentityTransition(), New IdenticalTransition())
        End Sub
    End Class

End Namespace

Namespace Global.PNMLWorkflow

    ''' <summary>
    ''' One reduction of a workflow net (one source place, one sink place) by Murata's rules or the
    ''' abstraction rule, which keeps its source and its sink. A sound, well-structured workflow
    ''' net ends as its source, one transition and its sink.
    ''' </summary>
    Public Class PNMLWorkflowReduction
        Inherits PNMLReductions.PNMLRuleSet

        Public Sub New()
            MyBase.New(New PNMLReductions.Murata.MurataRules(), New PNMLReductions.PNMLAbstractionRule())
        End Sub

        ''' <summary>
        ''' Keeps the source and the sink of the selection's net; False when it has not one of each.
        ''' </summary>
        Protected Overrides Function Holds(ByVal sel As IPNMLSelectionRO) As Boolean
            Dim sources As New ArrayList, sinks As New ArrayList
            For Each p As PNMLPlace In sel.Net.place
                If p.Preset.IsEmpty Then sources.Add(p)
                If p.Postset.IsEmpty Then sinks.Add(p)
            Next
            If sources.Count <> 1 OrElse sinks.Count <> 1 OrElse sources(0) Is sinks(0) Then Return False
            sources.AddRange(sinks)
            KeepPlaces(sources)
            Return True
        End Function


        Public Overrides Sub Apply(ByVal sel As IPNMLSelection)
            ApplyOnce(sel)
        End Sub
    End Class

    ''' <summary>
    ''' The workflow reductions until none holds.
    ''' </summary>
    Public Class PNMLWorkflowReduceAll
        Inherits PNMLWorkflowReduction

        Public Overrides Sub Apply(ByVal sel As IPNMLSelection)
            While ApplyOnce(sel)
            End While
        End Sub
    End Class

End Namespace
