Option Explicit On
Option Strict On

Imports System.Drawing
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNML
''' <summary>
''' Most often a PNMLTransition is a task.
''' Therefore "kind" => "task"
''' Tasks expect job tokens and always transform them by setting their TaskPlace to the target place
''' of tasks's sole output arc. This target place is called the task's "post-place",
''' and its distinguishing property is that it has the same name as the transition.
''' Typically a PNMLTransition has at least one input and one output to match.
''' If not, see the description of the Emitter and Collector properties.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PNMLTransition : Inherits PNMLProcess

    Private _form As String 'formatting option
    Private _possibleRoles As New PNMLRoles

    Private _isXor As Boolean
    Private _outputWeights As New PNMLRefOrPlaceWeightedSet
    ''' <summary>
    ''' Transition weight, cf. the last paragraph at
    ''' <see cref="PNML.PNMLRefOrPlaces.AnyFreeBinding(BindingNode, PNML.PNMLTransition, Boolean)">
    ''' PNML.PNMLRefOrPlaces.AnyFreeBinding</see>.
    ''' </summary>
    ''' <remarks></remarks>
    Private _weight As Double = 1

    Private _processingCostFixed As Double = 0
    Private _processingCostPerTimeUnit As Double = 0
    ''' <summary>
    ''' Processing time object.
    ''' </summary>
    ''' <remarks>Mean may be 0.</remarks>
    Private _processingTime As New GammaDistribution

    'Notifies observers whenever something changes.
    Private _changeObservatory As New Observatory

    Public Overrides ReadOnly Property kind() As String
        Get
            ' Emitter and collector are checked first, so an Xor or timed transition with only
            ' case-sensitive outputs reports "emitter", not "decision" or "task".
            If Me.IsEmitter Then Return "emitter"
            If Me.IsCollector Then Return "collector"
            If Me.IsXor Then Return "decision"
            If Me.IsTimed Then Return "task"

            Return "transition"
        End Get
    End Property

    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "tr"
        End Get
    End Property

    ''' <summary>
    ''' True if Role declarations are possible. If so, the strong binding rule applies.
    ''' A process can have either no roles or at least one role.
    ''' </summary>
    ''' <remarks>Is always True.</remarks>
    Public ReadOnly Property CanHaveLogic() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The data transformation the transition performs, as text.
    ''' </summary>
    Public Property Transformation() As String

    Public Property Form() As String
        Get
            Return _form
        End Get
        Set(ByVal value As String)
            _form = value
        End Set
    End Property

    Public ReadOnly Property PossibleRoles() As IPNMLRolesRO
        Get
            Return _possibleRoles
        End Get
    End Property

    Public Sub AddRole(ByVal role As PNMLRole)
        ' The Contains check keeps both sides of the role link in step and adds no duplicate.
        If Not _possibleRoles.Contains(role) Then
            _possibleRoles.Add(role)
            role.AddTransition(Me)
        End If
    End Sub

    Public Sub RemoveRole(ByVal role As PNMLRole)
        If _possibleRoles.Contains(role) Then
            _possibleRoles.Remove(role)
            role.RemoveTransition(Me)
        End If
    End Sub

    Public Sub ClearRoles()
        ' The loop runs over a clone because RemoveRole changes the collection being enumerated.
        For Each role As PNMLRole In PossibleRoles.Clone()
            RemoveRole(role)
        Next
    End Sub

    ''' <summary>
    ''' True if the transition can be performed only when it can remove a token from at least one of its "Task roles" places.
    ''' Task roles differ from "real" roles in that you are not allowed to select the actual role of a Task in the interest
    ''' of informative role usage statistics.
    ''' Transitions which are not Tasks may or may not have strong binding, there is no visual clue to hint at the possibility.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Always True.</remarks>
    Public ReadOnly Property CanHaveRoles() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Defined by negation. A transition with positive processing times or cost is timed.
    ''' A timed transistion is often called a task.
    ''' Setting this property to True with an untimed transition makes its mean processing time > 0.
    ''' Setting this property to False with a timed transition makes its mean processing time = 0.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsTimed() As Boolean
        Get
            ' Only processing time counts here; a transition with costs but zero mean and
            ' deviation is not timed.
            Return ProcessingTimeMean <> 0 OrElse _
            ProcessingTimeDeviation <> 0
        End Get
        Set(ByVal bValue As Boolean)
            ' The early return keeps an existing mean: setting True on a transition with mean 5
            ' leaves it at 5.
            If IsTimed = bValue Then
                Return
            End If

            If Not bValue Then
                ProcessingTimeMean = 0
                ProcessingTimeDeviation = 0
            Else
                ' The deviation is left as it is, which is 0 since the transition was untimed.
                ProcessingTimeMean = 1
            End If

        End Set
    End Property

    ''' <summary>
    ''' An emitter is a transition that has no case sensitive input place but has at least one case sensitive output place.
    ''' Emitters always produce at least one case token.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsEmitter() As Boolean
        Get
            Dim oPlace As PNMLPlace

            ' Inputs are checked first, so a transition with case-sensitive places on both sides
            ' is not an emitter. A transition with no arcs is not an emitter.
            For Each oPlace In Me.PreDerefBag
                If oPlace.IsCaseSensitive Then
                    Return False
                End If
            Next

            For Each oPlace In Me.PostDerefBag
                If oPlace.IsCaseSensitive Then
                    Return True
                End If
            Next

            'no case sensitive output place. 
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A transition is "mixed case" if it has both a case sensitive input place and a case insensitive one,
    ''' or a case sensitive output place and a case insensitive one.
    ''' In a binding situation that implies having more than one candidate non-terminal place.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsMixedCase() As Boolean
        Get
            Dim bHasCasedInput As Boolean = False
            Dim bHasCaselessInput As Boolean = False

            ' Inputs and outputs are judged separately. A cased input with only a caseless output
            ' is not mixed. A biflow arc counts on both sides.
            For Each TransPlaceArc As PNMLTransPlaceArc In InputArcs
                If TransPlaceArc.placeNode.MyPlace.IsCaseSensitive Then
                    bHasCasedInput = True
                Else
                    bHasCaselessInput = True
                End If

                If bHasCasedInput AndAlso bHasCaselessInput Then
                    Return True
                End If
            Next

            Dim bHasCasedOutput As Boolean = False
            Dim bHasCaselessOutput As Boolean = False

            For Each TransPlaceArc As PNMLTransPlaceArc In OutputArcs
                If TransPlaceArc.placeNode.MyPlace.IsCaseSensitive Then
                    bHasCasedOutput = True
                Else
                    bHasCaselessOutput = True
                End If

                If bHasCasedOutput AndAlso bHasCaselessOutput Then
                    Return True
                End If
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' A transition is a collector if it has no case sensitive output place and has at least one case sensitive input place.
    ''' Collectors must always consume all tokens from at least one case sensitive input place.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsCollector() As Boolean
        Get
            Dim Place As PNMLPlace

            ' Outputs are checked first, mirroring IsEmitter, so a transition with case-sensitive
            ' places on both sides is not a collector.
            For Each Place In Me.PostDerefBag
                If Place.IsCaseSensitive Then
                    Return False
                End If
            Next

            For Each Place In Me.PreDerefBag
                If Place.IsCaseSensitive Then
                    Return True
                End If
            Next

            'no case sensitive input place.
            Return False

        End Get
    End Property

    ''' <summary>
    ''' Some tasks does not need any "case" tokens to start. These "jobless tasks" include: emitters, collectors,
    ''' transitions without any input, and XOR-Split tasks having only case sensitive input places.
    ''' This function checks whether a given transition is a "jobless task".
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MayHaveUncasedJobs() As Boolean
        Get
            Dim presetPlaces As IPNMLRefOrPlacesRO = Me.Preset
            ' With no inputs, an emitter returns False and any other input-less transition returns
            ' True.
            If presetPlaces.IsEmpty Then Return Not Me.IsEmitter

            If Not Me.IsXor Then
                ' A non-Xor transition qualifies only if every preset place is case-insensitive.
                For Each TP As PNMLRefOrPlace In presetPlaces
                    If TP.MyPlace.IsCaseSensitive Then
                        Return False
                    End If
                Next
                Return True
            Else
                ' An Xor transition qualifies as soon as one preset place is case-insensitive.
                For Each TP As PNMLRefOrPlace In presetPlaces
                    If Not TP.MyPlace.IsCaseSensitive Then
                        Return True
                    End If
                Next
                Return False
            End If
        End Get
    End Property

    Public Property IsXor() As Boolean
        Get
            Return _isXor
        End Get
        Set(ByVal bValue As Boolean)
            _isXor = bValue
        End Set
    End Property

    ''' <summary>
    ''' How the transition fires: AND consumes from all inputs and produces into all outputs, XOR
    ''' from one input into one output. The same choice as IsXor.
    ''' </summary>
    Public Enum e_firingSemantics
        andSem
        xorSem
    End Enum

    Public Property firingSemantics() As e_firingSemantics
        Get
            If _isXor Then Return e_firingSemantics.xorSem
            Return e_firingSemantics.andSem
        End Get
        Set(ByVal value As e_firingSemantics)
            _isXor = (value = e_firingSemantics.xorSem)
        End Set
    End Property

    Public ReadOnly Property CanHaveSpecialArcs() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Enforces some consistency rules that apply to PNMLTransitions:
    ''' PNMLTransitions have processing time if and only if they can have processing time. Similar for cost.
    ''' Output weights are nonzero only on NonXorTransitions.
    ''' PNMLTransitions can have a (possibly default) role only if they have processing time.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnforceConstraints()
        ' CanHaveCost, CanHaveTime, CanHaveRoles and CanHaveSpecialArcs all return True, so only
        ' this step alters state.
        If Not IsXor Then _outputWeights.Clear()
        If Not CanHaveCost Then
            _processingCostFixed = 0 : _processingCostPerTimeUnit = 0
        End If
        If Not CanHaveTime Then IsTimed = False
        If Not CanHaveRoles Then ClearRoles()
        If Not CanHaveSpecialArcs Then
            ' The loop runs over a clone because Delete removes arcs from ConnectingArcs. Only
            ' inflow and outflow arcs are kept; biflow and other types are deleted.
            For Each array As PNMLTransPlaceArc In ConnectingArcs.Clone()
                Select Case array.FullType
                    Case "inflow"
                    Case "outflow"
                    Case Else
                        array.Delete()
                End Select
            Next
        End If
    End Sub

    Public Sub New(ByVal isXor As Boolean, ByVal center As Point, ByVal size As Size, _
                   ByVal parent As PNMLNet)

        MyBase.New(center, size, parent)

        Me.IsXor = isXor
        ' A new transition starts untimed, with mean and deviation 0.
        _processingTime.Mean = 0 : _processingTime.Deviation = 0
        ' EnforceConstraints runs on each signalContentChange, which the cost setters and the mean
        ' setter raise but the deviation setter does not.
        _changeObservatory.OnChange(AddressOf Me.EnforceConstraints)
    End Sub

    Public Sub New(ByVal isXor As Boolean, ByVal center As Point, ByVal size As Size, _
                   ByVal parent As PNMLNet, ByVal Id As String)

        MyBase.New(center, size, parent, Id)

        Me.IsXor = isXor
        ' Unlike the other constructor, the processing time keeps the distribution's own initial
        ' values.
        _changeObservatory.OnChange(AddressOf Me.EnforceConstraints)
    End Sub

    ''' <summary>
    ''' Delete this transition and its connecting arcs, then perform other cleanup:
    ''' notify the game state that the transitions's marking is deleted.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Delete()
        ' The marking is cleared before the base deletion removes the transition and its arcs.
        Me.Document.GameState.TransitionMarking.Clear(Me)
        MyBase.Delete()
    End Sub

    Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
        visitor.visitTransition(Me)
    End Sub

    ''' <summary>
    ''' Copies the weight of the output arcs going toward non-terminal places.
    ''' Note that the weights are relative and must be normalized with respect to the
    ''' TotalOutputWeight property before use.
    ''' </summary>
    ''' <param name="old2new">Binds original net elements to their copies.</param>
    ''' <remarks></remarks>
    Public Sub CopyOutputWeightsTo(ByVal old2new As PNMLNetElementBijection)
        If Me.IsXor Then
            Dim target As PNMLTransition
            Try
                ' Returns without copying if the mapped element cannot be cast to a
                ' PNMLTransition.
                target = CType(old2new.Of(Me), PNMLTransition)
            Catch
                Return
            End Try
            With target
                For Each output As PNMLRefOrPlace In Me.Postset
                    ' Each output is copied first so old2new.Of(output) has a counterpart to
                    ' receive the weight.
                    output.CopyToUsing(.Container, old2new)
                    ' The weight is read through OutputWeight, so an unset weight is copied as 1.
                    .SetOutputWeight(CType(old2new.Of(output), PNMLRefOrPlace), Me.OutputWeight(output))
                Next
            End With
        End If

    End Sub

    Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As PNMLNetElementBijection)
        ' Stops if this transition was already copied, or if it is itself a copy, so repeated or
        ' recursive copy calls make no duplicates.
        If Not old2new.Of(Me) Is Nothing Then Return
        If Not old2new.Original(Me) Is Nothing Then Return

        Dim copy As New PNMLTransition(Me.IsXor, Me.Center, Me.Dimension, net)
        With copy
            ' The mapping is registered before the roles are copied, so a role copy that reaches
            ' back to this transition finds the existing copy.
            old2new.SetOf(Me, copy)
            .Name = Me.Name : .Description = Me.Description
            .Form = Me.Form
            For Each role As PNMLRole In Me.PossibleRoles
                role.CopyToUsing(net, old2new)
                ' Roles are added directly rather than through AddRole, so role.AddTransition is
                ' not called on the copied roles here.
                ._possibleRoles.Add(CType(old2new.Of(role), PNMLRole))
            Next

            ' Output weights are not copied here; CopyOutputWeightsTo does that once the outputs
            ' have counterparts.
            .Weight = Me.Weight
            .ProcessingCostFixed = Me.ProcessingCostFixed : .ProcessingCostPerTimeUnit = Me.ProcessingCostPerTimeUnit
            .ProcessingTimeMean = Me.ProcessingTimeMean : .ProcessingTimeDeviation = Me.ProcessingTimeDeviation
        End With
    End Sub

    Public Overrides ReadOnly Property InputArcsWithVirtual() As IPNMLArcsCountableRO
        Get
            Dim arcs As New PNMLArcs
            For Each arc As PNMLTransPlaceArc In Me.InputArcs
                arcs.Add(arc)
            Next
            Return arcs
        End Get
    End Property

    Public Overrides ReadOnly Property OutputArcsWithVirtual() As IPNMLArcsCountableRO
        Get
            Dim arcs As New PNMLArcs
            For Each arc As PNMLTransPlaceArc In Me.OutputArcs
                arcs.Add(arc)
            Next
            Return arcs
        End Get
    End Property

    Public ReadOnly Property InputArcs() As IPNMLTransPlaceArcEnumerable
        Get
            Dim result As New PNMLTransPlaceArcs

            ' Biflow arcs appear in both InputArcs and OutputArcs.
            result.AddRange(Me.ConnectingArcsFor("inflow"))
            result.AddRange(Me.ConnectingArcsFor("biflow"))

            Return result
        End Get
    End Property

    Public ReadOnly Property OutputArcs() As IPNMLTransPlaceArcEnumerable
        Get
            Dim result As New PNMLTransPlaceArcs

            result.AddRange(Me.ConnectingArcsFor("outflow"))
            result.AddRange(Me.ConnectingArcsFor("biflow"))

            Return result
        End Get
    End Property

    Public Function AdjacentRefOrPlaces(ByVal arcType As String) As Collections.IPNMLRefOrPlacesRO
        Dim result As New PNMLRefOrPlaces

        For Each arc As PNMLTransPlaceArc In Me.ConnectingArcsFor(arcType)
            Dim TP As PNMLRefOrPlace
            TP = arc.placeNode
            ' Arcs without a place node are skipped.
            If TP IsNot Nothing Then result.Add(TP)
        Next
        Return result
    End Function

    Public ReadOnly Property PreRefBag() As Collections.IPNMLRefOrPlaceBagRO
        Get
            Dim result As New PNMLRefOrPlaceBag

            For Each TPArc As PNMLTransPlaceArc In Me.ConnectingArcs
                ' Counts add up over arcs to the same node: two arcs consuming 2 tokens each give
                ' 4. Output arcs also write entries, with their consumed count.
                result.SetCount(TPArc.placeNode, result.Count(TPArc.placeNode) + TPArc.NrTokensConsumed)
            Next

            Return result
        End Get
    End Property

    Public ReadOnly Property PostRefBag() As Collections.IPNMLRefOrPlaceBagRO
        Get
            Dim result As New PNMLRefOrPlaceBag

            For Each TPArc As PNMLTransPlaceArc In Me.ConnectingArcs
                result.SetCount(TPArc.placeNode, result.Count(TPArc.placeNode) + TPArc.NrTokensProduced)
            Next

            Return result
        End Get
    End Property

    Public ReadOnly Property PreDerefBag() As Collections.IPNMLPlaceBagRO
        Get
            Dim result As New PNMLPlaceBag

            For Each TPArc As PNMLTransPlaceArc In Me.ConnectingArcs
                ' Every connecting arc sets a count here, but the bag keeps no zero counts, so a
                ' place reached only by arcs consuming 0 tokens is absent, as in PostDerefBag.
                result.SetCount(TPArc.placeNode.MyPlace, result.Count(TPArc.placeNode.MyPlace) + TPArc.NrTokensConsumed)
            Next

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns the predecessors. The predecessor places are references or actual places.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Preset() As Collections.IPNMLRefOrPlacesCountableRO
        Get
            Dim result As New PNMLRefOrPlaces

            result.AddRange(Me.AdjacentRefOrPlaces("inflow"))
            result.AddRange(Me.AdjacentRefOrPlaces("biflow"))

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Here the predecessor places are de-refed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PreDerefSet() As Collections.IPNMLPlacesCountableRO
        Get
            Dim result As New PNMLPlaces

            For Each arc As PNMLTransPlaceArc In Me.InputArcs
                result.Add(arc.placeNode.MyPlace)
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property PostDerefBag() As Collections.IPNMLPlaceBagRO
        Get
            Dim result As New PNMLPlaceBag
            Dim count As Integer

            For Each TPArc As PNMLTransPlaceArc In Me.ConnectingArcs
                ' Only positive counts are stored, so a place reached only by arcs producing 0
                ' tokens is absent. Refs resolve to their place, so a ref producing 1 and a direct
                ' arc producing 2 give that place 3.
                count = result.Count(TPArc.placeNode.MyPlace) + TPArc.NrTokensProduced
                If count > 0 Then
                    result.SetCount(TPArc.placeNode.MyPlace, count)
                End If
            Next

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns the successors.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Postset() As Collections.IPNMLRefOrPlacesCountableRO
        Get
            Dim result As New PNMLRefOrPlaces

            result.AddRange(Me.AdjacentRefOrPlaces("outflow"))
            result.AddRange(Me.AdjacentRefOrPlaces("biflow"))

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Here the successor places are de-refed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PostDerefSet() As Collections.IPNMLPlacesCountableRO
        Get
            Dim result As New PNMLPlaces

            For Each arc As PNMLTransPlaceArc In Me.OutputArcs
                result.Add(arc.placeNode.MyPlace)
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The routing weights are destined to any candidate free binding. This makes sense: they do not apply to a token that was placed by role name.
    ''' E.g., if A→{B,C,D} and all three outputs are unspecified, then you can just assign equal weight to each resulting binding.
    ''' But if A(x)→{B(x+3),C(x-1),D(x*0.5)} then that's another story. In particular, the case A(y)→{B(y+3),C(y-1),D(y*0.5)} would imply
    ''' setting the weight to the number of bindings of A(y), then dividing that by 3 -- one time for each output.
    ''' </summary>
    ''' <param name="refOrPlace">Must be a successor, or Ex.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The default output weight is 1. Assigning it here is a hack for newly created PNMLTransitions.
    ''' </remarks>
    Public Function OutputWeight(ByVal refOrPlace As PNMLRefOrPlace) As Double
        If Not Me.Postset.Contains(refOrPlace) Then
            ' Recording 0 for a non-successor means a place that was disconnected stops carrying
            ' its old weight.
            _outputWeights.SetWeight(refOrPlace, 0)
            Return 0
        End If

        ' This read has side effects. On a non-Xor transition it wipes the whole weight table, so
        ' every successor reads back as 1 and no weight set earlier survives the next read.
        If Not Me.IsXor Then _outputWeights.Clear()

        ' An unset weight becomes 1 on first read. For an Xor transition with outputs weighted 2
        ' and unset, the result is 2 and 1.
        If _outputWeights.Weight(refOrPlace) = 0 Then _outputWeights.SetWeight(refOrPlace, 1)

        Return _outputWeights.Weight(refOrPlace)
    End Function

    ''' <summary>
    ''' An XorTransition's routing weights (used as multipliers) for each of its outputs can be recalculated when a new output output is added:
    ''' see ConnectByArc and XorTransition.SetOutputWeight.
    ''' SetOutputWeight works only if refOrPlace is a successor (or if refOrPlace is "Ex"). For outputless transitions this implies that
    ''' OutputWeight always = 0.
    ''' In general, for an XorTransition (if Me.CanHavePerOutputWeights) we must always have:
    ''' Me.size = Me.Postset.Count AndAlso For rP In Me.Postset: Me.outputWeights.Weight(rP) = _weight
    ''' </summary>
    ''' <param name="refOrPlace">Must be a successor, or Ex.</param>
    ''' <param name="newWeight"></param>
    ''' <remarks>For non Xor transitions the weights are not accessible.</remarks>
    Public Sub SetOutputWeight(ByVal refOrPlace As PNMLRefOrPlace, ByVal newWeight As Double)
        ' Zero and negative weights are ignored silently, so a successor's weight can never be
        ' brought to 0 through this method.
        If newWeight <= 0 Then Return
        If Not Me.Postset.Contains(refOrPlace) Then Return

        ' The comparison calls OutputWeight first, which may clear the table or store a default 1
        ' before the new value is written.
        If newWeight <> Me.OutputWeight(refOrPlace) Then _outputWeights.SetWeight(refOrPlace, newWeight)
    End Sub

    Public ReadOnly Property TotalOutputWeight() As Double
        Get
            ' The sum covers successors only. Weights 2, 1 and unset give 2 + 1 + 1 = 4, so the
            ' first output is drawn with probability 2/4.
            Dim result As Double = 0
            For Each rP As PNMLRefOrPlace In Me.Postset
                If Me.OutputWeight(rP) = 0 Then Me.SetOutputWeight(rP, 1)
                result += Me.OutputWeight(rP)
            Next
            Return result
        End Get
    End Property

    Public Function AnyOutput(ByVal gen As IUniform01RandomGenerator) As PNMLRefOrPlace
        ' The weighted draw is used only for an Xor transition whose table already has entries.
        ' The TotalOutputWeight call in the test also stores the default 1 for every successor
        ' before the draw. Otherwise any successor is drawn by Postset.Any. A place that is no
        ' longer a successor, its arc deleted or turned around, first loses its weight.
        Dim weighted As New PNMLRefOrPlaces
        weighted.AddRange(_outputWeights)
        For Each rP As PNMLRefOrPlace In weighted
            If Not Me.Postset.Contains(rP) Then _outputWeights.SetWeight(rP, 0)
        Next
        If _outputWeights IsNot Nothing AndAlso Not _outputWeights.IsEmpty AndAlso _
            Me.IsXor AndAlso (Not Me.TotalOutputWeight = 0) Then Return _outputWeights.Any(gen)

        Return Me.Postset.Any(gen)
    End Function

    ''' <summary>
    ''' Transition weight, cf. the last paragraph at
    ''' <see cref="PNML.PNMLRefOrPlaces.AnyFreeBinding(BindingNode, PNML.PNMLTransition, Boolean)">
    ''' PNML.PNMLRefOrPlaces.AnyFreeBinding</see>.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Weight() As Double
        Get
            Return _weight
        End Get
        Set(ByVal wt As Double)
            ' Zero and negative values are ignored silently, so the weight stays positive; it
            ' starts at 1.
            If wt > 0 Then _weight = wt
        End Set
    End Property

    ''' <summary>
    ''' PNMLTransitions have a linearly increasing cost function: Cost = FixedCost + UnitCost*ProcessingTime.
    ''' </summary>
    ''' <param name="job">A job already placed by the engine in this PNMLTransition's task place.</param>
    ''' <returns></returns>
    ''' <remarks>Activity cost processing charge. Restriction: Job processing time >= 0.
    ''' <para>In the general case, changing the mean processing time should not change
    ''' the Job.ProcessingTime values, because that would negate any possibility to
    ''' set job specific mean processing times and variations. ProcessingTimes changes with SetProcessingTime.
    ''' Changing the mean processing time and deviation of a transition should change the processing time only
    ''' for jobs for which the engine has not predefined the ProcessingTime.</para>
    ''' <para>However special UI may permit changing the mean and deviation globally
    ''' for all tasks, overriding any predefined specific values:
    ''' 1) modify all processing time values in the config file, then 
    ''' 2) allow setting all future times to the mean proc. time value at the time the net edit is terminated</para>.
    ''' </remarks>
    Public Function ProcessingCost(ByVal job As PNMLJob) As Double
        Return ProcessingCost(job, job.ProcessingTime)
    End Function

    ''' <summary>
    ''' The cost of job when it takes processingTime.
    ''' </summary>
    Public Function ProcessingCost(ByVal job As PNMLJob, ByVal processingTime As Double) As Double
        Try
            ' The cost is fixed plus rate times time: fixed 10, rate 2.5 and time 4 give 20.
            ProcessingCost = Me.ProcessingCostFixed + Me.ProcessingCostPerTimeUnit * processingTime
        Catch ex As OverflowException
            ProcessingCost = System.Double.PositiveInfinity
        End Try
    End Function

    ''' <summary>
    ''' The cost function is fixedCost + variableCost(processingTime), where variableCost
    ''' linearly increases with processingTime.
    ''' ExampleNets may not specify fixed cost.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProcessingCostFixed() As Double
        Get
            If Not Me.CanHaveCost Then _processingCostFixed = 0
            Return _processingCostFixed
        End Get
        Set(ByVal value As Double)
            ' An unchanged value returns early, so no change notification is raised.
            If _processingCostFixed = value Then Return
            _processingCostFixed = value
            signalContentChange()
        End Set
    End Property

    ''' <summary>
    ''' The cost function is fixedCost + variableCost(processingTime), where variableCost
    ''' linearly increases with processingTime.
    ''' ExampleNets may not specify cost per time unit.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProcessingCostPerTimeUnit() As Double
        Get
            If Not Me.CanHaveCost Then _processingCostPerTimeUnit = 0
            Return _processingCostPerTimeUnit
        End Get
        Set(ByVal value As Double)
            If _processingCostPerTimeUnit = value Then Return
            _processingCostPerTimeUnit = value
            signalContentChange()
        End Set
    End Property

    ''' <summary>
    ''' Returns True if PNMLTransitions can have costs. If False, then ProcessingCostFixed and
    ''' ProcessingCostPerTimeUnit are both 0, and cannot be set to other values.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanHaveCost() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns new processing time sample.
    ''' </summary>
    ''' <returns>Processing time.</returns>
    ''' <remarks></remarks>
    ''' <summary>
    ''' The time job takes: its own when the engine set one, else a new sample.
    ''' </summary>
    Public Function ProcessingTime(ByVal job As PNMLJob, ByVal gen As IUniform01RandomGenerator) As Double
        If job IsNot Nothing AndAlso job.ProcessingTime > 0 Then Return job.ProcessingTime
        Return ProcessingTime(gen)
    End Function

    Public Function ProcessingTime(ByVal gen As IUniform01RandomGenerator) As Double
        ' Each call draws a fresh sample, so repeated calls for one job differ unless the caller
        ' stores the result.
        Return _processingTime.Random(gen)
    End Function

    Public Property ProcessingTimeMean() As Double
        Get
            Return _processingTime.Mean
        End Get
        Set(ByVal timeValue As Double)
            ' Setting the mean signals a change, which runs EnforceConstraints.
            _processingTime.Mean = timeValue
            signalContentChange()
        End Set
    End Property

    Public Property ProcessingTimeDeviation() As Double
        Get
            Return _processingTime.Deviation
        End Get
        Set(ByVal timeValue As Double)
            _processingTime.Deviation = timeValue
        End Set
    End Property

    ''' <summary>
    ''' If timeless nets are allowed, 
    ''' returns 0 to indicate that all tasks appear to be timeless.
    ''' Otherwise retrieves the mean processing time value.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApparentProcessingTimeMean() As Double
        Get
            ' The feature flag only hides times for display; the stored mean is kept and still
            ' used by ProcessingTime.
            If Not Me.CanHaveTime OrElse _
            DefaultConfiguration.Features.NetsAppearTimeless.Value Then Return 0

            Return _processingTime.Mean
        End Get
    End Property


    ''' <summary>
    ''' If timeless nets are allowed, returns
    ''' 0 to indicate that all tasks appear to be timeless.
    ''' Otherwise retrieves the deviation value.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApparentProcessingTimeDeviation() As Double
        Get
            If Not Me.CanHaveTime Or DefaultConfiguration.Features.NetsAppearTimeless.Value Then
                Return 0
            End If
            Return _processingTime.Deviation
        End Get
    End Property

    ''' <summary>
    ''' Returns True if PNMLTransitions can have processing times.
    ''' If False, then their mean processing time and deviation are 0 and cannot be set to other values.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Always True.</remarks>
    Public ReadOnly Property CanHaveTime() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub signalContentChange()
        ' A Static local in an instance method is per instance, so the guard blocks only reentry
        ' on this transition. It matters because EnforceConstraints may set IsTimed, whose mean
        ' setter signals again.
        Static isActive As Boolean = False
        If isActive Then Return

        'This flag prevents recursion and reentrance.
        isActive = True

        _changeObservatory.Notify()

        isActive = False
    End Sub

End Class
End Namespace
