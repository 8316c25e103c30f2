Imports System.IO
Imports PNML
Imports PNMLTokenGame

Public Class TokenGameTests

    ''' <summary>
    ''' Unlike Place in Nets, these places pass True as the second constructor flag; every place in
    ''' orders and in the report test is made here.
    ''' </summary>
    Private Shared Function casedPlace(ByVal net As PNMLNet, ByVal x As Integer) As PNMLPlace
        Return New PNMLPlace(False, True, New Point(x, 40), PNMLRefOrPlace.DefaultSize, net)
    End Function

    ''' <summary>
    ''' An emitter (every time unit), a timed task of a role with two actors, an XOR choice and
    ''' an XOR collector.
    ''' </summary>
    Private Shared Function orders() As PNMLDocument
        ' emit has no input and puts a token into inbox with mean time 1; archive has no output,
        ' so tokens leave the net there.
        Dim doc As New PNMLDocument()
        Dim emit As PNMLTransition = Trans(doc, 0, 40, False, "emit")
        emit.ProcessingTimeMean = 1
        Dim inbox As PNMLPlace = casedPlace(doc, 60)
        Dim task As PNMLTransition = Trans(doc, 120, 40, False, "check")
        task.ProcessingTimeMean = 2
        Dim role As New PNMLRole("clerk", doc, "")
        role.AddActor("ann")
        role.AddActor("bob")
        task.AddRole(role)
        Dim checkedPlace As PNMLPlace = casedPlace(doc, 180)
        Dim choice As PNMLTransition = Trans(doc, 240, 40, True, "decide")
        ' ok and ko share one position; only their arcs tell them apart.
        Dim ok As PNMLPlace = casedPlace(doc, 300), ko As PNMLPlace = casedPlace(doc, 300)
        Dim collect As PNMLTransition = Trans(doc, 360, 40, True, "archive")
        ' The flow is emit, inbox, check, checkedPlace, decide, then ok or ko, then archive.
        Arc(inbox, emit, False) : Arc(inbox, task, True) : Arc(checkedPlace, task, False) : Arc(checkedPlace, choice, True)
        Arc(ok, choice, False) : Arc(ko, choice, False) : Arc(ok, collect, True) : Arc(ko, collect, True)
        Return doc
    End Function

    <Fact>
    Public Sub TheExamplePlaysSimulatesAndReports()
        ' idle.pnml is an empty net, for a run with nothing to play.
        Dim dir As String = Folder("orders.pnml", ToPnml(orders()), "idle.pnml", ToPnml(New PNMLDocument()))
        ' The program gets the file and, for orders, a second argument of 4.
        Dim run As Run = RunProgram("Example.exe", "orders.pnml 4", dir)
        Assert.Contains("token game:", run.Output)
        ' check's mean time of 2 shows up in the token game's text.
        Assert.Contains("check starts, takes 2", run.Output)
        Assert.Matches("completed cases: [4-9]", run.Output)
        ' The role table has a line starting with clerk and a tab.
        Assert.Contains("clerk" & vbTab, run.Output)
        ' A picture named after the input is left in the working folder.
        Assert.True(File.Exists(Path.Combine(dir, "orders.uml.png")))
        Dim idle As Run = RunProgram("Example.exe", "idle.pnml", dir)
        Assert.Contains("generated cases: 0, completed cases: 0, time: 0", idle.Output)
    End Sub

    <Fact>
    Public Sub AndTakesFromEveryInputXorFromOne()
        Dim doc As New PNMLDocument()
        Dim i1 As PNMLPlace = Place(doc, 0, 0, 1), i2 As PNMLPlace = Place(doc, 0, 80)
        Dim o1 As PNMLPlace = Place(doc, 200, 0), o2 As PNMLPlace = Place(doc, 200, 80)
        Dim t As PNMLTransition = Trans(doc, 100, 40)
        Arc(i1, t, True) : Arc(i2, t, True) : Arc(o1, t, False) : Arc(o2, t, False)
        Dim game As New PNMLGame(doc.GameState)
        ' i2 is empty, so the AND transition cannot fire yet.
        Assert.False(game.CanConsume(t))
        i2.Marking.Add(New PNMLTokenContent())
        ' With a token in each input, t takes both; ForceAllFinishedJobs then produces into both
        ' outputs, giving 0 0 1 1.
        Assert.True(game.TryToConsumeAsAnd(t, Nothing))
        game.ForceAllFinishedJobs()
        Assert.Equal({0, 0, 1, 1}, {i1.Marking.Count, i2.Marking.Count, o1.Marking.Count, o2.Marking.Count})

        t.IsXor = True
        Dim choice As PNML.Collections.PNMLPlaceMarking = game.AnyXorConsumption(New PNMLTransition(True, Point.Empty, PNMLNode.DefaultSize, doc))
        ' With both inputs empty, there is no XOR consumption for t.
        Assert.Null(game.AnyXorConsumption(t))
        i1.Marking.Add(New PNMLTokenContent())
        ' One input place is a whole XOR consumption.
        Dim one As New PNML.Collections.PNMLPlaceMarking()
        one(i1).Add(i1.Marking.One)
        Assert.NotNull(game.TryToConsume(t, one, Nothing))
        ' TryToProduce is given o1 as the output, which takes o1 from 1 to 2.
        Assert.True(game.TryToProduce(t, o1))
        i1.Marking.Add(New PNMLTokenContent())
        i2.Marking.Add(New PNMLTokenContent())
        ' i1 and i2 now hold 1 each. Taking from i2 alone leaves i1 at 1, and producing into o2
        ' brings it to 2, giving 1 0 2 2.
        Assert.True(game.TryToConsumeAsXor(t, i2, 1, Nothing))
        Assert.True(game.TryToProduce(t, o2))
        Assert.Equal({1, 0, 2, 2}, {i1.Marking.Count, i2.Marking.Count, o1.Marking.Count, o2.Marking.Count})
        ' An output whose arc is deleted is no longer drawn, whatever weight it had.
        t.SetOutputWeight(o2, 5)
        o2.ConnectingArcs.One.Delete()
        ' A fixed random generator makes the game's choice of output the same on every run.
        game.ResetRandomGeneratorToFixed()
        For i As Integer = 1 To 5
            Assert.True(game.TryToConsumeAsXor(t, i1, 1, Nothing))
            game.ForceAllFinishedJobs()
            ' i1 is refilled each time, so every one of the five rounds can take from it.
            i1.Marking.Add(New PNMLTokenContent())
        Next
        ' All five tokens land in o1, giving 2 + 5 = 7, while o2 keeps its 2 despite its weight of
        ' 5.
        Assert.Equal({7, 2}, {o1.Marking.Count, o2.Marking.Count})
    End Sub

    <Fact>
    Public Sub TimedTransitionsProduceWhenTheirTimeComes()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        t.ProcessingTimeMean = 3
        Dim game As New PNMLGame(doc.GameState)
        ' The consumption starts a job of length 3, so nothing can be produced yet and p2 stays
        ' empty.
        Assert.True(game.TryToConsumeAsAnd(t, Nothing))
        Assert.False(game.CanProduce)
        Assert.Equal(0, p2.Marking.Count)
        ' Advancing moves the clock to the job's end, 0 + 3.
        Assert.True(game.TryToAdvanceTime())
        Assert.Equal(3.0, game.State.Now)
        game.ForceAllFinishedJobs()
        Assert.Equal(1, p2.Marking.Count)
        ' With no job left, there is nothing to advance to.
        Assert.False(game.CanAdvance)
        ' What is due is produced, and that counts as advancing, even while an XOR job with two
        ' outputs still waits for its target.
        Dim x As PNMLTransition = Trans(doc, 100, 100, True)
        Dim q As PNMLPlace = Place(doc, 40, 100, 1)
        Arc(q, x, True) : Arc(Place(doc, 160, 80), x, False) : Arc(Place(doc, 160, 120), x, False)
        ' With a time of 0, t's next job is due at once, at the current time 3.
        t.ProcessingTimeMean = 0
        p1.Marking.Add(New PNMLTokenContent())
        Assert.True(game.TryToConsumeAsAnd(t, Nothing))
        Assert.True(game.TryToConsumeAsXor(x, q, 1, Nothing))
        ' Advancing produces t's due token, so p2 goes from 1 to 2, while x's job still needs a
        ' target and keeps CanProduce true.
        Assert.True(game.TryToAdvanceToNextConsumptionOrDisambiguation())
        Assert.Equal(2, p2.Marking.Count)
        Assert.True(game.CanProduce)
    End Sub

    <Fact>
    Public Sub SimulationRunsUntilItsStopCriterion()
        Dim doc As PNMLDocument = orders()
        Dim game As New PNMLGame(doc.GameState)
        ' Fixed random numbers keep the run repeatable.
        game.ResetRandomGeneratorToFixed()
        Dim report As New PNMLGameReporter()
        report.Monitor(game)
        Dim generated As New PNMLNrGeneratedCasesReporter(game, Nothing)
        Dim completed As New PNMLNrCompletedCasesReporter(game, Nothing)
        ' The simulation stops once three cases have completed; the other arguments are left as
        ' Nothing.
        Dim simulation As New PNMLSimulation(game, Nothing, Nothing, Function() completed.Count >= 3, Nothing)
        Assert.True(simulation.CanStart)
        simulation.StartIfPossible()
        ' The run goes on by itself, and the test polls every 10 ms until it stops.
        While simulation.IsRunning
            Threading.Thread.Sleep(10)
        End While
        ' The range allows one completed case beyond the threshold of 3.
        Assert.InRange(completed.Count, 3, 4)
        Assert.False(simulation.CanStart)
        ' emit keeps generating cases, so some are still in the net when the run stops.
        Assert.True(generated.Count > completed.Count)
        Dim cases As Data.DataTable = report.ToTable(False)
        ' The case table has one row per generated case, and its completed? column says yes for
        ' each completed one.
        Assert.Equal(generated.Count, cases.Rows.Count)
        Assert.Equal(completed.Count, cases.Select("[completed?] = 'yes'").Length)
        Dim aggregated As Data.DataTable = report.AggregatedBySourceAndSink().ToTable(False)
        ' Exactly one aggregated row carries the whole completed count.
        Assert.Equal(1, aggregated.Select("completed = " & completed.Count).Length)
        ' There is a single row, for the role clerk.
        Assert.Equal(1, report.RolesToTable().Rows.Count)
    End Sub

    <Fact>
    Public Sub StateMachineSimulatorMovesOneToken()
        Dim doc As New PNMLDocument()
        Dim a As PNMLPlace = Place(doc, 0, 0, 1), b As PNMLPlace = Place(doc, 100, 100)
        Dim t1 As PNMLTransition = Trans(doc, 100, 0), t2 As PNMLTransition = Trans(doc, 0, 100)
        ' This is a cycle a, t1, b, t2, a, with a single token.
        Arc(a, t1, True) : Arc(b, t1, False) : Arc(b, t2, True) : Arc(a, t2, False)
        Dim game As New PNMLGame(doc.GameState)
        Dim steps As Integer = 0
        ' Each production counts a step, and the machine stops at the fifth.
        game.OnProduction(Sub(job, trans, time) steps += 1)
        Dim machine As New PNMLStateMachineSimulator(game, Function() steps >= 5, Nothing)
        machine.Run()
        Assert.Equal(5, steps)
        ' Odd steps put the token in b and even steps put it back in a, so after 5 steps it sits
        ' in b.
        Assert.Equal(0, a.Marking.Count)
        Assert.Equal(1, b.Marking.Count)
    End Sub

    <Fact>
    Public Sub ReportsFollowTheMonitoredGame()
        ' Cases wait in a place that nothing takes from; the second game's clock stays behind the
        ' first one's.
        Dim report As New PNMLGameReporter()
        ' The same reporter watches each game in turn, first with a horizon of 10, then of 3.
        For Each horizon As Double In {10.0, 3.0}
            Dim doc As New PNMLDocument()
            Dim emit As PNMLTransition = Trans(doc, 0, 40)
            emit.ProcessingTimeMean = 1
            Arc(casedPlace(doc, 60), emit, False)
            Dim game As New PNMLGame(doc.GameState)
            report.Monitor(game)
            ' until is a new variable in each pass, so the stop test reads this pass's horizon
            ' together with this pass's game.
            Dim until As Double = horizon
            Call New PNMLSimulator(game, Function() game.State.Now >= until, Nothing).Run()
            Dim waited As Double = 0
            For Each row As Data.DataRow In report.ToTable(False).Rows
                ' Wait times over all rows are summed, and each game must give a positive total.
                waited += CDbl(row("wait time"))
            Next
            Assert.True(waited > 0)
        Next
    End Sub

    ''' <summary>
    ''' Holds the end notices the simulator sends, as a window's message queue does.
    ''' </summary>
    Private Class Window
        Implements ComponentModel.ISynchronizeInvoke
        ''' <summary>
        ''' Delegates are queued by Invoke and run later by Pump on the test's thread.
        ''' </summary>
        Public Notices As New Concurrent.ConcurrentQueue(Of [Delegate])
        Public Function Invoke(ByVal method As [Delegate], ByVal args() As Object) As Object Implements ComponentModel.ISynchronizeInvoke.Invoke
            ' Invoke only queues the delegate and returns at once, so nothing runs on the caller's
            ' thread.
            Notices.Enqueue(method)
            Return Nothing
        End Function
        Public Function BeginInvoke(ByVal method As [Delegate], ByVal args() As Object) As IAsyncResult Implements ComponentModel.ISynchronizeInvoke.BeginInvoke
            Throw New NotSupportedException()
        End Function
        Public Function EndInvoke(ByVal result As IAsyncResult) As Object Implements ComponentModel.ISynchronizeInvoke.EndInvoke
            Throw New NotSupportedException()
        End Function
        Public ReadOnly Property InvokeRequired As Boolean Implements ComponentModel.ISynchronizeInvoke.InvokeRequired
            Get
                ' This is always True, so every notice goes through Invoke.
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Waits for one notice, polling every 10 ms, and runs it; notices run in the order they
        ''' came.
        ''' </summary>
        Public Sub Pump()
            Dim notice As [Delegate] = Nothing
            While Not Notices.TryDequeue(notice)
                Threading.Thread.Sleep(10)
            End While
            notice.DynamicInvoke()
        End Sub
    End Class

    <Fact>
    Public Sub AnEndNoticeAfterARestartLeavesTheNewRunAlone()
        Dim game As New PNMLGame(orders().GameState)
        Dim window As New Window()
        Dim halted As Integer = 0
        ' The end handler counts its calls; the stop test never ends the run, so only a halt does.
        Dim simulation As New PNMLSimulation(game, Nothing, Sub() halted += 1, Function() False, window)
        simulation.StartIfPossible()
        ' Halting the first run queues its end notice in window.
        simulation.HaltIfRunningAndWait()
        simulation.StartIfPossible()
        ' The first run's notice runs only now, after the restart, and it must neither call the
        ' handler nor stop the new run.
        window.Pump()
        Assert.Equal(0, halted)
        Assert.True(simulation.IsRunning)
        simulation.HaltIfRunningAndWait()
        ' The second run's own notice calls the handler once.
        window.Pump()
        Assert.Equal(1, halted)
    End Sub

End Class
