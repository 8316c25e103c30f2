' Keeps pending jobs grouped by production time: a SortedList maps each time to a
' PNMLTransitionMarking, which maps transitions to bags of jobs, so iterating the keys visits
' times in ascending order. Queries about what happens next read the earliest time whose marking
' still has jobs. Removal only takes jobs from that earliest slot and drops any slot it empties.
' _busyActors caches the workers of pending jobs. ActorIsAvailable builds it lazily, Add and
' RemoveSomeMatchIfNext keep it current once built, and the clearing methods discard it. All
' members are private and reached through the implemented interfaces.
Option Strict

Namespace PNML.Collections

#Region "Job Trees"


#Region "Timed Transition Marking"

Public NotInheritable Class PNMLTimedTransitionMarking

    Implements IPNMLTimedTransitionMarking

    ''' <summary>
    ''' Keys are Double times, kept in ascending order by the SortedList, and the values are
    ''' PNMLTransitionMarking instances.
    ''' </summary>
    Private _transitionMarkingsByTime As New SortedList
    ''' <summary>
    ''' Nothing means the worker cache is not built yet, and ActorIsAvailable rebuilds it when it is
    ''' next needed.
    ''' </summary>
    Private _busyActors As PNMLIActors = Nothing

    ''' <summary>
    ''' Each transition is looked up in doc by Id. One that is missing there, or is not a
    ''' PNMLTransition, is dropped along with its jobs. Jobs are cloned slot by slot, and the copy
    ''' starts with no worker cache.
    ''' </summary>
    Private Function CloneTo(ByVal doc As PNMLDocument) As IPNMLTimedTransitionMarking Implements IPNMLTimedTransitionMarkingRO.CloneTo
        Dim ret As IPNMLTimedTransitionMarking = New PNMLTimedTransitionMarking()
        For Each t As Double In ProductionTimes
            For Each tran As PNMLTransition In item(t)
                Dim tran2 As PNMLNetElement = doc.NetElementByID(tran.Id)
                If tran2 IsNot Nothing AndAlso TypeOf (tran2) Is PNMLTransition Then
                    For Each job As PNMLJob In PendingJobsFor(t, tran)
                        ret.Add(CType(tran2, PNMLTransition), t, job.CloneTo(doc))
                    Next
                End If
            Next
        Next
        Return ret
    End Function
    Private ReadOnly Property HasNoJobs() As Boolean Implements IPNMLTimedTransitionMarkingRO.HasNoJobs
        Get
            ' True exactly when NextProductionTime finds no slot holding jobs.
            Return NextProductionTime = Double.PositiveInfinity
        End Get
    End Property
    Private ReadOnly Property NextProductionTime() As Double Implements IPNMLTimedTransitionMarkingRO.NextProductionTime
        ' if no more jobs, return +infinity; otherwise the earliest time with jobs (trans enabled by time o')
        Get
            ' Scans keys in ascending order and skips slots whose marking has no jobs. With an
            ' empty slot at 1.0 and a slot with jobs at 3.0, the result is 3.0.
            For Each de As DictionaryEntry In _transitionMarkingsByTime
                Dim t As Double = DirectCast(de.Key, Double)
                ' Time "queue" contains transMarkings
                If Not item(t).HasNoJobs Then Return t
            Next
            Return Double.PositiveInfinity
        End Get
    End Property
    ''' <summary>
    ''' Uses the unfiltered time enumeration and stops at the first time where trans has at least
    ''' one job.
    ''' </summary>
    Private Function NextProductionTimeFor(ByVal trans As PNMLTransition) As Double Implements IPNMLTimedTransitionMarkingRO.NextProductionTimeFor
        ' if no more jobs, return +infinity; otherwise the earliest time with jobs (trans enabled by time o')
        For Each t As Double In ProductionTimes
            ' Time "queue" contains transMarkings
            If item(t).SomeJobFor(trans) IsNot Nothing Then Return t
        Next
        Return Double.PositiveInfinity
    End Function
    Private ReadOnly Property ProductionTimes() As IPNMLTimeEnumerable Implements IPNMLTimedTransitionMarkingRO.ProductionTimes
        Get
            Return New PNMLTransitionMarkingTimeEnumerable(Me)
        End Get
    End Property
    ''' <summary>
    ''' The filtered enumeration skips every time at which trans has no job.
    ''' </summary>
    Private Function ProductionTimesFor(ByVal trans As PNMLTransition) As IPNMLTimeEnumerable Implements IPNMLTimedTransitionMarkingRO.ProductionTimesFor
        Return New PNMLTransitionMarkingTimeEnumerable(Me, trans)
    End Function
    ''' <summary>
    ''' Yields the time keys of the owning marking in ascending order; given a transition, only
    ''' the times at which it has a job.
    ''' </summary>
    Private Class PNMLTransitionMarkingTimeEnumerable
        Implements IPNMLTimeEnumerable

        Private _ttm As PNMLTimedTransitionMarking
        Private _trans As PNMLTransition
        Sub New(ByVal ttm As PNMLTimedTransitionMarking)
            _ttm = ttm
        End Sub
        Sub New(ByVal ttm As PNMLTimedTransitionMarking, ByVal trans As PNMLTransition)
            _ttm = ttm
            _trans = trans
        End Sub
        Private Class PNMLTimeEnumerator
            Implements IPNMLTimeEnumerator

            Private _timeEnumerator As IEnumerator
            Private _ttm As PNMLTimedTransitionMarking
            Private _trans As PNMLTransition
            Sub New(ByVal ttm As PNMLTimedTransitionMarking, ByVal trans As PNMLTransition)
                _timeEnumerator = ttm._transitionMarkingsByTime.Keys.GetEnumerator()
                _ttm = ttm
                _trans = trans
            End Sub
            Private ReadOnly Property Current() As Double Implements IPNMLTimeEnumerator.Current
                Get
                    Return DirectCast(_timeEnumerator.Current, Double)
                End Get
            End Property
            ''' <summary>
            ''' Advances the key enumerator until a time qualifies. Without a transition filter
            ''' every key qualifies, including keys whose marking is empty.
            ''' </summary>
            Private Function MoveNext() As Boolean Implements IPNMLTimeEnumerator.MoveNext
                Do While _timeEnumerator.MoveNext()
                    If _trans Is Nothing OrElse _ttm.item(Current).SomeJobFor(_trans) IsNot Nothing Then Return True
                Loop
                Return False
            End Function
            Private Sub Reset() Implements IPNMLTimeEnumerator.Reset
                _timeEnumerator.Reset()
            End Sub
        End Class
        Private Function GetEnumerator() As IPNMLTimeEnumerator Implements IPNMLTimeEnumerable.GetEnumerator
            Return New PNMLTimeEnumerator(_ttm, _trans)
        End Function
    End Class


