Option Strict On
Option Explicit On

Namespace PNML

    Public Class PNMLSimulation

        Public Sub StartIfPossible()
            If Not CanStart Then Return
            _simulator.Start()
        End Sub

        Public Sub HaltIfRunning()
            _simulator.Halt()
        End Sub

        ''' <summary>
        ''' Polls every 100 ms until the runner thread clears IsRunning, so this blocks the calling
        ''' thread.
        ''' </summary>
        Public Sub HaltIfRunningAndWait()
            _simulator.Halt()
            Do While IsRunning
                System.Threading.Thread.Sleep(100)
            Loop
        End Sub

        Public ReadOnly Property IsRunning() As Boolean
            Get
                If _simulator Is Nothing Then Return False
                Return _simulator.IsRunning()
            End Get
        End Property

        ''' <summary>
        ''' Checked in this order: not already running, stop criterion not yet met, and game state
        ''' able to advance. The criterion is tested before the possibly costly advance check.
        ''' </summary>
        Public ReadOnly Property CanStart() As Boolean
            Get
                If IsRunning Then Return False
                If _stopCriterionMet.Invoke Then Return False
                Return _gameState.CanAdvance()
            End Get
        End Property

        Public Sub New(ByVal gs As PNMLGameState, ByVal onStarted As PNMLUtilities.ObserverDelegate, ByVal onHalted As PNMLUtilities.ObserverDelegate, ByVal stopCriterionMet As PNMLUtilities.Predicate, ByVal asyncRunEndObserver As System.ComponentModel.ISynchronizeInvoke)
            MyBase.New()
            _gameState = gs
            _onHalted = onHalted
            _stopCriterionMet = stopCriterionMet
            ' The same stop criterion goes to the simulator, which checks it again during the run.
            _simulator = New PNMLSimulator(_gameState, stopCriterionMet, asyncRunEndObserver)
            _simulator.OnStart(onStarted)
            ' onHalted is passed on as an end observer. The simulator runs it through
            ' asyncRunEndObserver rather than on the runner thread.
            _simulator.OnEnd(onHalted)
        End Sub

        Private _gameState As PNMLGameState
        Private _simulator As PNMLSimulator
        Private _onHalted As PNMLUtilities.ObserverDelegate
        Private _stopCriterionMet As PNMLUtilities.Predicate

    End Class

End Namespace
