Imports PNML
Imports PNML.Collections
Imports PNMLUtilities
Imports Uniform01RandomGenerator = PNMLUtilities.Uniform01RandomGenerator
Imports System.ComponentModel


''' <summary>
''' a PNMLSimulation should segregate games from the world?
''' </summary>
''' <remarks>
''' It cannot be possibly more than one simulation of the same game.
''' </remarks>
Public Class PNMLSimulation

    ''' <summary>
    ''' Wraps one PNMLSimulator. onStarted runs on the thread calling StartIfPossible, and
    ''' onHalted is delivered through asyncRunEndObserver.
    ''' </summary>
    Public Sub New(ByVal game As PNMLGame, _
                   ByVal onStarted As ObserverDelegate, _
                   ByVal onHalted As ObserverDelegate, _
                   ByVal stopCriterionMet As Predicate, _
                   ByVal asyncRunEndObserver As ISynchronizeInvoke)
        _game = game
        _onHalted = onHalted
        _stopCriterionMet = stopCriterionMet
        _simulator = New PNMLSimulator(_game, stopCriterionMet, asyncRunEndObserver)
        _simulator.OnStart(onStarted)
        _simulator.OnEnd(onHalted)
    End Sub

    Private _simulator As PNMLSimulator
    Private _game As PNMLGame
    Private _onHalted As ObserverDelegate
    Private _stopCriterionMet As Predicate

    Public Sub StartIfPossible()
        If Not CanStart Then Exit Sub
        _simulator.Start()
    End Sub

    ''' <summary>
    ''' Returns with no error if there is no running simulator
    ''' The call waits until all other running jobs finish...
    ''' </summary>
    Public Sub HaltIfRunning()
        ' Halt returns at once when nothing is running.
        _simulator.Halt()
    End Sub
    Public Sub HaltIfRunningAndWait()
        _simulator.Halt()
        ' Polls every 100 ms until IsRunning is False. The runner clears it before it sends
        ' the end notification.
        While IsRunning
            System.Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' The simulator is running if there is one with IsRunning=TRUE
    ''' </summary>
    Public ReadOnly Property IsRunning() As Boolean
        Get
            If _simulator Is Nothing OrElse Not _simulator.IsRunning Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' there must be no simulator running and it is possible to advance...
    ''' </summary>
    Public ReadOnly Property CanStart() As Boolean
        Get
            ' A start is refused while running, once the criterion holds, or when the game
            ' cannot advance. StartIfPossible then does nothing.
            If IsRunning Then Return False
            If _stopCriterionMet.Invoke Then Return False
            Return _game.CanAdvance
        End Get
    End Property


End Class
