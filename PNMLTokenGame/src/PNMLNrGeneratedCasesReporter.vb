' Counts cases from the game's production events, in two reporters that each subscribe in their
' constructor and keep an IntegerObservable count carrying the observer passed in. The generated
' reporter counts emitter productions that carry a case. The completed reporter counts collector
' productions only once nothing of that case is left in the game's markings.
Imports PNML
Imports PNMLUtilities

Public Class PNMLNrGeneratedCasesReporter

    Private _game As PNMLGame

    Public Sub New(ByVal game As PNMLGame, ByVal obs As ObserverDelegate)
        _game = game
        _NrCasesCounted.AddObserver(obs)
        game.OnProduction(New PNMLJobObserverDelegate(AddressOf reflectProduction))
    End Sub

    Private _NrCasesCounted As New IntegerObservable(0)
    Public ReadOnly Property Count() As Integer
        Get
            Return _NrCasesCounted.Value
        End Get
    End Property

    Private Sub reflectProduction(ByVal job As PNMLJob, _
                                  ByVal trans As PNMLTransition, _
                                  ByVal processingTime As Double)
        'only take into account production by emitters:
        If Not trans.IsEmitter Then Exit Sub
        ' Emitter productions without a case are not counted.
        If job.work.tokenCase Is Nothing Then Exit Sub
        _NrCasesCounted.Value += 1
    End Sub

End Class

Public Class PNMLNrCompletedCasesReporter

    Private _game As PNMLGame

    Public Sub New(ByVal game As PNMLGame, ByVal obs As ObserverDelegate)
        _game = game
        _NrCasesCounted.AddObserver(obs)
        game.OnProduction(New PNMLJobObserverDelegate(AddressOf reflectProduction))
    End Sub

    Private _NrCasesCounted As New IntegerObservable(0)
    Public ReadOnly Property Count() As Integer
        Get
            Return _NrCasesCounted.Value
        End Get
    End Property

    Private Sub reflectProduction(ByVal job As PNMLJob, _
                                  ByVal trans As PNMLTransition, _
                                  ByVal processingTime As Double)
        'only take into account production into sinks:
        If job.work.tokenCase Is Nothing Then Exit Sub
        If Not trans.IsCollector Then Exit Sub
        ' A case is complete only when no place holds a token of it and no transition holds a job
        ' for it, so a collector firing while parts of the case remain elsewhere adds nothing.
        If _game.State.placeMarking.SomeTokenFor(job.work.tokenCase) IsNot Nothing Then Exit Sub
        If _game.State.transitionMarking.SomeJobFor(job.work.tokenCase) IsNot Nothing Then Exit Sub
        _NrCasesCounted.Value += 1
    End Sub

End Class
