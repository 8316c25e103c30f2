Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

''' <summary>
''' This class is the game animator
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PNMLGame
    ''' <summary>
    ''' This instance of PNMLUtilities.RandomGenerator is used to generate all random values needed to run the simualtion
    ''' </summary>
    ''' <remarks>Each time it is used, it can optionally do Seed initialization, check {PNMLUtilities.SeedableUniform01RandomGenerator documentation.}</remarks>
    Private _rndGen As ISeedableUniform01RandomGenerator = New SeedableUniform01RandomGenerator 'the randomization generator in the seed based mode, so its this way of generating the sequence can be repeats in the future
    ''' <summary>
    ''' This is a random generator used in the token game instance. In the situations that do not require "seed-based" reproducibility,
    ''' and are run-time based decisions, this is the generator to be used
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property randomGenerator() As IUniform01RandomGenerator
        Get
            ' This is the same object as _rndGen, so draws made through it also advance the seeded
            ' sequence.
            Return _rndGen
        End Get
    End Property

    ''' <summary>
    ''' Resets the random generator to a fixed seed
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetRandomGeneratorToFixed()
        ' All random choices in this class, and processing times, draw from _rndGen, so this one
        ' seed governs the actor, case, place and target choices.
        Me._rndGen.Seed = 0
    End Sub

    ''' <summary>
    ''' This is the state of the net in the engine
    ''' </summary>
    ''' <remarks></remarks>
    Private _state As PNMLGameState
    ''' <summary>
    ''' Returns the state of the net in the engine. It can be imported, exported, set to initial, etc.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property State() As PNMLGameState
        Get
            Return Me._state
        End Get
    End Property

    ''' <summary>
    ''' Constructor for the Game object, using a state of the net
    ''' </summary>
    ''' <param name="gs"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal gs As PNMLGameState)
        Me._state = gs
    End Sub

    ''' <summary>
    ''' Fires all enabled transitions at the beginning of the run. These transitions do not have incoming arcs or references,
    ''' so they always can fire in order to provide marking for the rest of the net
    ''' </summary>
    ''' <remarks>
    ''' When all enabled transitions "start", then the engine executes these transitions by <see cref="ForceAllFinishedJobs"/>()
    ''' </remarks>
    Public Sub InitializeRun()
        ' In timeless mode nothing is started and no finished jobs are forced.
        If DefaultConfiguration.Features.NetsAppearTimeless.Value Then Exit Sub
        For Each t As PNMLTransition In Me.State.AllTransitions
            If t.IsTimed Then
                ' Only transitions with an empty PreRefBag and no roles are started here; they
                ' need neither tokens nor an actor.
                If t.PreRefBag.IsEmpty AndAlso t.PossibleRoles.IsEmpty Then
                    ' A transition with production already due at exactly Now is skipped, so a
                    ' second call at the same time does not start another job.
                    If Me.State.transitionMarking.NextProductionTimeFor(t) <> Me.State.Now Then
                        Dim job As PNMLJob = Me.jobFor(t, New PNMLPlaceMarking, Nothing)
                        ' A processing time of 0 makes the job due at Now, so the
                        ' ForceAllFinishedJobs call below produces its tokens within this same
                        ' call. This path does not go through the one-job check in consumptionOf.
                        Me.startJob(t, job, 0)

                    End If

                End If

            End If

        Next
        Me.ForceAllFinishedJobs()
    End Sub

    ''' <summary>
    ''' This is the preference for firing which says that if there are various concession situations for a transition, 
    ''' they will try to fire first the situation that contains input tokens that are the most "advanced" in the input, so the net is empited
    ''' </summary>
    ''' <remarks>In the case of multiple input tokens destined for a transition, this new behavior promotes the 
    ''' "end of token life" and follows, FIFO order. 
    ''' This property by default is true, making the net containing conflict to have meaningful token game effects for randomization purposes
    ''' </remarks>
    Private _consumptionIsFifo As Boolean = True
    ''' <summary>
    ''' Obtain flag indicating how the consumption order is done among transitions at a given time
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConsumptionIsFifo() As Boolean
        Get
            Return Me._consumptionIsFifo
        End Get
        Set(ByVal value As Boolean)
            Me._consumptionIsFifo = value
        End Set
    End Property


    ''' <summary>
    ''' Class to hold observers of pnml job firings, which are used in order to give more visualization information based on real time
    ''' </summary>
    ''' <remarks>Job observers will be triggered when a a job fires. 
    ''' These events will be called for all enabled transitions </remarks>
    Private Class PNMLJobObservers
        Implements System.Collections.IEnumerable
        ''' <summary>
        ''' Unordered storage for observers
        ''' </summary>
        ''' <remarks>Observers should be held ONLY inside Add, Remove and Notify methods</remarks>
        Private _observers As New ArrayList
        ''' <summary>
        ''' Adds the observer if it is not present
        ''' </summary>
        ''' <param name="obs">The observer to be added</param>
        ''' <remarks></remarks>
        Public Sub AddUnlessPresent(ByVal obs As PNMLJobObserverDelegate)
            ' Delegates compare equal by target and method, so registering the same handler twice
            ' keeps one entry, and it is called once per event.
            If Not Me._observers.Contains(obs) Then
                Me._observers.Add(obs)
            End If
        End Sub
        ''' <summary>
        ''' Removes the observer in case it is present
        ''' </summary>
        ''' <param name="obs">The observer which needs to be removed</param>
        ''' <remarks></remarks>
        Public Sub RemoveIfPresent(ByVal obs As PNMLJobObserverDelegate)
            If Me._observers.Contains(obs) Then
                Me._observers.Remove(obs)
            End If
        End Sub

        ''' <summary>
        ''' Notifies the observers that a job was fired
        ''' </summary>
        ''' <param name="job">The job that was fired</param>
        ''' <param name="trans">The transition that was fired</param>
        ''' <param name="processingTime">The time it took to process the job</param>
        ''' <remarks>We can not notify them while iterating over them, in case they change the list to iterate </remarks>
        Public Shadows Sub Notify(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal processingTime As Double)
            ' The copy lets an observer add or remove observers inside its callback. A change
            ' takes effect from the next notification, so an observer removed mid-round may still
            ' be called in this round.
            Dim copy As New ArrayList
            '' We can not notify them while iterating over them, in case they change the list to iterate 
            For Each o As PNMLJobObserverDelegate In Me._observers
                copy.Add(o)
            Next
            For Each o As PNMLJobObserverDelegate In copy
                o.Invoke(job, trans, processingTime)
            Next
        End Sub
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Dim copy As New ArrayList
            '' We can not notify them while iterating over them, in case they change the list to iterate 
            For Each o As PNMLJobObserverDelegate In Me._observers
                copy.Add(o)
            Next
            ' Enumeration also works on a snapshot, so callers may change the list while
            ' iterating.
            Return copy.GetEnumerator()
        End Function
    End Class
    ''' <summary>
    ''' The observers to the consumptions of jobs
    ''' </summary>
    ''' <remarks>Notification are done AFTER the jobs are added to the state</remarks>
    Private _consumptionObservers As New PNMLJobObservers
    ''' <summary>
    ''' Starts providing events about the consumption of jobs, in the time
    ''' </summary>
    ''' <param name="obs">The oberve that observes the consumption</param>
    ''' <remarks>Consumption starts after <see cref="PNMLGame.InitializeRun">initialization</see> 
    ''' (Refer to remark in the class for complete explanation)
    ''' <example>Add observer in order to impress the user with firing evidence
    ''' <code>Dim game as New PNMLGame(new PNMLGameState(some net, false))
    ''' 'Add some observers here
    ''' Labo.ConsumeJob(job, transition, time)
    ''' Game.ForceAllFinishedJobs()
    ''' Game.TryToProduce(transition, Nothing)
    ''' Labo.ProduceJob(job, transition, time)
    ''' </code></example>
    ''' </remarks>
    Public Sub OnConsumption(ByVal obs As PNMLJobObserverDelegate)
        Me._consumptionObservers.AddUnlessPresent(obs)
    End Sub
    ''' <summary>
    ''' Removes consumption observers
    ''' </summary>
    ''' <param name="obs"></param>
    ''' <remarks>Stops the observer from receiving any more consumption events</remarks>
    Public Sub OnConsumptionDont(ByVal obs As PNMLJobObserverDelegate)
        Me._consumptionObservers.RemoveIfPresent(obs)
    End Sub
    ''' <summary>
    '''  The observers to the productuction of jobs
    ''' </summary>
    ''' <remarks>Notification are done AFTER the jobs are removed from the state</remarks>
    Private _productionObservers As New PNMLJobObservers
    ''' <summary>
    ''' Starts providing events about the production of jobs, in the time
    ''' </summary>
    ''' <param name="obs">The oberve that observes the production</param>
    ''' <remarks>Production starts after <see cref="PNMLGame.InitializeRun">initialization</see> 
    ''' (Refer to remark in the class for complete explanation)
    ''' <example>Add observer in order to impress the user with firing evidence
    ''' <code>Dim game as New PNMLGame(new PNMLGameState(some net, false))
    ''' 'Add some observers here
    ''' Labo.ConsumeJob(job, transition, time)
    ''' Game.ForceAllFinishedJobs()
    ''' Game.TryToProduce(transition, Nothing)
    ''' Labo.ProduceJob(job, transition, time)
    ''' </code></example>
    ''' </remarks>
    Public Sub OnProduction(ByVal obs As PNMLJobObserverDelegate)
        Me._productionObservers.AddUnlessPresent(obs)
    End Sub
    Public Sub OnProductionDont(ByVal obs As PNMLJobObserverDelegate)
        Me._productionObservers.RemoveIfPresent(obs)
    End Sub


#Region "Possible Actors"
    ''' <summary>
    ''' Obtains any available actor for a requirement transition
    ''' </summary>
    ''' <param name="trans">The transition for which the actor is available</param>
    ''' <returns>Any actor that has the required role, or nothing (null)</returns>
    ''' <remarks>If the actor is available, return it. If no actor satisfies the constraint, return nothing</remarks>
    Default Public ReadOnly Property AnyAvailableActorFor(ByVal trans As PNMLTransition) As IPNMLActor
        Get
            ' Nothing here means that no role is required, not that no actor is free.
            ' consumptionOf tests PossibleRoles first to tell the two apart.
            If trans.PossibleRoles.IsEmpty Then Return Nothing

            Dim tActors As New PNMLIActors

            For Each rol As PNMLRole In trans.PossibleRoles
                For Each actor As IPNMLActor In rol.Actors
                    If Me.State.transitionMarking.ActorIsAvailable(actor) Then tActors.Add(actor)
                Next
            Next
            If tActors.IsEmpty Then Return Nothing

            ' Every call draws from the shared generator, and consumptionOf calls this. Merely
            ' asking whether something can consume therefore advances the random sequence and
            ' changes later choices.
            Return tActors.Any(Me.randomGenerator)
        End Get
    End Property
    ''' <summary>
    ''' Obtains any available actor for a requirement role
    ''' </summary>
    ''' <param name="role">The role of which availability is desired</param>
    ''' <returns>Any actor that has the required role, or nothing (null)</returns>
    Default Public ReadOnly Property AnyAvailableActorFor(ByVal role As PNMLRole) As IPNMLActor
        Get
            If role Is Nothing Then Return Nothing
            Dim actors As New PNMLIActors
            For Each e As IPNMLActor In role.Actors
                If Me.State.transitionMarking.ActorIsAvailable(e) Then
                    actors.Add(e)
                End If
            Next
            If actors.IsEmpty Then Return Nothing
            Return actors.Any(Me.randomGenerator)
        End Get

    End Property