#Region "Adding and removing jobs"

    ''' <summary>
    ''' The non-generic SortedList returns Nothing for a missing key. A call with PositiveInfinity,
    ''' which means no jobs, therefore yields Nothing, and callers check for it.
    ''' </summary>
    Private Function item(ByVal time As Double) As PNMLTransitionMarking
        Return CType(_transitionMarkingsByTime.Item(time), PNMLTransitionMarking)
    End Function
    ''' <summary>
    ''' Creates and registers an empty marking the first time a time is used, so Add never has to
    ''' check.
    ''' </summary>
    Private Function itemToAdd(ByVal time As Double) As PNMLTransitionMarking
        Dim ret As PNMLTransitionMarking = item(time)
        If ret Is Nothing Then
            ret = New PNMLTransitionMarking
            _transitionMarkingsByTime.Add(time, ret)
        End If
        Return ret
    End Function
    Private ReadOnly Property TransitionsWithJobs() As IPNMLTransitionEnumerable Implements IPNMLTimedTransitionMarkingRO.TransitionsWithJobs
        Get
            Dim ret As New PNMLTransitions
            ' A transition with jobs at several times is added once per slot; whether duplicates
            ' collapse is up to PNMLTransitions.
            For Each trmk As PNMLTransitionMarking In _transitionMarkingsByTime.Values
                For Each trans As PNMLTransition In trmk
                    ret.Add(trans)
                Next
            Next
            Return ret
        End Get
    End Property
    Private Function HasJobs(ByVal trans As PNMLTransition) As Boolean Implements IPNMLTimedTransitionMarkingRO.HasJobs
        For Each trmk As PNMLTransitionMarking In _transitionMarkingsByTime.Values
            For Each tran2 As PNMLTransition In trmk
                ' Matches with Equals, and each slot's enumeration yields only transitions whose
                ' job bag is non-empty.
                If tran2.Equals(trans) Then Return True
            Next
        Next
        Return False
    End Function
    Private Function Count(ByVal trans As PNMLTransition) As Integer Implements IPNMLTimedTransitionMarkingRO.Count
        Dim total As Integer = 0
        For Each de As DictionaryEntry In _transitionMarkingsByTime
            Dim trmk As PNMLTransitionMarking = CType(de.Value, PNMLTransitionMarking)
            total += trmk.Count(trans)
        Next
        Return total
    End Function

    Private Sub Add(ByVal trans As PNMLTransition, ByVal time As Double, ByVal job As PNMLJob) Implements IPNMLTimedTransitionMarkingWO.Add
        itemToAdd(time).Add(trans, job)
        ' The cache is updated only once it exists. Before that, ActorIsAvailable rebuilds it from
        ' all slots.
        If _busyActors IsNot Nothing AndAlso job.Worker IsNot Nothing Then
            _busyActors.Add(job.Worker)
        End If
    End Sub

    Private Function RemoveSomeMatchIfNext(ByVal trans As PNMLTransition, ByVal jobSpec As IPNMLJobSpec) As PNMLJob Implements IPNMLTimedTransitionMarkingWO.RemoveSomeMatchIfNext
        ' Only the earliest slot is searched. With jobs at 2.0 and 5.0, a spec that matches only
        ' the job at 5.0 gets Nothing.
        Dim nextTime As Double = NextProductionTime()
        Dim trmk As PNMLTransitionMarking = item(nextTime)
        If trmk Is Nothing Then Return Nothing
        Dim ret As PNMLJob = trmk.RemoveSomeMatch(trans, jobSpec)
        If ret Is Nothing Then Return Nothing
        If ret.Worker IsNot Nothing AndAlso _busyActors IsNot Nothing Then
            _busyActors.Remove(ret.Worker)
        End If
        ' Dropping an emptied slot keeps exhausted times out of the list, so the next call moves
        ' on to the following time.
        If trmk.HasNoJobs Then _transitionMarkingsByTime.Remove(nextTime)
        Return ret
    End Function

