' Keeps one statistics record per case, plus one for events that have no case, and updates them as
' transitions consume and produce tokens. New reports are derived from these records by merging
' them into groups, averaging their totals or filtering them. The records and role utilisation can
' also be rendered as DataTables. Every derived report copies the same _original reporter, which
' it reads for monitoring start time, current time, role times and the per-case collection counts
' used by ToTable. Records are created and replaced only through the default item property;
' derived reports hold clones or newly combined records rather than the records of the report they
' came from.
Imports PNMLUtilities

Imports PNML
Imports System.Data

Imports System.Collections.Hashtable

''' <summary>
''' A report is either filled event by event through ReflectConsumption and ReflectProduction on its
''' records, or built from another report by aggregated or filtered.
''' </summary>
Public Class PNMLGameReport
    ''' <summary>
    ''' Each derived report copies this unchanged, so it reads live times and collection counts from
    ''' the same source as the report it was built from.
    ''' </summary>
    Protected _original As PNMLGameReporter
    Protected _isAggregated As Boolean = False
    Public ReadOnly Property IsDerived() As Boolean
        Get
            ' True whenever _original is another object, as for every report built by aggregated
            ' or filtered, since those are new objects that copy the source's _original.
            Return _original IsNot Me
        End Get
    End Property
    Public ReadOnly Property IsAggregated() As Boolean
        Get
            Return _isAggregated
        End Get
    End Property

    Private _caseReports As New Hashtable
    ''' <summary>
    ''' The caseless record lives outside the Hashtable because a Hashtable rejects Nothing as a
    ''' key; item maps a Nothing case to this field.
    ''' </summary>
    Private _uncasedReport As New PNMLCaseReport(Nothing)
    Protected ReadOnly Property Cases() As System.Collections.IEnumerable
        Get
            ' Hashtable key order is unspecified, so callers must not rely on the order of cases.
            Return _caseReports.Keys()
        End Get
    End Property

    Private Delegate Function ComparePNMLCaseReportDelegate(ByVal cr1 As PNMLCaseReport, ByVal cr2 As PNMLCaseReport) As Boolean
    Private Delegate Function ModifyPNMLCaseReportDelegate(ByVal cr As PNMLCaseReport) As PNMLCaseReport
    Private Delegate Function SelectPNMLCaseReportDelegate(ByVal cr As PNMLCaseReport) As Boolean

    ''' <summary>
    ''' Builds a grouped report: each case either starts a new group, keyed by that case, or is
    ''' merged into an existing group or into the caseless record. For example, cases A, B and C
    ''' where the comparer equates A and C give two groups, A holding A+C and B on its own.
    ''' </summary>
    Private Function aggregated(ByVal comparer As ComparePNMLCaseReportDelegate) As PNMLGameReport
        Dim aggregate As New PNMLGameReport
        aggregate._original = Me._original
        aggregate._isAggregated = True
        ' The source's caseless record is shared here, not cloned, but it is never altered,
        ' because each merge stores the new object returned by Combined.
        aggregate.item(Nothing) = Me.item(Nothing)
        Dim combiCases As New Hashtable
        For Each tCase As PNMLCase In Me._caseReports.Keys
            Dim combiCase As PNMLCase = Nothing
            ' Tests against each group's first member as it was in the source, not against the
            ' merged record. The first match wins, so which case keys a group depends on Hashtable
            ' order.
            For Each otherCase As PNMLCase In combiCases.Keys
                If comparer( _
                   Me.item(otherCase), _
                   Me.item(tCase) _
                  ) Then
                    combiCase = otherCase
                    Exit For
                End If
            Next
            ' A case opens a new group only when no group matches and the comparer also does not
            ' equate it with the caseless record.
            If combiCase Is Nothing AndAlso _
               Not comparer( _
                  Me.item(Nothing), _
                  Me.item(tCase) _
                  ) _
            Then
                combiCases.Add(tCase, Me.item(tCase))
                aggregate.item(tCase) = Me.item(tCase).Clone()
            Else
                ' When combiCase is Nothing this merges into the caseless record, through item's
                ' Nothing key.
                aggregate.item(combiCase) = _
                    aggregate.item(combiCase).Combined(Me.item(tCase))
            End If
        Next
        Return aggregate
    End Function

    Private Function CollapsedIntoSingleCase() As PNMLCaseReport
        ' AlwaysEquivalent returns True for the caseless record, so no group is ever opened and
        ' every case is combined into the caseless record, which is returned.
        Return aggregated(AddressOf PNMLCaseReport.AlwaysEquivalent).item(Nothing)
    End Function

    Public Overridable Function AggregatedBySourceAndSink() As PNMLGameReport
        ' HaveSameSourceAndSink returns False when comparing the caseless record with a case, so
        ' here cases only group among themselves.
        Return aggregated(AddressOf PNMLCaseReport.HaveSameSourceAndSink)
    End Function

    Public Function WithTotalsAveraged() As PNMLGameReport
        ' The ModifyPNMLCaseReportDelegate overload is chosen because AverageTotals returns a
        ' record rather than a Boolean.
        Return filtered(AddressOf PNMLCaseReport.AverageTotals)
    End Function

    ''' <summary>
    ''' Keeps every case and stores whatever the selector returns, without cloning, for the caseless
    ''' record too.
    ''' </summary>
    Private Function filtered(ByVal selector As ModifyPNMLCaseReportDelegate) As PNMLGameReport
        Dim filteredReport As New PNMLGameReport
        filteredReport._original = Me._original
        filteredReport._isAggregated = Me._isAggregated
        For Each tCase As PNMLCase In Me._caseReports.Keys
            filteredReport.item(tCase) = _
                selector(Me.item(tCase))
        Next
        filteredReport.item(Nothing) = _
            selector(Me.item(Nothing))
        Return filteredReport
    End Function

    ''' <summary>
    ''' Keeps clones of the records that pass. If the caseless record fails, the result keeps the
    ''' fresh empty one from its field initializer.
    ''' </summary>
    Private Function filtered(ByVal selector As SelectPNMLCaseReportDelegate) As PNMLGameReport
        Dim filteredReport As New PNMLGameReport
        filteredReport._original = Me._original
        filteredReport._isAggregated = Me._isAggregated
        For Each tCase As PNMLCase In Me._caseReports.Keys
            If selector(Me.item(tCase)) Then
                filteredReport.item(tCase) = Me.item(tCase).Clone()
            End If
        Next
        If selector(Me.item(Nothing)) Then
            filteredReport.item(Nothing) = Me.item(Nothing).Clone()
        End If
        Return filteredReport
    End Function

    Public Function Clone() As PNMLGameReport
        ' Everything accepts every record, so this is a copy made of cloned records.
        Return filtered(AddressOf PNMLCaseReport.Everything)
    End Function

    Public Function OnlyFromEmitterToCollector() As PNMLGameReport
        Return filtered(AddressOf PNMLCaseReport.FromEmitterToCollector)
    End Function

    Public Function OnlyComplete() As PNMLGameReport
        Return filtered(AddressOf PNMLCaseReport.IsComplete)
    End Function

    Public Function OnlyIncomplete() As PNMLGameReport
        Return filtered(AddressOf PNMLCaseReport.IsIncomplete)
    End Function

    Public Function Count() As Integer
        ' The caseless record counts only once some event has touched it.
        If PNMLCaseReport.IsUsed(_uncasedReport) Then
            Return _caseReports.Count + 1
        End If
        Return _caseReports.Count
    End Function

    Public ReadOnly Property TotalTimeBetweenEvents() As Double
        Get
            ' The span from earliest start to latest end over all records merged together; 0 when
            ' none was used.
            Return Me.CollapsedIntoSingleCase().TotalTime
        End Get
    End Property

    Public ReadOnly Property TotalTimeMonitored() As Double
        Get
            ' A start of NegativeInfinity means monitoring has not begun.
            If Double.IsNegativeInfinity(_original.StartTime) Then
                Return 0
            Else
                Return _original.Now() - _original.StartTime
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property TotalRoleTime() As IMap2Double
        Get
            Return Me._original.TotalRoleTime
        End Get
    End Property

    Public Overridable ReadOnly Property AllocatedRoleTime() As IMap2Double
        Get
            Return Me._original.AllocatedRoleTime
        End Get
    End Property

    ''' <summary>
    ''' One row per role with positive capacity, giving the share of that capacity spent busy over
    ''' the whole monitored time.
    ''' </summary>
    Public Overridable Function RolesToTable() As DataTable
        Dim table As New DataTable("utilization")
        table.Columns.Add(New DataColumn("role", GetType(PNMLRole)))
        table.Columns.Add(New DataColumn("rolename", GetType(String)))
        table.Columns.Add(New DataColumn("% busy", GetType(Double)))

        ' A Hidden column mapping keeps the role object out of the table's XML output.
        table.Columns("role").ColumnMapping = MappingType.Hidden

        Dim total As Double = Me.TotalTimeMonitored

        ' Returns the columns without rows when no time has been monitored, which also avoids
        ' dividing by zero below.
        If total = 0 Then
            Return table
        End If

        ' Busy time per role is total role time minus allocated role time, subtracted key by key.
        Dim busyMap As IMap2Double = Me.TotalRoleTime.ElementWise( _
          New DoubleOperationDelegate(AddressOf Map2Double.SubtractDouble), _
          Me.AllocatedRoleTime)

        For Each role As PNMLRole In busyMap.Domain()
            Dim cap As Integer = role.Count
            ' Roles with zero capacity are left out, so the divisor below is never zero.
            If cap > 0 Then
                Dim row As DataRow = table.NewRow
                row("role") = role
                If role.name = "" Then
                    row("rolename") = role.id
                Else
                    row("rolename") = role.name
                End If
                ' For example, 100 busy time units, capacity 2 and 200 monitored units give
                ' 100*100/(2*200) = 25.
                row("% busy") = 100 * busyMap(role) / (cap * total)
                table.Rows.Add(row)
            End If
        Next

        Return table
    End Function

    ''' <summary>
    ''' The columns depend on mode: a plain report has a case number and a yes/no completion column,
    ''' while an aggregated one has completion counts and collection counts per source and collector
    ''' pair. Each record only fills the columns the table has.
    ''' </summary>
    Public Overridable Function ToTable(ByVal fullMode As Boolean) As DataTable
        Dim table As New DataTable("cases")
        If Not IsAggregated Then
            table.Columns.Add(New DataColumn("case", GetType(Integer)))
        End If
        table.Columns.Add(New DataColumn("from", GetType(PNMLTransition)))
        table.Columns.Add(New DataColumn("to", GetType(PNMLTransition)))
        If IsAggregated Then
            table.Columns.Add(New DataColumn("collected", GetType(Integer)))
        End If
        If IsAggregated Then
            table.Columns.Add(New DataColumn("completed", GetType(Integer)))
        Else
            ' AddAsTableRows writes the completion count into this text column; the loop at the
            ' end turns it into yes or no.
            table.Columns.Add(New DataColumn("completed", GetType(String)))
        End If
        table.Columns.Add(New DataColumn("wait time", GetType(Double)))
        table.Columns.Add(New DataColumn("cycle time", GetType(Double)))
        table.Columns.Add(New DataColumn("work time", GetType(Double)))
        table.Columns.Add(New DataColumn("cost", GetType(Double)))
        If fullMode Then
            table.Columns.Add(New DataColumn("start time", GetType(Double)))
            table.Columns.Add(New DataColumn("end time", GetType(Double)))
            table.Columns.Add(New DataColumn("pending jobs", GetType(Integer)))
            table.Columns.Add(New DataColumn("productions", GetType(Integer)))
        End If
        ' Case rows come first. The caseless record gets a row only in the aggregated branch
        ' below.
        For Each tCase As PNMLCase In Me._caseReports.Keys
            Me.item(tCase).AddAsTableRows(table)
        Next
        ' Only aggregated tables have this column, so this block runs only in aggregated mode.
        If table.Columns.Contains("collected") Then
            Dim needToRemove As New Hashtable
            ' Sums collection counts per collector over every case of the source reporter, grouped
            ' by the case's source transition.
            For Each tCase As PNMLCase In Me._original.Cases()
                If Not needToRemove.ContainsKey(tCase.source) Then
                    needToRemove.Add(tCase.source, _
                       Me._original.item(tCase).NrCollections().Clone)
                Else
                    needToRemove(tCase.source) = CType(needToRemove(tCase.source), IMap2Double).ElementWise( _
                       New DoubleOperationDelegate(AddressOf Map2Double.AddDouble), _
                       Me._original.item(tCase).NrCollections() _
                    )
                End If
            Next
            Me.item(Nothing).AddAsTableRows(table)
            For Each row As DataRow In table.Rows
                ' A DBNull from or to fails the cast, and the empty Catch skips the row, leaving
                ' its collected cell empty.
                Try
                    Dim fromTrans As PNMLTransition = _
                        CType(row("from"), PNMLTransition)
                    Dim toTrans As PNMLTransition = _
                        CType(row("to"), PNMLTransition)
                    row("collected") = _
                      Convert.ToInt32(CType(needToRemove(fromTrans), IMap2Double)(toTrans))
                    ' Zeroing the pair keeps its count from being reported again in the extra rows
                    ' below.
                    CType(needToRemove(fromTrans), IMap2Double)(toTrans) = 0
                Catch ex As InvalidCastException
                End Try
            Next
            ' Adds a row with zero completions for every source and collector pair in the summed
            ' maps; pairs already matched above now hold 0.
            For Each fromTrans As PNMLTransition In needToRemove.Keys
                For Each toTrans As PNMLTransition In CType(needToRemove(fromTrans), IMap2Double).Domain()
                    Dim row As DataRow = table.NewRow()
                    row("from") = fromTrans
                    row("to") = toTrans
                    row("collected") = CType(needToRemove(fromTrans), IMap2Double)(toTrans)
                    row("completed") = 0
                    table.Rows.Add(row)
                Next
            Next
        End If
        If Not IsAggregated Then
            For Each row As DataRow In table.Rows
                ' The cell holds the count as text, which is converted back to a number here.
                If Convert.ToInt32(row("completed")) = 0 Then
                    row("completed") = "no"
                Else
                    row("completed") = "yes"
                End If
            Next
            table.Columns("completed").ColumnName = "completed?"
        End If
        Return table
    End Function

    ''' <summary>
    ''' Statistics for one case or merged group. Unemitted plus emitted counts the cases in the
    ''' record: 1 for a new record, and the sum of the merged records' counts after merging.
    ''' </summary>
    Protected Class PNMLCaseReport
        Private _case As PNMLCase
        Private _lastSink As PNMLTransition
        ''' <summary>
        ''' Start and end times stay NegativeInfinity until the first event.
        ''' </summary>
        Private _startTime As Double
        Private _endTime As Double
        Private _cycleTime As Double
        Private _totalCost As Double
        Private _totalAllocatedProcessingTime As Double
        Private _totalPastWaitingTime As Double
        Private _nrConsumptions As Integer
        Private _nrProductions As Integer
        Private _nrUnemittedCases As Integer
        Private _nrEmittedCases As Integer
        Private _nrCollectedCases As Integer
        Private _nrCompleteCases As Integer

        ''' <summary>
        ''' For example, a single case after its emission has 0 unemitted and 1 emitted, so this is
        ''' 1; three such cases merged give 3.
        ''' </summary>
        Private Function nrCases() As Integer
            Return Me._nrUnemittedCases + Me._nrEmittedCases
        End Function

        ''' <summary>
        ''' Jobs consumed but not yet produced. Waiting time accrues only while this is 0.
        ''' </summary>
        Private Function nrPendingJobs() As Integer
            Return Me._nrConsumptions - Me._nrProductions
        End Function

        Public Function TotalTime() As Double
            If Not IsUsed(Me) Then
                Return 0
            End If
            Return Me._endTime - Me._startTime
        End Function

        Private _nrCollections As IMap2Double

        Public Function NrCollections() As IMap2Double
            Return Me._nrCollections
        End Function

        ''' <summary>
        ''' Start of the current interval in which waiting time may accrue; NegativeInfinity before
        ''' any event.
        ''' </summary>
        Private _waitingSince As Double

        Public Sub New(ByVal tokenCase As PNMLCase)
            If tokenCase IsNot Nothing Then
                Me._case = tokenCase
            End If
            Me._lastSink = Nothing
            Me._startTime = Double.NegativeInfinity
            Me._endTime = Double.NegativeInfinity
            Me._cycleTime = 0
            Me._totalCost = 0
            Me._totalAllocatedProcessingTime = 0
            Me._totalPastWaitingTime = 0
            Me._nrConsumptions = 0
            Me._nrProductions = 0
            Me._nrUnemittedCases = 1
            Me._nrEmittedCases = 0
            Me._nrCollectedCases = 0
            Me._nrCompleteCases = 0
            Me._waitingSince = Double.NegativeInfinity
            Me._nrCollections = New Map2Double(0)
        End Sub

        ''' <summary>
        ''' Copies every field; the collections map is cloned, so the copy does not share it with
        ''' this record.
        ''' </summary>
        Public Function Clone() As PNMLCaseReport
            Dim copy As New PNMLCaseReport(Me._case)
            copy._lastSink = Me._lastSink
            copy._startTime = Me._startTime
            copy._endTime = Me._endTime
            copy._cycleTime = Me._cycleTime
            copy._totalCost = Me._totalCost
            copy._totalAllocatedProcessingTime = Me._totalAllocatedProcessingTime
            copy._totalPastWaitingTime = Me._totalPastWaitingTime
            copy._nrConsumptions = Me._nrConsumptions
            copy._nrProductions = Me._nrProductions
            copy._nrUnemittedCases = Me._nrUnemittedCases
            copy._nrEmittedCases = Me._nrEmittedCases
            copy._nrCollectedCases = Me._nrCollectedCases
            copy._nrCompleteCases = Me._nrCompleteCases
            copy._waitingSince = Me._waitingSince
            copy._nrCollections = Me._nrCollections.Clone
            Return copy
        End Function

        ''' <summary>
        ''' Sums the counts and totals of both records, takes the earliest real start and the latest
        ''' end, and keeps this record's case, so a merged group stays keyed by its first member.
        ''' </summary>
        Public Function Combined(ByVal otherCr As PNMLCaseReport) As PNMLCaseReport
            ' Two records of the same case, or two caseless records, are not summed; a clone of
            ' this record is returned instead.
            If Me._case Is otherCr._case Then
                Return Me.Clone()
            End If
            Dim combi As New PNMLCaseReport(Me._case)
            ' This record's last sink is kept unless it has none.
            If Me._lastSink IsNot Nothing Then
                combi._lastSink = Me._lastSink
            Else
                combi._lastSink = otherCr._lastSink
            End If
            ' A start of NegativeInfinity means no event yet, so the other report's start is taken
            ' instead of the minimum, on either side. The end needs no such check, since
            ' NegativeInfinity loses any Max.
            If Double.IsNegativeInfinity(Me._startTime) Then
                combi._startTime = otherCr._startTime
            ElseIf Double.IsNegativeInfinity(otherCr._startTime) Then
                combi._startTime = Me._startTime
            Else
                combi._startTime = Math.Min(Me._startTime, otherCr._startTime)
            End If
            combi._endTime = Math.Max(Me._endTime, otherCr._endTime)
            ' The waiting interval is taken from this record only; the other record's is dropped.
            combi._waitingSince = Me._waitingSince
            combi._cycleTime = Me._cycleTime + otherCr._cycleTime
            combi._totalCost = Me._totalCost + otherCr._totalCost
            combi._totalAllocatedProcessingTime = Me._totalAllocatedProcessingTime + otherCr._totalAllocatedProcessingTime
            combi._totalPastWaitingTime = Me._totalPastWaitingTime + otherCr._totalPastWaitingTime
            combi._nrConsumptions = Me._nrConsumptions + otherCr._nrConsumptions
            combi._nrProductions = Me._nrProductions + otherCr._nrProductions
            combi._nrUnemittedCases = Me._nrUnemittedCases + otherCr._nrUnemittedCases
            combi._nrEmittedCases = Me._nrEmittedCases + otherCr._nrEmittedCases
            combi._nrCollectedCases = Me._nrCollectedCases + otherCr._nrCollectedCases
            combi._nrCompleteCases = Me._nrCompleteCases + otherCr._nrCompleteCases
            combi._nrCollections = Me._nrCollections.ElementWise( _
                New DoubleOperationDelegate(AddressOf Map2Double.AddDouble), _
                otherCr._nrCollections _
            )
            Return combi
        End Function

        ''' <summary>
        ''' For example, with waiting since 5, no pending jobs and now 12, 7 is added and waiting
        ''' restarts at 12. With pending jobs, only the start moves, so that time is not counted as
        ''' waiting. Nothing changes before emission, after completion, or when now is not later.
        ''' </summary>
        Public Sub UpdateWaitingTime(ByVal now As Double)
            If now > Me._waitingSince AndAlso _
               Me._nrEmittedCases <> 0 AndAlso _
               Not PNMLCaseReport.IsComplete(Me) _
            Then
                If Me.nrPendingJobs() = 0 Then
                    Me._totalPastWaitingTime += now - Me._waitingSince
                End If
                Me._waitingSince = now
            End If
        End Sub

        ''' <summary>
        ''' Used by CollapsedIntoSingleCase to merge every record.
        ''' </summary>
        Public Shared Function AlwaysEquivalent(ByVal cr1 As PNMLCaseReport, ByVal cr2 As PNMLCaseReport) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Two caseless records match, and a caseless record never matches one with a case.
        ''' Otherwise both the source transition and the last sink must be the same object.
        ''' </summary>
        Public Shared Function HaveSameSourceAndSink(ByVal cr1 As PNMLCaseReport, ByVal cr2 As PNMLCaseReport) As Boolean
            If cr1._case Is Nothing Then
                Return cr2._case Is Nothing
            End If
            If cr2._case Is Nothing Then
                Return False
            End If
            If cr1._case.source IsNot cr2._case.source OrElse _
               cr1._lastSink IsNot cr2._lastSink Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' For example, three merged emitted cases with total cost 30 give cost 10. A record with a
        ''' case count of 0 is returned as an unchanged clone.
        ''' </summary>
        Public Shared Function AverageTotals(ByVal cr As PNMLCaseReport) As PNMLCaseReport
            Dim average As PNMLCaseReport = cr.Clone()
            Dim nr As Integer = cr.nrCases()
            If nr <> 0 Then
                average._totalCost /= nr
                average._totalAllocatedProcessingTime /= nr
                average._totalPastWaitingTime /= nr
                average._cycleTime /= nr
                average._nrCollections = cr._nrCollections
            End If
            Return average
        End Function

        ''' <summary>
        ''' True only when every case in the record has been emitted and as many were collected as
        ''' emitted.
        ''' </summary>
        Public Shared Function FromEmitterToCollector(ByVal cr As PNMLCaseReport) As Boolean
            If cr._nrUnemittedCases <> 0 OrElse _
               cr._nrCollectedCases <> cr._nrEmittedCases Then
                Return False
            End If
            Return True
        End Function

        Public Shared Function Everything(ByVal cr As PNMLCaseReport) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Complete when the completion count equals the case count. A new record has 0 completions
        ''' against 1 case, so it is incomplete.
        ''' </summary>
        Public Shared Function IsComplete(ByVal cr As PNMLCaseReport) As Boolean
            Return cr._nrCompleteCases = cr._nrUnemittedCases + cr._nrEmittedCases
        End Function

        Public Shared Function IsIncomplete(ByVal cr As PNMLCaseReport) As Boolean
            Return Not PNMLCaseReport.IsComplete(cr)
        End Function

        ''' <summary>
        ''' The unemitted count is not checked, so a new record is unused until it is emitted,
        ''' collects, consumes or produces.
        ''' </summary>
        Public Shared Function IsUsed(ByVal cr As PNMLCaseReport) As Boolean
            If (cr._nrEmittedCases <= 0 AndAlso _
                cr._nrCollectedCases <= 0 AndAlso _
                cr._nrConsumptions <= 0 AndAlso _
                cr._nrProductions <= 0) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Consumptions by an emitter are ignored entirely. Consumption by a collector counts a
        ''' collection instead of a new job. Processing time and cost are added in every other case.
        ''' </summary>
        Public Sub ReflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal now As Double, ByVal processingTime As Double)
            If trans.IsEmitter Then Exit Sub
            ' The first event sets start, end and waiting start to now, so the UpdateWaitingTime
            ' call below adds nothing for it.
            If Not IsUsed(Me) Then
                Me._startTime = now
                Me._waitingSince = now
                Me._endTime = now
            End If
            ' Runs before the consumption counter rises, so the gap up to now still counts as
            ' waiting if no job was pending.
            Me.UpdateWaitingTime(now)
            If trans.IsCollector Then
                Me._nrCollections(trans) += 1
                ' Set rather than incremented, so one record counts at most one collected case,
                ' however many collections it sees.
                Me._nrCollectedCases = 1
            Else
                Me._nrConsumptions += 1
            End If
            Me._totalAllocatedProcessingTime += processingTime
            Me._totalCost += trans.ProcessingCost(job, processingTime)
        End Sub

        ''' <summary>
        ''' Every production moves the end time and last sink and recomputes cycle time from the
        ''' start. What else is counted depends on whether the transition is an emitter, an ordinary
        ''' transition or a collector.
        ''' </summary>
        Public Sub ReflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal now As Double, ByVal hasAnyTokensLeft As Boolean)
            If Not IsUsed(Me) Then
                Me._startTime = now
            End If
            Me._endTime = now
            ' For example, emission at 0, consumption at 3 and production at 8 give a cycle time
            ' of 8 and a waiting time of 3.
            Me._cycleTime = Me._endTime - Me._startTime
            Me._lastSink = trans
            If trans.IsEmitter Then
                Me._nrUnemittedCases -= 1
                Me._nrEmittedCases += 1
                Me._waitingSince = now
            ElseIf Not trans.IsCollector Then
                Me._nrProductions += 1
                If Me.nrPendingJobs() = 0 Then
                    Me._waitingSince = now
                End If
            ElseIf Me._case IsNot Nothing AndAlso Me.nrPendingJobs() = 0 AndAlso Not hasAnyTokensLeft Then
                Me._nrCompleteCases += 1
            End If
        End Sub

        Public Sub AddAsTableRows(ByVal dt As DataTable)
            ' An unused caseless record adds no row.
            If Me._case Is Nothing AndAlso _
               Not PNMLCaseReport.IsUsed(Me) Then
                Exit Sub
            End If
            Dim row As DataRow = dt.NewRow()
            If dt.Columns.Contains("case") Then
                If Me._case Is Nothing OrElse _
                   Me._case.source Is Nothing Then
                    row("case") = DBNull.Value
                Else
                    row("case") = Me._case.SeqNr
                End If
            End If
            If dt.Columns.Contains("from") Then
                If Me._case Is Nothing OrElse _
                   Me._case.source Is Nothing Then
                    row("from") = DBNull.Value
                Else
                    row("from") = Me._case.source
                End If
            End If
            If dt.Columns.Contains("to") Then
                If Me._lastSink Is Nothing Then
                    row("to") = DBNull.Value
                Else
                    row("to") = Me._lastSink
                End If
            End If
            If dt.Columns.Contains("completed") Then
                row("completed") = Me._nrCompleteCases
            End If
            If dt.Columns.Contains("start time") Then
                row("start time") = Me._startTime
            End If
            If dt.Columns.Contains("end time") Then
                row("end time") = Me._endTime
            End If
            If dt.Columns.Contains("cycle time") Then
                row("cycle time") = Me._cycleTime
            End If
            If dt.Columns.Contains("cost") Then
                row("cost") = Me._totalCost
            End If
            If dt.Columns.Contains("work time") Then
                row("work time") = Me._totalAllocatedProcessingTime
            End If
            If dt.Columns.Contains("wait time") Then
                row("wait time") = Me._totalPastWaitingTime
            End If
            If dt.Columns.Contains("productions") Then
                row("productions") = Me._nrProductions
            End If
            If dt.Columns.Contains("pending jobs") Then
                row("pending jobs") = Me.nrPendingJobs()
            End If
            dt.Rows.Add(row)
        End Sub
    End Class

    ''' <summary>
    ''' Reading a case that has no record creates and stores an empty one, so a lookup alone adds a
    ''' case to Count, Cases and ToTable.
    ''' </summary>
    Default Protected Property item(ByVal tokenCase As PNMLCase) As PNMLCaseReport
        Get
            If tokenCase Is Nothing Then
                Return Me._uncasedReport
            Else
                If Not Me._caseReports.ContainsKey(tokenCase) Then
                    Me._caseReports.Add(tokenCase, New PNMLCaseReport(tokenCase))
                End If
                Return CType(Me._caseReports(tokenCase), PNMLCaseReport)
            End If
        End Get
        Set(ByVal value As PNMLCaseReport)
            ' The setter stores the given object as is; callers pass clones or newly combined
            ' records.
            If tokenCase Is Nothing Then
                Me._uncasedReport = value
            Else
                If Not Me._caseReports.ContainsKey(tokenCase) Then
                    Me._caseReports.Add(tokenCase, value)
                Else
                    Me._caseReports(tokenCase) = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resets to the state of a new report, except _original and the aggregation flag.
    ''' </summary>
    Protected Sub Clear()
        Me._caseReports.Clear()
        Me._uncasedReport = New PNMLCaseReport(Nothing)
    End Sub
End Class