#End Region
#Region "What can fire"
    ''' <summary>
    ''' Provides information about whether anything can be consumed
    ''' </summary>
    ''' <value></value>
    ''' <returns>True of false if it is not possible to consume</returns>
    ''' <remarks></remarks>
    Private ReadOnly Property CanConsume() As Boolean
        Get
            ' Goes through AnyConsumptiveTransition, which computes every transition's consumption
            ' and draws from the generator even though only a Boolean is needed.
            Return Not (Me.AnyConsumptiveTransition Is Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Provides the information about whether anything can be produced, taking into account the state
    ''' </summary>
    ''' <value></value>
    ''' <returns>True of false if it is not possible to consume</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanProduce() As Boolean
        Get
            ' True when the earliest pending job is due at or before Now.
            Return Me.State.transitionMarking.NextProductionTime <= Me.State.Now
        End Get
    End Property
    ''' <summary>
    ''' Can anything be done with this state of net
    ''' </summary>
    ''' <value></value>
    ''' <returns>True for yes, false for no</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanAdvance() As Boolean
        Get
            ' Could consume immediately.
            If Me.CanConsume Then Return True
            ' Could produce or get money.
            If Me.CanProduce Then Return True
            ' Could wait next production.
            Return Not Double.IsPositiveInfinity(Me.State.transitionMarking.NextProductionTime)
        End Get
    End Property
    ''' <summary>
    ''' Returns the transitions that have a consumption
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property consumptiveTransitions() As PNML.Collections.IPNMLTransitionsRO
        Get
            Dim result As New PNML.Collections.PNMLTransitions
            For Each t As PNMLTransition In Me.State.AllTransitions
                If Not (Me.Consumption(t) Is Nothing) Then
                    result.Add(t)
                End If
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Gets some transition that is consumptive
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Is used for testing if any transition has consumption</remarks>
    Public ReadOnly Property AnyConsumptiveTransition() As PNMLTransition
        Get
            ' Nothing when no transition can consume; CanConsume relies on that.
            Return consumptiveTransitions.Any(randomGenerator)
        End Get
    End Property
    ''' <summary>
    ''' Returns the consumptive trasitions that satisfies the criteria
    ''' </summary>
    ''' <value></value>
    ''' <returns>The transition to be consumed</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AnyConsumptiveTransition(ByVal crit As PNML.Collections.PNMLTransitionPredicate) As PNMLTransition
        Get
            Dim ct As New PNML.Collections.PNMLTransitions
            For Each t As PNMLTransition In Me.State.AllTransitions
                ' crit runs for every transition, before the consumption test and regardless of
                ' its result.
                Dim v As Boolean = crit(t)
                If v AndAlso Not (Me.Consumption(t) Is Nothing) Then
                    ct.Add(t)
                End If
            Next
            Return ct.Any(randomGenerator)
        End Get
    End Property
    ''' <summary>
    ''' Returns the information about whether the net can consume something
    ''' </summary>
    ''' <value></value>
    ''' <returns>True for yes, false for no</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanConsume(ByVal trans As PNMLTransition) As Boolean
        Get
            Return Not (Me.Consumption(trans) Is Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Returns the information about whether the net can consume something
    ''' </summary>
    ''' <value></value>
    ''' <returns>True for yes, false for no</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanConsume(ByVal net As PNMLNet) As Boolean
        Get
            For Each trans As PNMLTransition In net.trans
                If Me.CanConsume(trans) Then Return True
            Next
            For Each page As PNMLPage In net.page
                ' Recurses into each page's net, so a consumption anywhere in nested pages counts.
                If Me.CanConsume(page.net) Then Return True
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Forces the state of the net to advance to when the next event (production or consumption) happens
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ForceAllPendingJobs()

        ' Runs at least once, then repeats as long as the state can still move to a later
        ' production time.
        Do
            Me.ForceAllFinishedJobs()
        Loop While Me.State.AdvanceToNextProductionTime

    End Sub

    ''' <summary>
    ''' This method is to be used when a transition is triggered automatically (at a timer event)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ForceAllFinishedJobs()
        ' This first produces the unambiguous jobs and may advance time. Whatever is still due
        ' afterwards is handled below.
        TryToAdvanceToNextConsumptionOrDisambiguation()
        If Not Me.CanProduce Then Exit Sub

        Dim trans4production As New PNMLTransitions
        ' The set is copied because producing removes jobs and changes TransitionsToProduceNext
        ' during the loop.
        trans4production.AddRange(Me.State.transitionMarking.TransitionsToProduceNext)
        For Each t As PNMLTransition In trans4production
            While Me.CanProduceAsAnd(t)
                ' With target Nothing, XOR jobs that the advance left open get a random output
                ' place here.
                Me.TryToProduce(t, Nothing)
            End While
        Next

    End Sub

    ''' <summary>
    ''' The default consumption for a transition
    ''' If no token content is provided, returns the merger of the incoming tokens (no-native content)
    ''' </summary>
    ''' <value></value>
    ''' <returns>The consumption for a transition</returns>
    ''' <remarks> This case is the one that allows to create additional token values to the incoming ones
    ''' For example a incoming token destined for "Question" could spawn a token (same case) for "Answer"
    ''' It never returns job objects</remarks>
    Public ReadOnly Property Consumption(ByVal trans As PNMLTransition) As PNMLPlaceMarking
        Get
            ' Cases are tried in InputCases order, FIFO or random, and the first case that can
            ' fire wins.
            For Each inCase As PNMLCase In Me.InputCases(trans)
                Dim c As PNMLPlaceMarking = Me.ConsumptionFor(trans, inCase)
                If Not (c Is Nothing) Then Return c
            Next

            ' The fallback has no case, so tokens of a case cannot complete it.
            Return Me.ConsumptionFor(trans, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The consumption bag for a transition
    ''' If no token content is provided, returns the merger of the incoming tokens (no-native content)
    ''' It never returns job objects
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' This routine selects one solution out of many (if present)
    ''' </remarks>
    Public ReadOnly Property AnyXorConsumption(ByVal trans As PNMLTransition) As PNMLPlaceMarking
        Get
            Dim d As PNMLPlaceMarking
            d = Me.Consumption(trans)
            If d Is Nothing OrElse Not d.HasPlaces Then Return d

            '' Only picks one consumption even if they are different
            Dim dp As New PNMLPlaces
            dp.AddRange(d)
            ' One place is picked at random and all of its tokens from d are kept. The other
            ' places are dropped.
            Dim p As PNMLPlace = dp.Any(Me.randomGenerator)
            If p Is Nothing Then Return Nothing

            Dim result As New PNMLPlaceMarking
            result(p).AddBag(d(p))
            Return result
        End Get
    End Property
    ''' <summary>
    ''' The consumption bag for a transition
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' This routine basically selects the Xor-consumption regardless of whether if there are multiple solutions (joined)
    '''</remarks>
    Public ReadOnly Property ConsumptionFor(ByVal trans As PNMLTransition, _
     ByVal tokenCase As PNMLCase) As PNMLPlaceMarking
        Get
            ' Only And fires from the whole preset. Every other semantics is handled as XOR.
            If trans.firingSemantics = PNMLTransition.e_firingSemantics.andSem Then
                Return Me.andConsumption(trans, tokenCase)
            Else
                Return Me.xorConsumptionJoined(trans, tokenCase)
            End If
        End Get

    End Property
    ''' <summary>
    ''' Obtains the "and" consumption of the transition based on the token case
    ''' </summary>
    ''' <value></value>
    ''' <returns>The consumption bag based on the token case</returns>
    ''' <remarks>This routine always selects the and-consumption</remarks>
    Private ReadOnly Property andConsumption(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase) As _
    PNMLPlaceMarking
        Get
            Return Me.consumptionOf(trans, trans.PreDerefBag, tokenCase)
        End Get
    End Property

    ''' <summary>
    ''' Selects the all possible xor consumptions available for the transition, based on the token case, and joins them into 1 multi-set
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property xorConsumptionJoined(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase) _
     As PNMLPlaceMarking
        Get
            Dim b As IPNMLPlaceBagRO = trans.PreDerefBag
            ' An empty preset yields an empty consumption only for the case-less query. For a
            ' specific case it yields Nothing, so a source transition is not offered once per
            ' case.
            If b.IsEmpty Then
                If tokenCase Is Nothing Then
                    Return New PNMLPlaceMarking
                Else
                    Return Nothing
                End If
            End If

            '' Iterate over all input possibilities and join results

            Dim result As New PNMLPlaceMarking
            Dim fs As Boolean = False

            For Each p As PNMLPlace In b

                Dim pb As New PNMLPlaceBag
                ' Each input place is tested on its own with its own arc weight.
                pb.SetCount(p, b.Count(p))

                Dim c As PNMLPlaceMarking = Me.consumptionOf(trans, pb, tokenCase)
                If Not (c Is Nothing) Then
                    ' The result joins every place that could fire alone. Example: preset A with
                    ' weight 1 and B with weight 2. If A holds 1 token and B holds 1 token, only
                    ' A's token is included.
                    result(p).AddBag(c(p))
                    fs = True
                End If

            Next

            ' Nothing when no single place could fire.
            If Not fs Then Return Nothing

            Return result
        End Get

    End Property

    ''' <summary>
    ''' This provides the consumption of the transition and its tokens, based on the "case" of incoming tokens
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>It never returns any actor objects for input tokens</remarks>
    Private ReadOnly Property consumptionOf(ByVal trans As PNMLTransition, ByVal debitPerPlace As IPNMLPlaceBagRO, _
    ByVal tokenCase As PNMLCase) As PNMLPlaceMarking
        Get
            ' if there are possible roles, then a specific actor willing to do it should be provided
            If Not trans.PossibleRoles.IsEmpty AndAlso Me.AnyAvailableActorFor(trans) Is Nothing Then Return Nothing
            ' A transition with an empty PreRefBag and no roles offers no consumption while it
            ' still has a job in the transition marking, so this path never starts a second job
            ' for it.
            If trans.PreRefBag.IsEmpty AndAlso trans.possibleRoles.IsEmpty AndAlso Me.State.transitionMarking.HasJobs(trans) Then _
            Return Nothing
            If Me.isInhibited(trans, tokenCase) Then Return Nothing

            If debitPerPlace.IsEmpty Then
                If tokenCase Is Nothing Then
                    Return New PNMLPlaceMarking
                Else
                    Return Nothing
                End If
            End If


            ' The first pass takes tokens without a case, up to the arc weight of each place,
            ' before any cased token. Example: weight 3, and the place holds 1 case-less token and
            ' 2 tokens of case c. This pass takes 1 and leaves 2 to be found in case c below.
            Dim result As New PNMLPlaceMarking
            Dim nullCaseNeeded As New PNMLPlaceBag
            For Each p As PNMLPlace In debitPerPlace
                Dim n As Integer = debitPerPlace.Count(p)
                For Each tcont As PNMLTokenContent In Me.State.placeMarking(p)
                    If tcont.tokenCase Is Nothing Then
                        result(p).Add(tcont)
                        n -= 1
                        If n = 0 Then Exit For
                    End If
                Next
                nullCaseNeeded.SetCount(p, n)

            Next
            '' If all needed were extracted from empty case tokens (for all react)
            '' then return the result.
            If nullCaseNeeded.IsEmpty Then Return result

            '' Otherwise try to complete all cases
            '' to complete	the null	case	with
            '' corresponding cases
            '' If you can	get them all,	fine,
            '' otherwise	this is a no go.
            If tokenCase Is Nothing Then Return Nothing
            ' The second pass is all or nothing. Every remaining need must be met by tokens of
            ' exactly tokenCase, and one short place discards the whole result. Tokens of
            ' different cases are never mixed in one consumption.
            Dim result2 As PNMLPlaceMarking = New PNMLPlaceMarking

            For Each p As PNMLPlace In nullCaseNeeded
                Dim n As Integer = nullCaseNeeded.Count(p)
                For Each tcont As PNMLTokenContent In Me.State.placeMarking(p)
                    If tcont.tokenCase Is tokenCase Then
                        result2(p).Add(tcont)
                        n -= 1
                    End If
                    ' n is tested after every token, not only after a match, so the scan stops as
                    ' soon as the need is met.
                    If n = 0 Then Exit For
                Next
                If n > 0 Then
                    result2 = Nothing
                    Exit For
                End If
            Next
            If Not (result2 Is Nothing) Then
                For Each p As PNMLPlace In result2
                    result(p).AddBag(result2(p))
                Next
            Else
                Return Nothing
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Collects the cases of the tokens present in the case sensitive places of the preset of the transition
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property _inputCases(ByVal trans As PNMLTransition) As IPNMLCaseEnumerable
        Get
            Dim result As New PNMLCases
            ' Only case-sensitive places of the preset contribute. A token without a case adds
            ' Nothing to the list.
            For Each refOrPlace As PNMLRefOrPlace In trans.Preset
                If refOrPlace.MyPlace.IsCaseSensitive Then
                    For Each tcont As PNMLTokenContent In Me.State.placeMarking(refOrPlace.MyPlace)
                        result.Add(tcont.tokenCase)
                    Next
                End If
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Sorts the input cases according to the incoming time
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property _inputCasesSorted(ByVal trans As PNMLTransition) As IPNMLCaseEnumerable
        Get
            ' A Static local in an instance method exists once per PNMLGame instance, so one
            ' sorter is built per game and reused on every call.
            Static sorter As New PNMLCaseSorter(AddressOf PNMLCase.Compare)

            Return sorter.Sorted(Me._inputCases(trans))

        End Get
    End Property
    ''' <summary>
    ''' Provides the input cases in a list, randomized, if they are not sorted before
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property _inputCasesRandomized(ByVal trans As PNMLTransition) As IPNMLCaseEnumerable
        Get

            Dim s As New PNMLCases
            '' Some random mix.
            s.AddRange(Me._inputCases(trans))

            Dim rs As New PNMLCases
            While Not s.IsEmpty
                ' Cases are drawn without replacement: n cases cost n draws from the generator and
                ' give a random order.
                Dim c As PNMLCase = s.Any(randomGenerator)
                rs.Add(c)
                s.Remove(c)

            End While

            Return rs
        End Get

    End Property
    ''' <summary>
    ''' Provides the input cases either sorted or in random mix, depending on the "ConsumptionIsFifo" setting
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property InputCases(ByVal trans As PNMLTransition) As IPNMLCaseEnumerable
        Get
            ' The flag is read on every call, so changing ConsumptionIsFifo affects the next
            ' Consumption query.
            If Me.ConsumptionIsFifo Then Return Me._inputCasesSorted(trans)

            Return Me._inputCasesRandomized(trans)

        End Get
    End Property

    ''' <summary>
    ''' Returns the possible consumptinos of the transition
    ''' </summary>
    ''' <value>If the case is not null, only returns consumptions exactly including that case</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Consumptions(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase) _
    As IPNMLPlaceMarkingsCountableRO
        Get
            Dim resultSet As New PNMLPlaceMarkings

            Dim v As PNMLPlaceMarking

            'get only the FIRST result of that case
            v = Me.ConsumptionFor(trans, tokenCase)
            ' Only the first consumption found for the case is considered, not every combination
            ' of tokens.
            If Not (v Is Nothing) Then
                If trans.firingSemantics = PNMLTransition.e_firingSemantics.andSem Then
                    resultSet.Add(v)
                Else
                    If v.HasNoTokens Then resultSet.Add(v) : Return resultSet
                    If Not v.HasTokensInMultiplePlaces Then resultSet.Add(v) : Return resultSet

                    ' A non-And consumption spread over several places is split into one marking
                    ' per place, each a separate firing option. Example: tokens in A and B give
                    ' two markings, {A} and {B}.
                    For Each p As PNMLPlace In v
                        Dim p_v As New PNMLPlaceMarking
                        p_v(p).AddBag(v(p))
                        resultSet.Add(p_v)
                    Next
                End If
            End If

            Return resultSet
        End Get
    End Property
#End Region
#Region "Consumption"
    ''' <summary>
    ''' Provides the information about whether the actor given as argument can consume from that transition
    ''' </summary>
    ''' <param name="actor">The actor to be verified, provided as argument</param>
    ''' <param name="trans">The transition to be verified</param>
    ''' <returns>True for yes, false for no</returns>
    ''' <remarks>Roles, and as well other checks mentioned in the comments inside the method, can decide whether the actor is available</remarks>
    Private ReadOnly Property actorIsValid(ByVal actor As PNML.IPNMLActor, ByVal trans As PNMLTransition) As Boolean
        Get
            ' Passing Nothing as actor skips the role and availability checks.
            If actor Is Nothing Then Return True
            If Not trans.PossibleRoles.Contains(actor.Role) Then Return False

            '' Actor is available if it is not occupied in doing things other than the transition firing (for the previous job)
            If Not Me.State.transitionMarking.ActorIsAvailable(actor) Then Return False

            Return True
        End Get

    End Property
    ''' <summary>
    ''' Tries to consume a transition which is AND. It finds the default consumption for the AND transition, if consumption was available
    ''' </summary>
    ''' <param name="trans">The transition that you desire to consume</param>
    ''' <param name="actor">The actor that is executing the consumption of the transition</param>
    ''' <returns>True if it succeeded. False otherwise.</returns>
    ''' <remarks>
    ''' This method assumes that the actor is executing the transition, so when the transitions will get produced this actor will be used as the
    ''' one that produces
    ''' ```
    ''' if canConsumeTransitionWithActor Then
    '''   Try to start the transition: game.TryToConsumeAsAnd(transition, actor)
    ''' end if
    ''' ```
    ''' </remarks>
    Public Function TryToConsumeAsAnd(ByVal trans As PNMLTransition, ByVal actor As IPNMLActor) As Boolean
        ' The consumption is the one returned by Consumption(trans), that is, the first case in
        ' InputCases order that can fire.
        If Not Me.actorIsValid(actor, trans) Then Return False
        Dim cons As PNMLPlaceMarking = Me.Consumption(trans)
        If cons Is Nothing Then Return False

        startJob(trans, cons, actor)

        Return True
    End Function

    ''' <summary>
    ''' Tries to consume such that it extracts the specific amount of tokens that would satisfy the consumption of an XOR transitions in a set token replay fashion
    ''' </summary>
    ''' <param name="trans">The transition that desires to consume</param>
    ''' <param name="place">The place from which we obtain the tokens</param>
    ''' <param name="nrTokensToConsume">The number of tokens that are intended to be consumed</param>
    ''' <param name="actor">The actor that is doing the consumption of the tokens</param>
    ''' <returns>True if a valid consumption(with the required amount of tokens) is found and fired, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function TryToConsumeAsXor(ByVal trans As PNMLTransition, ByVal place As PNMLPlace, _
    ByVal nrTokensToConsume As Integer, ByVal actor As IPNMLActor) As Boolean
        If Not Me.actorIsValid(actor, trans) Then Return False

        Dim cons As PNMLPlaceMarking = Me.Consumption(trans)
        If cons Is Nothing Then Return False

        ' Fails when the chosen consumption holds fewer than nrTokensToConsume tokens in place.
        If cons(place).Count < nrTokensToConsume Then Return False

        Dim x_one As New PNMLPlaceMarking
        x_one(place).AddBag(cons(place))
        ' Extra tokens are dropped at random until exactly the requested count is left. Example: 5
        ' tokens and 2 requested means 3 draws, each removing one token.
        While x_one(place).Count > nrTokensToConsume
            x_one(place).RemoveAny(Me.randomGenerator)
        End While

        '' the xor transition assumes there is only one
        startJob(trans, x_one, actor)

        Return True
    End Function

    ''' <summary>
    ''' Returns caladition for that transition, based on the fact that it is inhibited by some place or not, based on the token case
    ''' 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property isInhibited(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase) As Boolean
        Get
            Dim p_tb As IPNMLTokenBag
            For Each refOrPlace As PNMLRefOrPlace In trans.AdjacentRefOrPlaces("inhibitor")
                p_tb = Me.state.placeMarking(refOrPlace.MyPlace)

                ' A case-less token in any inhibitor place blocks every case.
                If Not p_tb.Cased(Nothing).IsEmpty Then Return True

                ' A token of the same case also blocks; tokens of other cases do not.
                If Not (tokenCase Is Nothing) AndAlso Not p_tb.Cased(tokenCase).IsEmpty Then Return True

            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Tries to consume a transition.
    ''' </summary>
    ''' <param name="trans">The transition that you wish to consume</param>
    ''' <param name="cons">The consumption of the transiotion that needs to happen</param>
    ''' <param name="actor">The one that is executing the transition, and will be used for the production of tokens</param>
    ''' <returns>The job if it succeeded, nothing othrewise</returns>
    ''' <remarks></remarks>
    Public Function TryToConsume(ByVal trans As PNMLTransition, ByVal cons As PNML.Collections.PNMLPlaceMarking, ByVal _
    actor As IPNMLActor) As PNML.PNMLJob
        If Not Me.actorIsValid(actor, trans) Then Return Nothing

        Dim tokenCase As PNMLCase
        ' The case of the whole consumption comes from its merged content. Without merged content
        ' the case-less rules apply.
        If cons.Merged Is Nothing Then
            tokenCase = Nothing
        Else
            tokenCase = cons.Merged.tokenCase
        End If
        If Me.isInhibited(trans, tokenCase) Then Return Nothing


        Dim consToCase As IPNMLPlaceBagRO = trans.PreDerefBag
        '  There's one question i don't understand:  if cons is the consumption FOR the transition shouldn't we also check that 
        '  cons has the same number of places as transition.predreffbag? 
        '  What I mean is that the transition could have placeA and placeB as preDeref bag while cons just mentions placeA
        '  not changing the count, but changing the structure...
        Dim nt As Integer = 0
        For Each p As PNMLPlace In cons
            Dim pcase As PNMLCase = tokenCase
            ' For a place that is not case sensitive, the count uses Cased(Nothing) instead of the
            ' consumption's case.
            If Not p.IsCaseSensitive Then pcase = Nothing
            ' Each place must supply at least its arc weight in the selected case. Surplus tokens
            ' are not rejected here.
            If cons(p).Cased(pcase).Count < consToCase.Count(p) Then Return Nothing
            nt += 1
        Next

        '' this might no be enough
        '' I can provide a place bag with all tokens in one case
        '' and for the said place a count larger than one
        '' Say I need 1 but they give me 50
        '' The check should be for all cases, not only for one (besides empty case)
        If nt > 1 AndAlso trans.firingSemantics = PNMLTransition.e_firingSemantics.xorSem Then Return Nothing

        ' The consumption must name at least as many places as the preset holds, or one place for
        ' an XOR transition. Only the numbers are compared here.
        For Each p As PNMLPlace In consToCase
            If nt = 0 Then Return Nothing
            nt -= 1
            If trans.firingSemantics = PNMLTransition.e_firingSemantics.xorSem Then Exit For
        Next

        '' remove tokens
        Return Me.startJob(trans, cons, actor)
    End Function
    Public Function TryToConsume4WE(ByVal trans As PNMLTransition, ByVal cons As PNML.Collections.PNMLPlaceMarking, ByVal _
    actor As IPNMLActor) As PNML.PNMLJob
        ' The report grows with every place checked, so an exception at a later place also lists
        ' the earlier ones.
        Dim StrResult As String = ""
        ' Runs the same checks as TryToConsume, but each failure throws with a message instead of
        ' returning Nothing.
        If Not Me.actorIsValid(actor, trans) Then Throw New System.Exception("Actor is not valid")
        Dim tokenCase As PNMLCase
        If cons.Merged Is Nothing Then
            tokenCase = Nothing
        Else
            tokenCase = cons.Merged.tokenCase
        End If

        If Me.isInhibited(trans, tokenCase) Then Throw New System.Exception("The transition is being inhibited")

        Dim consToCase As IPNMLPlaceBagRO = trans.PreDerefBag
        '  There's one question i don't understand:  if cons is the consumption FOR the transition shouldn't we also check that 
        '  cons has the same number of places as transition.predreffbag? 
        '  What I mean is that the transition could have placeA and placeB as preDeref bag while cons just mentions placeA
        '  not changing the count, but changing the structure...
        Dim nt As Integer = 0
        Dim SE As String = vbCrLf
        For Each p As PNMLPlace In cons
            StrResult &= "Checking place:" & SE & _
                "name=" & p.name & SE & _
                "id=" & p.id & "." & SE
            StrResult &= "Tokens of case available :" & cons(p).Cased(tokenCase).Count.ToString & "." & SE
            StrResult &= "Tokens of case required :" & consToCase.Count(p).ToString & "." & SE
            If tokenCase Is Nothing Then
                StrResult &= ("tokenCase : Nothing." & SE)
            Else
                StrResult &= ("tokenCase : " & tokenCase.SeqNr.ToString & "." & SE)
            End If
            Dim pcase As PNMLCase = tokenCase
            If Not p.IsCaseSensitive Then pcase = Nothing
            If cons(p).Cased(pcase).Count < consToCase.Count(p) Then Throw New System.Exception("Not enough tokes of the required case are present." & SE & "DebugStr:" & SE & StrResult & SE)
            nt = nt + 1
        Next

        '' this might no be enough
        '' I can provide a place bag with all tokens in one case
        '' and for the said place a count larger than one
        '' Say I need 1 but they give me 50
        '' The check should be for all cases, not only for one (besides empty case)
        If nt > 1 AndAlso trans.firingSemantics = PNMLTransition.e_firingSemantics.xorSem Then Throw New System.Exception("An XOR transition can only fire from one place PER firing")
        For Each p As PNMLPlace In consToCase
            If nt = 0 Then Throw New System.Exception("The consumption is missing a place")
            nt = nt - 1
            If trans.firingSemantics = PNMLTransition.e_firingSemantics.xorSem Then Exit For
        Next

        '' remove tokens
        Return Me.startJob(trans, cons, actor)
    End Function


    ''' <summary>
    ''' Is the consuming of the transition.
    ''' This doesn't check whether the consumption is okay.
    ''' </summary>
    ''' <param name="trans">The transition that is being consumed</param>
    ''' <param name="consumption">Its consumption (and produced job)</param>
    ''' <param name="actor">The one that is executing the transition, and will be used for the production of tokens</param>
    ''' <remarks></remarks>
    Private Function startJob(ByVal trans As PNMLTransition, ByVal consumption As PNMLPlaceMarking, _
    ByVal actor As IPNMLActor) As PNMLJob
        '' remove tokens
        For Each p As PNMLPlace In consumption
            ' Tokens are taken from their places before the job is created and timed.
            Me.State.placeMarking(p).RemoveBag(consumption(p))
        Next

        '' create job and time
        Dim job As PNMLJob = Me.jobFor(trans, consumption, actor)
        ' The processing time is obtained after the job exists, and the job is passed to the
        ' transition with it.
        Dim v As Double = Me.processingTimeFor(trans, job)

        startJob(trans, job, v)
        Return job
    End Function

    Private Function startJob(ByVal trans As PNMLTransition, ByVal job As PNMLJob, ByVal processingTime As Double) As PNMLJob

        '' add job to transition marking
        Dim nextTime As Double
        Try
            nextTime = Me.State.Now + processingTime
        Catch ex As Exception
            ' A due time of +Infinity never becomes <= Now. Such a job is never produced
            ' automatically, and CanAdvance does not count it as something to wait for.
            nextTime = Double.PositiveInfinity
        End Try
        Me.State.transitionMarking.Add(trans, nextTime, job)
        ' Observers run after the job is in the transition marking, so a consumption observer
        ' already sees it pending at Now + processingTime.
        Me._consumptionObservers.Notify(job, trans, processingTime)
        Return job
    End Function
#End Region
#Region "Production"
    ''' <summary>
    ''' The cases saved between two consumptions, which will be used as an output for the respective production
    ''' </summary>
    ''' <remarks></remarks>
    Private _emitter2nextCase As New System.Collections.Hashtable
    ''' <summary>
    ''' For emitter transitions this provides the next produced token for that transition
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NextEmitterCase(ByVal trans As PNMLTransition) As PNMLCase
        Get
            ' Returns Nothing for any transition that is not an emitter.
            If Not trans.IsEmitter Then Return Nothing
            ' The case is created lazily and kept until the emitter fires, so repeated reads
            ' before a firing return the same case.
            If Not Me._emitter2nextCase.Contains(trans) Then
                Me._emitter2nextCase.Add(trans, New PNML.PNMLCase(trans))
            End If
            Return Me._emitter2nextCase(trans)

        End Get
    End Property
    ''' <summary>
    ''' Provides the job that would fire, based on the transition that fired, the consumption and the actor that fired the transition
    ''' </summary>
    ''' <param name="trans">The transition which fired</param>
    ''' <param name="consumption">The consumption of the transition</param>
    ''' <param name="actor">The actor doing the firing</param>
    ''' <returns>The job that would fire to produce tokens, so it would finalize the firing of the consumption</returns>
    ''' <remarks></remarks>
    Private Function jobFor(ByVal trans As PNMLTransition, ByVal consumption As PNMLPlaceMarking, ByVal actor _
    As IPNMLActor) As PNMLJob
        ' The output content comes from the merged input tokens. Without merged content, an
        ' emitter starts a new case and any other transition produces a token with neither case
        ' nor value. An emitter with merged content keeps the value but replaces the case.
        Dim tokenContent As PNMLTokenContent = consumption.Merged
        If tokenContent Is Nothing Then
            If trans.IsEmitter Then
                tokenContent = New PNMLTokenContent(Me.NextEmitterCase(trans), Nothing)
                ' Dropping the cached case makes the next NextEmitterCase call create a fresh one,
                ' so each emitter firing starts a distinct case.
                Me._emitter2nextCase.Remove(trans)
            Else
                tokenContent = New PNMLTokenContent(Nothing, Nothing)

            End If

        ElseIf trans.IsEmitter Then
            tokenContent = New PNMLTokenContent(Me.NextEmitterCase(trans), tokenContent.tokenValue)
            Me._emitter2nextCase.Remove(trans) 'generate a new one next time
        End If
        ' perform a job and set the times.
        ' ATTENTION! Jobs do not belong to the net but 
        ' to the simulation. They provide extra data belonging
        ' to the simulation about a net's action. Jobs do not belong to the net.
        Return New PNMLJob(tokenContent, actor)
    End Function
    ''' <summary>
    ''' Gets the processing time for a job, in the respective transition. If nets appear timeless it is zero, otherwise it gets the time necessary to execute from the transtion, including possibly using its random
    ''' number generator
    ''' </summary>
    ''' <param name="trans">The transition to fire</param>
    ''' <param name="job">The job that will be used to fire the transitions</param>
    ''' <returns>The time it took to fire the transition</returns>
    ''' <remarks></remarks>
    Private Function processingTimeFor(ByVal trans As PNMLTransition, ByVal job As PNMLJob) As Double
        ' Timeless mode returns 0 without calling ProcessingTime, so the generator is not handed
        ' to the transition.
        If DefaultConfiguration.Features.NetsAppearTimeless.Value Then Return 0
        Return trans.ProcessingTime(job, _rndGen)
    End Function

    ''' <summary>
    ''' All jobs that are "done" already at this time and are ready for production
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns the jobs that are done and are NOT in process of execution anymore</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FinishedJobs() As PNML.Collections.IPNMLJobBagRO
        Get
            ' Jobs are returned only when Now equals the earliest due time exactly. At any other
            ' Now the bag is empty.
            If Me.State.Now <> Me.State.transitionMarking.NextProductionTime Then
                Return New PNML.Collections.PNMLJobBag
            End If

            Dim tbag As New PNML.Collections.PNMLJobBag
            For Each t As PNMLTransition In Me.State.transitionMarking.TransitionsToProduceNext
                tbag.AddRange(Me.State.transitionMarking.PendingJobsFor(Me.State.Now, t))
            Next

            Return tbag
        End Get
    End Property

    ''' <summary>
    ''' Returns if the production can happen as one instance of the transition
    ''' </summary>
    ''' <value></value>
    ''' <returns>True for yes, false for no</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanProduceAsAnd(ByVal trans As PNMLTransition) As Boolean
        Get
            ' Uses this transition's own earliest due time, not the net's.
            Return Me.State.Now >= Me.State.transitionMarking.NextProductionTimeFor(trans)
        End Get
    End Property
    ''' <summary>
    ''' Returns if the production can happen as an XOR production, or not
    ''' </summary>
    ''' <value></value>
    ''' <returns>True for yes, false for no</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanProduceAsXor(ByVal trans As PNMLTransition) As Boolean
        Get
            ' can it produce at all?
            If Not Me.CanProduceAsAnd(trans) Then Return False

            Dim place2snapshot As New PNMLPlaces
            For Each refOrPlace As PNMLRefOrPlace In trans.Postset
                place2snapshot.Add(refOrPlace.MyPlace)
            Next

            ' Only a postset with zero or one distinct place can be produced as XOR without a
            ' choice. With several output places the target is a decision, and the automatic
            ' advance leaves it open.
            If Not place2snapshot.IsEmpty AndAlso Not place2snapshot.IsSingleton Then Return False

            Return True

        End Get

    End Property


    ''' <summary>
    ''' Tries to produce and XOR transition, regardless if they are normal or emitter. 
    ''' If the target is not explicitly specified, it produces the production of a random target. 
    ''' In the case that the target is specified, it chooses only the specific production
    ''' </summary>
    ''' <param name="trans">The transition that desires to be produced</param>
    ''' <param name="xorTarget">The exact place in the postset which desires to be produced</param>
    ''' <returns>True if the production happened, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function TryToProduce(ByVal trans As PNMLTransition, ByVal xorTarget As PNMLRefOrPlace) As Boolean
        ' The job is picked at random among those next due for trans. When there is none it is
        ' Nothing, and the overload below returns False.
        Dim job As PNMLJob = Me.State.transitionMarking.AnyNextJobFor(trans, Me.randomGenerator)
        Return Me.TryToProduce(trans, job, xorTarget)
    End Function

    ''' <summary>
    ''' Tries to produce an XOR transition. If the target is not specified, it chooses a random target in the postset of this transition
    ''' </summary>
    ''' <param name="trans">The transition that needs to be produced</param>
    ''' <param name="job">The job that was used to produce tokens</param>
    ''' <returns>True in case the production happened, false in case it did not</returns>
    ''' <remarks>This method can also handle "and" transitions. If the target is specified, it first checks if the target exists.
    ''' It produces only the xor target.</remarks>
    Public Function TryToProduce(ByVal trans As PNMLTransition, ByVal job As PNMLJob, ByVal xorTarget As PNMLRefOrPlace) _
    As Boolean
        '' Also returns false if either the transaction does not exist anymore
        '' Or some other function has already returned it so it does not exist anymore.
        If job Is Nothing Then Return False
        ' A job that is not yet due is not produced, even when it is passed explicitly.
        If Not Me.CanProduceAsAnd(trans) Then Return False

        '' if it is an XOR transition
        '' choose random
        '' assume only one place will get tokens
        If trans.firingSemantics = PNMLTransition.e_firingSemantics.xorSem Then
            Dim xorTargets As IPNMLPlaceBagRO = trans.PostDerefBag
            ' For XOR, a missing target, or one that is not in the postset, is replaced by a
            ' random output. With an empty postset xorTarget stays as passed.
            If Not xorTargets.IsEmpty AndAlso (xorTarget Is Nothing OrElse xorTargets.Count(xorTarget.MyPlace) = 0) Then _
            xorTarget = trans.AnyOutput(Me.randomGenerator)
        End If

        '' first consume reset arcs (clear operations)
        For Each rarc As PNMLRefOrPlace In trans.AdjacentRefOrPlaces("reset")
            ' Reset arcs are applied before output arcs, so tokens this firing puts into a reset
            ' place survive. A job without a case empties the whole place. A cased job removes
            ' case-less tokens and tokens of its own case, and leaves tokens of other cases.
            If job.work.tokenCase Is Nothing Then
                '' if no case provided clear all
                Me.State.placeMarking(rarc.MyPlace).Clear()
            Else
                '' if case provided clear those in that case
                Dim b As New PNMLUniformlyCasedTokenBag

                ' Matches are gathered first and removed after the scan, so the marking is not
                ' changed while it is being enumerated.
                For Each tc As PNMLTokenContent In Me.State.placeMarking(rarc.MyPlace)
                    '' Yes this operation must take also into accound nil case
                    If tc.tokenCase Is Nothing OrElse tc.tokenCase Is job.work.tokenCase Then
                        '' To remove at the end of this loop.
                        b.Add(tc)
                    End If
                Next
                '' remove all token cases SATISFYING the reset (clear) condition
                Me.State.placeMarking(rarc.MyPlace).RemoveBag(b)
            End If
        Next

        Dim t2pArc As PNMLTransPlaceArc
        For Each arc As PNMLArc In trans.OutputArcsWithVirtual
            t2pArc = arc

            ' And semantics writes to every output place, XOR only to the place of xorTarget. Each
            ' arc adds job.work NrTokensProduced times; with a weight of 2 it is added twice.
            If trans.firingSemantics = PNMLTransition.e_firingSemantics.andSem OrElse t2pArc.placeNode.MyPlace Is _
            xorTarget.MyPlace _
            Then
                For k As Integer = 1 To t2pArc.NrTokensProduced
                    Me.State.placeMarking.Item(t2pArc.placeNode.MyPlace).Add(job.work)
                Next
            End If

        Next
        ' The tokens are placed before the job is released, so production observers see the output
        ' marking.
        Me.releaseJob(trans, job)
        Return True
    End Function
    ''' <summary>
    ''' Releases the job from the transition and understands that the job is done
    ''' </summary>
    ''' <param name="trans">The transition executed</param>
    ''' <param name="job">The job that was used</param>
    ''' <remarks></remarks>
    Private Sub releaseJob(ByVal trans As PNMLTransition, ByVal job As PNMLJob)
        If job.Equals(Nothing) Then Exit Sub
        ' The job is removed before the observers are notified, and they receive 0 as the
        ' processing time.
        Me.State.transitionMarking.RemoveSomeMatchIfNext(trans, job)
        Me._productionObservers.Notify(job, trans, 0)
    End Sub

#End Region
#Region "Helper Routines"
    ''' <summary>
    ''' This tries to advance to the next consumption, and assumes that immediate production is done when appropriate. 
    ''' It was modified to be used within test cases.
    ''' </summary>
    ''' <returns>True if there was something to do (advanced time or consumed), false if it did not advance the time or no consumption happened</returns>
    ''' <remarks>For the usual cases that interest the end user, more robust advance like TryToAdvanceToNextConsumpionOrDisambiguation should be used</remarks>
    Public Function TryToAdvanceTime() As Boolean

        ' Time moves only when nothing is due and nothing can consume. In every other case this
        ' returns False even though work exists. Evaluating CanConsume computes the consumption of
        ' every transition and draws from the generator.
        If Me.CanProduce OrElse Me.CanConsume Then
            '' No need to advance.
            Return False

        End If
        Return Me.State.AdvanceToNextProductionTime()
    End Function

    ''' <summary>
    ''' Tries to advance to the next consumption, but when it does it already executes all possible arbitrations if needed, so
    ''' it returns the next "bunch" of tokens that need consumption.
    ''' </summary>
    ''' <returns>True if it could advance to do something, false if it did not change the state at all</returns>
    ''' <remarks>The difference compared to  TryToAdvanceTime is that TryToAdvanceTime() returns at the next consumption, and 
    ''' The user has to make the decision whether she is going to disambiguate in firm disambiguaiton nets when this function decides on random</remarks>
    Public Function TryToAdvanceToNextConsumptionOrDisambiguation() As Boolean
        Dim advanced As Boolean = False
        If Me.TryToAdvanceTime Then advanced = True
        While Me.CanProduce
            '' can produce or disambiguate
            '' disambiguate first then produce if anything else left
            '' disambiguate
            Dim trans4production As New PNMLTransitions
            trans4production.AddRange(Me.State.transitionMarking.TransitionsToProduceNext)
            For Each t As PNMLTransition In trans4production
                '' XOR
                If t.firingSemantics = PNMLTransition.e_firingSemantics.xorSem Then
                    ' XOR jobs are produced here only when the output place is unambiguous. The
                    ' others are left for an explicit target.
                    While Me.CanProduceAsXor(t) AndAlso Me.TryToProduce(t, Nothing)
                        '' N.B. This function returns true if it was able
                        '' to produce.
                        advanced = True
                    End While
                Else
                    '' Produce ALL transitions that can produce as And from now.
                    While Me.TryToProduce(t, Nothing)
                        '' N.B. This function returns true if it was able
                        '' to produce.
                        advanced = True
                    End While
                End If
            Next

            ' If production is still possible after this pass, what remains due are XOR jobs whose
            ' postset has several places. They wait for an explicit target instead of a random
            ' one.
            If Me.CanProduce Then
                ' found nothing to do but supposes something to do
                Return advanced
            Else
                ' Nothing else is due now, so time moves to the next due time and the loop runs
                ' again. TryToAdvanceTime does not move time while any transition can consume.
                If Me.TryToAdvanceTime Then
                    ' found nothing to do but suppose something to doe
                    advanced = True
                End If

            End If

        End While
        Return advanced
    End Function
#End Region

End Class
