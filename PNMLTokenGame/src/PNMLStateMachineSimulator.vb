' Walks the game as a state machine by following one token. It starts at the first marked place,
' then each step picks a random outgoing transition and output place, consumes one token, produces
' into that place and moves there, until MustStop holds or no way on exists.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities
Imports System.ComponentModel


Public Class PNMLStateMachineSimulator : Inherits PNMLSimulator

    Private rndGen As New Uniform01RandomGenerator

    Public Sub New(ByVal game As PNMLGame, _
                   ByVal stopCriterionMet As Predicate, _
                   ByVal asyncRunEndObserver As ISynchronizeInvoke)
        MyBase.New(game, stopCriterionMet, asyncRunEndObserver)
    End Sub

    Public Overrides Sub Run()
        'first find somewhere with a token:
        Dim cpp As PNMLPlace = Nothing
        For Each pp As PNMLPlace In Game.State.placeMarking
            If Not pp.Marking.IsEmpty Then cpp = pp : Exit For
        Next
        'if the net has only one token, then...
        Do While Not MustStop AndAlso cpp IsNot Nothing
            Dim cpt As PNMLTransition = cpp.Postset.Any(rndGen)
            If cpt Is Nothing Then Exit Do
            Dim cpOutput As PNMLRefOrPlace = cpt.AnyOutput(rndGen)
            ' A transition without output ends the walk before anything is consumed.
            If cpOutput Is Nothing Then
                cpp = Nothing
            Else
                Dim npp As PNMLPlace = cpOutput.MyPlace
                'simulate a production/consumption of a single anonymous token
                Dim consumptionSimulation As New PNMLPlaceMarking
                ' Only one randomly picked token of the current place is consumed; any others
                ' stay.
                consumptionSimulation(cpp).Add(Game.State.placeMarking(cpp).Any(rndGen))
                Game.TryToConsume(cpt, consumptionSimulation, Nothing)
                Game.TryToProduce(cpt, npp)
                cpp = npp
            End If
        Loop
    End Sub

End Class
