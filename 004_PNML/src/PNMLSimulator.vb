Option Strict On
Option Explicit On

Namespace PNML

    Public Class PNMLSimulator
        Private Delegate Sub AsyncDelegate()

        Public Sub OnStart(ByVal obs As PNMLUtilities.ObserverDelegate)
            _startObservers.OnChange(obs)
        End Sub

        Public Sub OnEnd(ByVal obs As PNMLUtilities.ObserverDelegate)
            _endObservers.OnChange(obs)
        End Sub

        ''' <summary>
        ''' Written from both the caller's thread and the runner thread. The barrier in the setter
        ''' comes before the write.
        ''' </summary>
        Public Property IsRunning() As Boolean
            Get
                Return _isRunning
            End Get
            Set(ByVal b As Boolean)
                System.Threading.Thread.MemoryBarrier()
                _isRunning = b
            End Set
        End Property

        ''' <summary>
        ''' Runs on a thread-pool thread started by Start. Each pass first settles finished jobs,
        ''' then may advance time, then fires one consumptive transition.
        ''' </summary>
        Private Sub run()
            If _gameState Is Nothing Then Return
            Try
                Do
                    _gameState.ForceAllFinishedJobs()
                    ' Halt requests and the stop criterion are checked both before and after time
                    ' advances, so a halt takes effect within one pass.
                    If _haltRequested Then Exit Do
                    If _stopCriterionMet.Invoke Then Exit Do
                    If _gameState.tryToAdvanceToNextConsumptionOrDisambiguation Then
                        If _haltRequested Then Exit Do
                        If _stopCriterionMet.Invoke Then Exit Do
                    End If
                    Dim trans As PNMLTransition
                    trans = _gameState.AnyConsumptiveTransition
                    ' With no transition able to consume, the run ends.
                    If trans Is Nothing Then Exit Do
                    ' AND semantics and transitions without a preset consume from every input at
                    ' once. Other transitions are handled below as XOR.
                    If trans.firingSemantics = PNMLTransition.e_firingSemantics.andSem OrElse trans.Preset.IsEmpty Then
                        ' With no roles and not being an emitor, the transition needs no actor, so
                        ' Nothing is passed.
                        If trans.PossibleRoles.IsEmpty AndAlso Not trans.IsEmitor Then
                            _gameState.TryToConsumeAsAnd(trans, Nothing)
                        Else
                            _gameState.TryToConsumeAsAnd(trans, _gameState.AnyAvailableActorFor(trans))
                        End If
                    Else
                        Dim m As PNML.Collections.PNMLPlaceMarking
                        Dim mergedConsumed As PNMLTokenContent
                        m = _gameState.Consumption(trans)
                        If m Is Nothing Then Exit Do
                        If Not m.HasPlaces Then Exit Do
                        ' The consumed tokens are merged so their case can choose the input place.
                        mergedConsumed = m.Merged
                        If mergedConsumed Is Nothing Then Exit Do
                        Dim input As PNMLRefOrPlace
                        input = _gameState.AnyInput(trans, mergedConsumed.tokenCase)
                        ' Without an input for that case nothing is consumed, and the loop goes on
                        ' to its next pass.
                        If input Is Nothing Then GoTo timetravel
                        If trans.PossibleRoles.IsEmpty AndAlso Not trans.IsEmitor Then
                            _gameState.TryToConsumeAsXor(trans, input.MyPlace, CType(trans.PreRefBag, PNML.Collections.IPNMLRefOrPlaceBagRO)(input), Nothing)
                        Else
                            _gameState.TryToConsumeAsXor(trans, input.MyPlace, CType(trans.PreRefBag, PNML.Collections.IPNMLRefOrPlaceBagRO)(input), _gameState.AnyAvailableActorFor(trans))
                        End If
                    End If
' Jump target at the end of the loop body. It starts the next pass without consuming anything.
timetravel:
                Loop
            Catch ex As Exception
            End Try

            Try
                _gameState.ForceAllFinishedJobs()
                ' Clears the halt flag and IsRunning even if the loop failed.
                _haltRequested = False
                IsRunning = False
            Catch ex As Exception
            End Try

        End Sub

        Public Sub New(ByVal gameState As PNMLGameState, ByVal stopCriterionMet As PNMLUtilities.Predicate, ByVal asyncRunEndObserver As System.ComponentModel.ISynchronizeInvoke)
            MyBase.New()
            _gameState = gameState
            _stopCriterionMet = stopCriterionMet
            _asyncRunEndObserver = asyncRunEndObserver
        End Sub

        ''' <summary>
        ''' Blocks until the async run has finished. _waitOnMe can already be Nothing after
        ''' onRunEnd, and the caught NullReferenceException covers that.
        ''' </summary>
        Public Sub Halt()
            If Not IsRunning Then Return
            _haltRequested = True
            Try
                _waitOnMe.WaitOne()
            Catch ex As NullReferenceException
            End Try
        End Sub

        Public Sub Start()
            ' The flags are set before BeginInvoke, so a Halt right after Start sees a running
            ' simulator.
            _haltRequested = False
            IsRunning = True
            _startObservers.Notify()
            Dim r As IAsyncResult
            r = _runner.BeginInvoke(_onEnd, Nothing)
            ' Assigned only after BeginInvoke returns, so a Halt in that short gap finds _waitOnMe
            ' not yet set.
            _waitOnMe = r.AsyncWaitHandle
        End Sub

        ''' <summary>
        ''' Callback on the runner thread. It passes onRunEnd to asyncRunEndObserver so that end
        ''' observers run on that object's thread.
        ''' </summary>
        Private Sub onRunEndInRunnerThread(ByVal asyncRes As IAsyncResult)
            If IsRunning Then IsRunning = False
            Dim l As PNMLUtilities.ObserverDelegate
            l = New PNMLUtilities.ObserverDelegate(AddressOf onRunEnd)
            Try
                _asyncRunEndObserver.Invoke(l, New Object() {})
            Catch ex As Exception
            End Try
            Try
                ' EndInvoke finishes the async call. Its exceptions, like the ones above, are
                ' swallowed.
                _runner.EndInvoke(asyncRes)
            Catch ex As Exception
            End Try

        End Sub

        Private Sub onRunEnd()
            _waitOnMe = Nothing
            _endObservers.Notify()
        End Sub

        Private _gameState As PNMLGameState
        Private _stopCriterionMet As PNMLUtilities.Predicate
        Private _asyncRunEndObserver As System.ComponentModel.ISynchronizeInvoke
        Private _startObservers As New PNMLUtilities.Observatory()
        Private _endObservers As New PNMLUtilities.Observatory()
        Private _isRunning As Boolean
        Private _haltRequested As Boolean = False
        Private _waitOnMe As System.Threading.WaitHandle
        Private _runner As New AsyncDelegate(AddressOf run)
        Private _onEnd As New AsyncCallback(AddressOf onRunEndInRunnerThread)

    End Class


End Namespace
