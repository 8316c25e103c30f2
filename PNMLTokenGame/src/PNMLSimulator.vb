Imports PNML
Imports PNML.Collections
Imports PNMLUtilities
Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' the simplest form of a pnml simulator runs a game until either the stop-criterion
''' is met or the game reaches statis quo.
''' 
''' This basic version of a PNMLSimulator allows to enabled multiple instantiations
''' i.e. to become a re-entrant class object.
''' </summary>
''' <remarks>
''' the class does not have a terminology like PetriNet or PNMLGame, because it is
''' something common in simulations in general, and relies on a completely
''' external description of the game and the environment with which the game can be
''' played.
''' </remarks>
Public Class PNMLSimulator

    Private _game As PNMLGame
    Private _stopCriterionMet As Predicate
    Private _asyncRunEndObserver As ISynchronizeInvoke

    ''' <summary>
    ''' stopCriterionMet is invoked on the runner thread during Run, and also on the caller's
    ''' thread through MustStop. asyncRunEndObserver receives the end notification.
    ''' </summary>
    Public Sub New(ByVal game As PNMLGame, ByVal stopCriterionMet As Predicate, ByVal asyncRunEndObserver As ISynchronizeInvoke)
        _game = game
        _stopCriterionMet = stopCriterionMet
        _asyncRunEndObserver = asyncRunEndObserver
    End Sub

    ''' <summary>
    ''' each time a simulator starts running, it will immediately call
    ''' all observers received via OnStart()
    ''' </summary>
    Private _startObservers As New Observatory
    Public Sub OnStart(ByVal obs As ObserverDelegate)
        _startObservers.OnChange(obs)
    End Sub

    ''' <summary>
    ''' each time a simulator halts its run, it will immediately call
    ''' all observers received via OnEnd()
    ''' </summary>
    Private _endObservers As New Observatory
    Public Sub OnEnd(ByVal obs As ObserverDelegate)
        _endObservers.OnChange(obs)
    End Sub

    ''' <summary>
    ''' IsRunning takes into account whether the GUI thread already knows the
    ''' simulator has ended or not, i.e. on what the GUI has been informed.
    ''' In concrete, the principal simulation Run() is NOT run from GUI thread,
    ''' so it may well be that by the time the GUI receive the information,
    ''' the runner already knows it must terminate.
    ''' </summary>
    ''' <remarks>
    ''' Effect: if observers of OnRunStarted use this IsRunning, they don't get
    ''' a notification instead of when the simulation runner really re-inits for
    ''' concurrent usage in case of multiple enabled simulators.
    ''' </remarks>
    Private _isRunning As Boolean
    Public Overloads Property IsRunning() As Boolean
        Get
            Return _isRunning
        End Get
        Set(ByVal value As Boolean)
            ' The full fence keeps earlier writes, such as the reset of _haltRequested in
            ' onRunEndInRunnerThread, from being reordered after this store.
            Thread.MemoryBarrier()
            _isRunning = value
        End Set
    End Property

    Protected ReadOnly Property Game() As PNMLGame
        Get
            Return _game
        End Get
    End Property

    ''' <summary>
    ''' Until overruling virtual, the simulation Run() applies this predicate every
    ''' time it chooses to advance one firing, and make consumptions, or choose which
    ''' consumptive transition to focus on. It does also use it before advancing time.
    ''' </summary>
    Public Overridable Sub Run()
        ' With no game, Run returns at once. Start still notifies the start observers, and the
        ' end callback still fires.
        If _game Is Nothing Then Exit Sub
        Try

            ' the simulator (game ->) is sequential, collect first all finished jobs
            ' if they were parallel, there is no way to ensure that consumption order
            ' is kept in finished production order.
            While 1
                ' Finished jobs are collected at the top of every round, before the stop
                ' check. Consumption then always sees their productions in the order in which
                ' they finished.
                _game.ForceAllFinishedJobs()
                ' exit if requested
                If MustStop Then Exit While
                ' Try to advance time
                If _game.TryToAdvanceToNextConsumptionOrDisambiguation() Then
                    ' skip anything until Halt Request is observed:
                    If _haltRequested Then Exit While

                    ' The criterion is re-evaluated only after time has actually advanced. A
                    ' halt request is checked first and ends the run without invoking the
                    ' predicate.
                    If _stopCriterionMet.Invoke() Then Exit While
                End If

                ' select a transition to consume next, or exit if no one can consume
                Dim transCandidate As PNMLTransition = _game.AnyConsumptiveTransition()
                ' No transition can consume, so the net cannot progress and the run ends.
                If transCandidate Is Nothing Then Exit While
                ' Under AND semantics, or with no input places, the transition consumes from
                ' all its inputs at once.
                If transCandidate.firingSemantics = PNMLTransition.e_firingSemantics.andSem _
                        OrElse transCandidate.Preset.IsEmpty Then
                    _game.TryToConsumeAsAnd(transCandidate, _game(transCandidate))
                Else
                    Dim xorCandidates As PNMLPlaceMarking = _game.AnyXorConsumption(transCandidate)
                    If xorCandidates Is Nothing Then Exit While
                    Dim xorChoice As PNMLPlace = Nothing
                    ' The first place yielded by the candidate marking is taken, so the XOR
                    ' choice follows enumeration order and is not random.
                    For Each cand As PNMLPlace In xorCandidates
                        xorChoice = cand : Exit For
                    Next
                    If xorChoice Is Nothing Then Exit While

                    Dim mergedTokens As PNMLTokenContent = xorCandidates.Merged
                    ' If the candidates merge to no token content, the run ends instead of
                    ' retrying the same transition.
                    If mergedTokens Is Nothing Then Exit While

                    _game.TryToConsumeAsXor(transCandidate, xorChoice, xorCandidates.Count(xorChoice), _game(transCandidate))
                End If

            End While

        Catch e As Exception
        End Try
        ' ensure all, maybe, parallel jobs finish (they must already be finished)
        Try
            ' Any exception inside the loop ends the run just as a stop does. Jobs that
            ' finished meanwhile are still collected here before the end callback runs.
            _game.ForceAllFinishedJobs()
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True when a halt was requested or the criterion holds. Because of AndAlso, the predicate
    ''' is not invoked once a halt has been requested.
    ''' </summary>
    Protected ReadOnly Property MustStop() As Boolean
        Get
            If Not _haltRequested AndAlso Not _stopCriterionMet.Invoke Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' a simulator started and still running can be halted. The halting or
    ''' fact that the simulator has been halted can be checked when
    ''' This call is ignore if IsRunning=FALSE
    ''' The call waits until all other running jobs finish...
    ''' </summary>
    ''' <remarks>
    ''' Syntax Halt(o) follows the physical meaning of REAL world entities:
    ''' it is not programming it. The physical world entity is the simulator.
    ''' You ask it to halt (a religious verb). Therefore you tell the object (it)
    ''' halt(thyself).
    ''' I hope this clarifies.
    ''' </remarks>
    Private _waitOnMe As WaitHandle
    Private _haltRequested As Boolean = False
    Public Sub Halt()
        ' When not running, the flag is left untouched, and Start resets it anyway.
        If Not IsRunning Then Exit Sub 'nobody is waiting ?
        _haltRequested = True
        'its time to wait on the stopper to end
        'unless IsRunning sets memory barriers, I should force it once here first...
        Try
            ' _waitOnMe is Nothing between BeginInvoke and its assignment in Start, and again
            ' after onRunEnd. In both cases Halt returns without waiting.
            _waitOnMe.WaitOne()
        Catch e As NullReferenceException
            'it may so happen that the waiter task had designated the waiter object
            'but not yet assigned it, when it is waiting for all jobs to finish...
        End Try
    End Sub

    ''' <summary>
    ''' AddressOf on the overridable Run binds virtually, so a subclass's Run is what the runner
    ''' executes.
    ''' </summary>
    Private _runner As New AsyncDelegate(AddressOf Run)
    Private _onEnd As AsyncCallback = AddressOf onRunEndInRunnerThread
    ''' <summary>
    ''' It is most likely the subprogram assigned to callBack is called within
    ''' the EndInvoke() before releasing the waiter (AsyncResult.AsyncWaitHandle)
    ''' hence, the CallBack is executed in the calling call time, that is, in
    ''' the CALLER thread.
    ''' ENN only EndInvoke() releases the WaitHandle...
    ''' therefore, RUN __IS__ called before the wait handle is released and Halt() will not
    ''' work. It is necessary to remove the ATOMICITY in the assignment waiter := result.AsyncWaitHandle
    ''' to ensure waitOnMe is assigned before the run is actually ended.
    ''' </summary>
    Public Sub Start()
        ' The flag is reset before IsRunning becomes True, so a new run never sees a halt left
        ' over from the previous one.
        _haltRequested = False
        IsRunning = True
        ' Start observers run on the caller's thread before the runner begins, and they
        ' already see IsRunning = True.
        _startObservers.Notify()
        'initialise the waiter object for a later call to halt
        Dim result As IAsyncResult = _runner.BeginInvoke(_onEnd, Nothing)
        ' The handle is assigned only after BeginInvoke returns, so a Halt arriving in between
        ' does not block.
        _waitOnMe = result.AsyncWaitHandle

    End Sub
    ''' <summary>
    ''' Parameterless delegate type used only to run Run through BeginInvoke.
    ''' </summary>
    Private Delegate Sub AsyncDelegate()

    ''' <summary>
    ''' NOT called from GUI thread, to allow halt from update method...
    ''' I cannot notify the end until I clear state properties so that IsRunning 
    ''' returns FALSE first.
    ''' </summary>
    ''' <param name="asyncRes"></param>
    Private Sub onRunEndInRunnerThread(ByVal asyncRes As IAsyncResult)
        'reset the state
        _haltRequested = False
        'memory barrier should be assured through IsRunning
        IsRunning = False
        'notify now to observers in the GUI..
        Dim asyncNotify As New ObserverDelegate(AddressOf Me.onRunEnd)
        'the runner task wish the Run() to send me (as GUI thread) the asyncNotify:
        Try
            ' ISynchronizeInvoke.Invoke is synchronous: the runner thread waits until onRunEnd
            ' has run on the observer's thread. IsRunning is already False by then. A failure
            ' here is ignored so that EndInvoke still runs.
            _asyncRunEndObserver.Invoke(asyncNotify, New Object() {})
        Catch e As Exception
        End Try

        Try
            ' EndInvoke pairs the BeginInvoke issued in Start. Any exception rethrown from Run
            ' is discarded here.
            _runner.EndInvoke(asyncRes)
        Catch e As Exception
        End Try

    End Sub

    ''' <summary>
    ''' IN GUI THREAD, i.e. through the asynchronous invoker
    ''' Hence we don't get a HALT request while we are
    ''' being notified of this event in GUI thread.
    ''' </summary>
    Private Sub onRunEnd()
        ' A run started since this one ended owns the handle and will notify its own end.
        If IsRunning Then Exit Sub
        'the simulator is not running, then clean the ref to it
        _waitOnMe = Nothing
        ' _waitOnMe is cleared before the observers are notified, so an observer that calls
        ' Start keeps the new handle.
        _endObservers.Notify()
    End Sub

End Class
