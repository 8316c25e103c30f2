Namespace PNML
    Public Class PNMLNrCompletedCasesReporter

        Public ReadOnly Property Count() As Integer
            Get
                Return _NrCasesCounted.Value
            End Get
        End Property

        ''' <summary>
        ''' A case counts as completed when a collector produces for it and no token or job for that
        ''' case is left anywhere in the game state.
        ''' </summary>
        Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal processingTime As Double)
            If job.work.tokenCase Is Nothing Then Return
            If Not trans.IsCollector Then Return
            If _gameState.placeMarking.SomeTokenFor(job.work.tokenCase) Is Nothing AndAlso _
               _gameState.transitionMarking.SomeJobFor(job.work.tokenCase) Is Nothing Then
                ' A case is counted once only if no token or job for it is left when a later
                ' production checks.
                _NrCasesCounted.Value += 1
            End If
        End Sub

        Public Sub New(ByVal gs As PNMLGameState, ByVal obs As PNMLUtilities.ObserverDelegate)
            MyBase.New()
            _gameState = gs
            _NrCasesCounted.AddObserver(obs)
            gs.OnProduction(AddressOf reflectProduction)
        End Sub

        Private _gameState As PNMLGameState
        Private _NrCasesCounted As New PNMLUtilities.IntegerObservable(0)

    End Class

End Namespace
