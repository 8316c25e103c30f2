Imports System.Data
Imports System.IO
Imports System.Xml
Imports PNML
Imports PNMLTokenGame

''' <summary>
''' Plays the token game on a PNML file: a few steps, printed; a simulation until a number of cases
''' has completed; the report tables; and the net drawn as a UML activity diagram.
''' Usage: Example file.pnml [number of cases]
''' </summary>
Public Module Main

    ''' <summary>
    ''' The image is saved before any game runs, and the step loop, the simulation and the report
    ''' tables all act on the one imported document.
    ''' </summary>
    Sub Main()
        ' Command() returns the command line without the program name, so splitting on single
        ' spaces turns a file path that contains a space into several arguments.
        Dim args As String() = Command().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If args.Length = 0 Then
            Console.WriteLine("Usage: Example <file.pnml> [number of cases]")
            Return
        End If
        Dim doc As PNMLDocument
        ' The reader is closed when the Using block ends, so the whole document is read before the
        ' reader closes.
        Using rdr As New StreamReader(args(0))
            doc = PNMLIO.PNMLIO.Import(New XmlTextReader(rdr), Nothing)
        End Using
        ' CInt throws on text that is not a number; with no second argument the case count is 10.
        Dim cases As Integer = If(args.Length > 1, CInt(args(1)), 10)

        ' GetFileNameWithoutExtension also drops the folder, so "nets/order.pnml" gives
        ' "order.uml.png" in the current directory.
        Dim picture As String = Path.GetFileNameWithoutExtension(args(0)) & ".uml.png"
        PNMLImaging.Imager.BitmapWithNet(doc, True).Save(picture, System.Drawing.Imaging.ImageFormat.Png)
        Console.WriteLine("activity diagram: " & picture)

        Dim game As New PNMLGame(doc.GameState)
        game.ResetRandomGeneratorToFixed()
        Dim report As New PNMLGameReporter()
        ' The reporters are created before InitializeRun and the first step.
        report.Monitor(game)
        Dim generated As New PNMLNrGeneratedCasesReporter(game, Nothing)
        Dim completed As New PNMLNrCompletedCasesReporter(game, Nothing)
        ' Each observer reads game.State.Now when it is called, so a printed line shows the time
        ' at which that job started or ended.
        Dim printConsumption As New PNMLJobObserverDelegate(Sub(job, trans, time) Console.WriteLine("  {0}: {1} starts, takes {2}", game.State.Now, trans, time))
        Dim printProduction As New PNMLJobObserverDelegate(Sub(job, trans, time) Console.WriteLine("  {0}: {1} ends", game.State.Now, trans))
        game.OnConsumption(printConsumption)
        game.OnProduction(printProduction)
        game.InitializeRun()
        Console.WriteLine("token game:")
        ' At most five steps are taken, and fewer if stepOnce reports that nothing can happen.
        For i As Integer = 1 To 5
            If Not stepOnce(game) Then Exit For
        Next
        ' The printers are detached before the simulation, so it runs without a line per job.
        game.OnConsumptionDont(printConsumption)
        game.OnProductionDont(printProduction)

        ' The lambda is re-read on each call, e.g. with the default of 10 it turns True once the
        ' completed-case reporter counts ten.
        Dim simulation As New PNMLSimulation(game, Nothing, Nothing, Function() completed.Count >= cases, Nothing)
        simulation.StartIfPossible()
        ' The loop polls IsRunning every 10 ms, so the counts and tables below are printed only
        ' after the simulation stops.
        While simulation.IsRunning
            Threading.Thread.Sleep(10)
        End While
        Console.WriteLine("generated cases: {0}, completed cases: {1}, time: {2}", generated.Count, completed.Count, game.State.Now)
        print(report.ToTable(False))
        print(report.RolesToTable())
        print(report.AggregatedBySourceAndSink().ToTable(False))
    End Sub

    ''' <summary>
    ''' Ends the jobs that are due, then starts one transition, or else moves time on; False when
    ''' nothing can happen.
    ''' </summary>
    Private Function stepOnce(ByVal game As PNMLGame) As Boolean
        ' Due jobs are ended first, so the tokens they produce can enable a transition in this
        ' same step.
        game.ForceAllFinishedJobs()
        Dim t As PNMLTransition = game.AnyConsumptiveTransition()
        If t Is Nothing Then Return game.TryToAdvanceToNextConsumptionOrDisambiguation()
        ' An AND transition, or any transition with an empty preset, consumes from all its inputs
        ' at once.
        If Not t.IsXor OrElse t.Preset.IsEmpty Then Return game.TryToConsumeAsAnd(t, game(t))
        Dim choice As PNML.Collections.PNMLPlaceMarking = game.AnyXorConsumption(t)
        ' The loop returns on its first place, so an XOR step consumes from one place only, taking
        ' the count the choice holds for it; the False below is reached only on an empty choice.
        For Each p As PNMLPlace In choice
            Return game.TryToConsumeAsXor(t, p, choice.Count(p), game(t))
        Next
        Return False
    End Function

    Private Sub print(ByVal table As DataTable)
        Console.WriteLine(table.TableName & ":")
        Dim shown As New List(Of DataColumn)
        ' Hidden columns are dropped from the header and from every row alike, so the
        ' tab-separated values stay under their headings.
        For Each c As DataColumn In table.Columns
            If c.ColumnMapping <> MappingType.Hidden Then shown.Add(c)
        Next
        Console.WriteLine("  " & String.Join(vbTab, shown.Select(Function(c) c.ColumnName)))
        For Each r As DataRow In table.Rows
            ' Convert.ToString renders DBNull as an empty string, so empty cells print as nothing
            ' between tabs.
            Console.WriteLine("  " & String.Join(vbTab, shown.Select(Function(c) Convert.ToString(r(c)))))
        Next
    End Sub

End Module
