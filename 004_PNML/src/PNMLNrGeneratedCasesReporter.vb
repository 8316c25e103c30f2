Namespace PNML
    Public Class PNMLNrGeneratedCasesReporter

        Public ReadOnly Property Count() As Integer
            Get
                Return _NrCasesCounted.Value
            End Get
        End Property

        ''' <summary>
        ''' Counts one generated case for each production by an emitor transition that carries a
        ''' case. Production without a case is ignored.
        ''' </summary>
        Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal processingTime As Double)
            If Not trans.IsEmitor Then Return
            If job.work.tokenCase Is Nothing Then Return
            _NrCasesCounted.Value += 1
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
