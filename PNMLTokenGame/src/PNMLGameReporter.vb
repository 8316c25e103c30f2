Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Public Class PNMLGameReporter : Inherits PNMLGameReport

    Private _game As PNMLGame
    Public ReadOnly Property GameStateBeingMonitored() As PNMLGame
        Get
            Return _game
        End Get
    End Property

    Public Sub New()
        _original = Me
    End Sub

    ''' <summary>
    ''' The previous game is detached before the new one is attached, so switching games never
    ''' reports the same event twice. Each call ends with Clear.
    ''' </summary>
    Public Sub Monitor(ByVal gameState As PNMLGame)
        If _game IsNot Nothing Then
            ' New delegate instances compare equal to the registered ones because they have
            ' the same target and method.
            _game.OnConsumptionDont(New PNMLJobObserverDelegate(AddressOf reflectConsumption))
            _game.OnProductionDont(New PNMLJobObserverDelegate(AddressOf reflectProduction))
        End If

        _game = gameState
        _lastReportedMarkerTime = Double.NegativeInfinity

        If _game IsNot Nothing Then
            _game.OnConsumption(New PNMLJobObserverDelegate(AddressOf reflectConsumption))
            _game.OnProduction(New PNMLJobObserverDelegate(AddressOf reflectProduction))
            _totalRoleTime = AllocatedRoleTime
            _startTime = Now
        Else
            'this => DTP: there are no cases and no more throughput time
            _totalRoleTime = New Map2Double(0)
            ' NegativeInfinity marks that no game is being monitored.
            _startTime = Double.NegativeInfinity
        End If

        Clear()
    End Sub

    Private _startTime As Double = Double.NegativeInfinity
    Public ReadOnly Property StartTime() As Double
        Get
            Return _startTime
        End Get
    End Property
    ''' <summary>
    ''' Requires a monitored game, since it reads _game.State.
    ''' </summary>
    Public ReadOnly Property Now() As Double
        Get
            Return _game.State.Now
        End Get
    End Property

    Private _totalRoleTime As IMap2Double = New Map2Double(0)
    Public Overloads Overrides ReadOnly Property TotalRoleTime() As IMap2Double
        Get
            Return _totalRoleTime
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property AllocatedRoleTime() As IMap2Double
        Get
            Return _game.State.transitionMarking.AllocatedRoleTime(Now)
        End Get
    End Property

    Private Sub reflectConsumption(ByVal job As PNMLJob, _
                                   ByVal trans As PNMLTransition, _
                                   ByVal processingTime As Double)
        If _game Is Nothing Then Exit Sub
        ' Role time accumulates only for jobs whose worker has a role, keyed by that role. A job
        ' without work is pooled under the Nothing case key, as in reflectProduction.
        Me(If(job.work Is Nothing, Nothing, job.work.tokenCase)).ReflectConsumption(job, trans, Now, processingTime)
        If job.worker IsNot Nothing AndAlso job.worker.Role IsNot Nothing Then
            With _totalRoleTime
                .Item(job.worker.Role) += processingTime
            End With
        End If
    End Sub

    Private Sub reflectProduction(ByVal job As PNMLJob, _
                                   ByVal trans As PNMLTransition, _
                                   ByVal processingTime As Double)
        If _game Is Nothing Then Exit Sub
        If job.work Is Nothing OrElse job.work.tokenCase Is Nothing Then
            ' Jobs without a case are pooled under the Nothing case key. The last argument
            ' tells whether tokens of that case remain in any place.
            Me(CType(Nothing, PNMLCase)).ReflectProduction(job, trans, Now, Not _game.State.placeMarking.SomeTokenFor(Nothing) Is Nothing)
        Else
            Me(job.work.tokenCase).ReflectProduction(job, trans, Now, Not _game.State.placeMarking.SomeTokenFor(job.work.tokenCase) Is Nothing)
        End If
    End Sub

    Public Overloads Overrides Function ToTable(ByVal fullMode As Boolean) As Data.DataTable
        'a clone has also the merged work times....
        updateWaitingTimes()
        ' Waiting times are synced first, so the table covers time up to Now.
        Return Clone.ToTable(fullMode)
    End Function

    Public Overloads Overrides Function RolesToTable() As Data.DataTable
        'a clone has also the merged work times....
        updateWaitingTimes()
        Return Clone.RolesToTable()
    End Function

    Public Overloads Overrides Function AggregatedBySourceAndSink() As PNMLGameReport
        'before aggregating I must sync waiting times
        updateWaitingTimes()
        Return MyBase.AggregatedBySourceAndSink()
    End Function

    ''' <summary>
    ''' Monitor starts it again for each game.
    ''' </summary>
    Private _lastReportedMarkerTime As Double = Double.NegativeInfinity
    Private Sub updateWaitingTimes()
        ' The update runs at most once per simulated time: for example, two reports at Now = 5
        ' update only once.
        If Not (Now > _lastReportedMarkerTime) Then Exit Sub
        _lastReportedMarkerTime = Now
        'if nothing has changed than there is nothing to do...
        For Each c As PNMLCase In Cases
            Me(c).UpdateWaitingTime(_lastReportedMarkerTime)
        Next
        'and the orphan case if needed:
        Me(CType(Nothing, PNMLCase)).UpdateWaitingTime(Now)
    End Sub

End Class