#End Region
    Private Sub IRecursivelyClearable_RecursivelyClear() Implements IRecursivelyClearable.RecursivelyClear
        For Each trmk As PNMLTransitionMarking In _transitionMarkingsByTime.Values
            trmk.RecursivelyClear()
        Next
        _transitionMarkingsByTime.Clear()
        _busyActors = Nothing
    End Sub

    Private Sub Clear(ByVal trans As PNMLTransition) Implements IPNMLTimedTransitionMarkingWO.Clear
        ' Emptied times are collected first and removed after the loop, because removing
        ' SortedList keys while enumerating them invalidates the enumerator.
        Dim toForget As New ArrayList
        For Each time As Double In ProductionTimes
            Dim trmk As PNMLTransitionMarking = item(time)
            If trmk Is Nothing Then Return
            trmk.Clear(trans)
            If trmk.HasNoJobs Then toForget.Add(time)
        Next
        For Each time As Double In toForget
            _transitionMarkingsByTime.Remove(time)
        Next
        ' The cache is discarded because the workers of the removed jobs are not tracked one by
        ' one; it is rebuilt on next use.
        _busyActors = Nothing
    End Sub

    ''' <summary>
    ''' For each worker role, sums time minus now over all pending jobs. With now = 3 and jobs for
    ''' role R at 5 and 7, R gets 2 + 4 = 6. Jobs with no worker, or whose worker has no role, add
    ''' nothing.
    ''' </summary>
    Private Function AllocatedRoleTime(ByVal now As Double) As IMap2Double Implements IPNMLTimedTransitionMarkingRO.AllocatedRoleTime
        Dim ret As Map2Double = New Map2Double(0)
        For Each time As Double In ProductionTimes
            For Each trans As PNMLTransition In item(time)
                For Each job As PNMLJob In item(time).JobsFor(trans)
                    If job.Worker Is Nothing OrElse job.Worker.Role Is Nothing Then
                    Else
                        ret(job.Worker.Role) += time - now
                    End If
                Next
            Next
        Next
        Return ret
    End Function

    Private Function ActorIsAvailable(ByVal actor As IPNMLActor) As Boolean Implements IPNMLTimedTransitionMarkingRO.ActorIsAvailable
        ' With no pending job every actor is available and the cache stays unbuilt. Otherwise the
        ' workers of all jobs at all times are collected once.
        If _busyActors Is Nothing Then
            If SomeNextJob Is Nothing Then Return True
            _busyActors = New PNMLIActors
            For Each time As Double In ProductionTimes
                Dim trmk As PNMLTransitionMarking = item(time)
                For Each trans As PNMLTransition In trmk
                    For Each job As PNMLJob In trmk.JobsFor(trans)
                        _busyActors.Add(job.Worker)
                    Next
                Next
            Next
        End If
        Return Not _busyActors.Contains(actor)
    End Function

    Private Function AnyNextJobFor(ByVal trans As PNMLTransition, ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLJob Implements IPNMLTimedTransitionMarkingRO.AnyNextJobFor
        ' Only the earliest slot is consulted, so a transition whose jobs all lie later gets
        ' Nothing.
        Dim trmk As PNMLTransitionMarking = item(NextProductionTime)
        If trmk Is Nothing Then Return Nothing
        Return trmk.AnyJobFor(trans, gen)
    End Function

    ''' <summary>
    ''' Times are searched in ascending order, so the job returned comes from the earliest slot
    ''' holding a job for tokenCase.
    ''' </summary>
    Private Function SomeJobFor(ByVal tokenCase As PNMLCase) As PNMLJob Implements IPNMLTimedTransitionMarkingRO.SomeJobFor
        For Each time As Double In ProductionTimes
            Dim job As PNMLJob = item(time).SomeJobFor(tokenCase)
            If job IsNot Nothing Then Return job
        Next
        Return Nothing
    End Function
    Private Function PendingJobsFor(ByVal time As Double, ByVal trans As PNMLTransition) As IPNMLJobEnumerable Implements IPNMLTimedTransitionMarkingRO.PendingJobsFor
        Dim trmk As PNMLTransitionMarking = item(time)
        If trmk IsNot Nothing Then Return trmk.JobsFor(trans)
        ' Static keeps one empty bag per marking instance, returned for every time with no slot.
        ' The same object comes back each time, so callers should only read it.
        Static bag As New PNMLJobBag
        Return bag
    End Function

    Private Function SomeNextJobFor(ByVal trans As PNMLTransition) As PNMLJob Implements IPNMLTimedTransitionMarkingRO.SomeNextJobFor
        Dim t As Double = NextProductionTime()
        ' A job is returned only when trans's earliest time is also the overall earliest time. If
        ' the earliest slot is at 4.0 and trans's first job is at 6.0, the result is Nothing.
        If t = NextProductionTimeFor(trans) Then
            Return item(t).SomeJobFor(trans)
        End If
        Return Nothing
    End Function

    Private ReadOnly Property SomeNextJob() As PNMLJob
        Get
            ' Looks only at the first transition yielded by the earliest slot.
            For Each trans As PNMLTransition In TransitionsToProduceNext
                Return SomeNextJobFor(trans)
            Next
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property TransitionsToProduceNext() As IPNMLTransitionEnumerable Implements IPNMLTimedTransitionMarkingRO.TransitionsToProduceNext
        Get
            ' Returns the stored marking for the earliest time itself, not a copy. With no pending
            ' jobs, item gives Nothing and an empty PNMLTransitions is returned instead.
            Dim trmk As PNMLTransitionMarking = item(NextProductionTime)
            If trmk Is Nothing Then Return New PNMLTransitions
            Return trmk
        End Get
    End Property

    Private Interface IPNMLTransitionMarkingEnumerable
        Function GetEnumerator() As IPNMLTransitionMarkingEnumerator
    End Interface
    Private Interface IPNMLTransitionMarkingEnumerator
        ReadOnly Property Current() As PNMLTransitionMarking
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface
End Class

#End Region


#End Region

End Namespace
