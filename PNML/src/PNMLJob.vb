Option Explicit On

' A PNMLJob is needed to specify a PNMLWorkSpec.
Imports PNML.Collections
Imports PNMLUtilities
Namespace PNML


''' <summary>
''' Work allocated to a worker for ProcessingTime units of time. Equality depends on Id alone, while
''' Matches compares worker and work.
''' </summary>
Public Class PNMLJob
    Implements IPNMLJobSpec

    ' Implementation ...
    Private _work As PNMLTokenContent
    Private _worker As IPNMLActor
    Private _processingTime As Double
    Private _id As Long
    Private Shared _idGen As New IdFactory


    ' A job is allocated to an actor (the worker: player in case sensitive transitions and roles)
    ' for handling some work (a set of tokens handled by transitions assigned to the worker/player.
    ' The processing of the job is expected to end after processingtime units of time, where the result
    ' work is to be posted to output places of the assigned transition.
    ' As says in the first remark in Firing, this job is then allocated to the reception
    ' with the help of IJobs implementations 

    ' Version E modifications:
    ' Work has been changed from a set of place contents to TokenContent
    '   (see the comments in PNMLWorkSpec for details)
    ' worker has been changed from a Player to an Actor, allowing
    ' for worker to be non player if useIndividualScores on a transition, and allowing the
    ' description of a job without necessarily mentioning worker.
    Public ReadOnly Property Work As PNMLTokenContent
        Get
            Return _work
        End Get
    End Property

    Public ReadOnly Property Worker As IPNMLActor
        Get
            Return _worker
        End Get
    End Property

    Public ReadOnly Property ProcessingTime As Double
        Get
            Return _processingTime
        End Get
    End Property

    Public ReadOnly Property Id As Long
        Get
            Return _id
        End Get
    End Property


    Public Sub New(ByVal work As PNMLTokenContent, ByVal worker As IPNMLActor, ByVal processingTime As Double)
        ' Ids come from a Shared factory, so they are unique among the jobs of all documents in
        ' the process.
        _id = _idGen.NextId
        _work = work
        _worker = worker
        _processingTime = processingTime
    End Sub

    ''' <summary>
    ''' A job whose processing time is drawn later, by its transition.
    ''' </summary>
    Public Sub New(ByVal work As PNMLTokenContent, ByVal worker As IPNMLActor)
        Me.New(work, worker, 0)
    End Sub
    Public Function CloneTo(ByVal doc As PNMLDocument) As PNMLJob
        Dim p As IPNMLActor
        ' Players are not strongly copied,
        ' for coding simplicity and speed,
        ' but with solid foundations in view to later use
        ' (games over networks)
        Dim wrk As PNMLTokenContent = Nothing
        If Me.Work IsNot Nothing Then
            wrk = Me.Work ' Assumed immutable

        End If
        p = Nothing
        If Me.Worker IsNot Nothing Then
            ' The worker is cloned into doc, but the work content is shared.
            p = Me.Worker.CloneTo(doc)
        End If
        ' The copy gets a new Id, so it is never Equals to this job.
        Return New PNMLJob(Me.Work, p, Me.ProcessingTime)
    End Function


    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If Not (TypeOf obj Is PNMLJob) Then Return False
        Return EqualsJob(DirectCast(obj, PNMLJob))
    End Function

    Public Function EqualsJob(ByVal job As PNMLJob) As Boolean
        If job Is Nothing Then Return False
        ' Two distinct jobs with the same worker and work are still unequal.
        Return Id = job.Id
    End Function


    Private Function PNMLWorkSpec_Matches(ByVal job As PNMLJob) As Boolean Implements IPNMLJobSpec.Matches
        If job Is Nothing Then Return False
        ' Players must be primarily compared for speed, and then for content.
        If job.Worker IsNot Me.Worker Then Return False
        ' Two jobs without work match on worker alone.
        If job.Work Is Nothing AndAlso Work Is Nothing Then Return True
        If job.Work Is Nothing OrElse Work Is Nothing Then Return False
        Return job.Work.CompareTo(Work) = 0
    End Function
End Class

End Namespace
