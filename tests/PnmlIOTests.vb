Imports System.IO
Imports PNML

Public Class PnmlIOTests

    ''' <summary>
    ''' A net with a marked place, a store, an AND, an XOR and a timed transition, a weighted arc,
    ''' a page holding a reference place, and a role with two actors.
    ''' </summary>
    Private Shared Function richNet() As PNMLDocument
        Dim doc As New PNMLDocument()
        doc.Name = "rich"
        Dim p1 As PNMLPlace = Place(doc, 40, 40, 3, "start")
        Dim p2 As PNMLPlace = Place(doc, 160, 40)
        ' Passing True as the first constructor flag makes this the place that the round trip
        ' finds through IsStore.
        Dim store As New PNMLPlace(True, False, New Point(100, 200), PNMLRefOrPlace.DefaultSize, doc)
        Dim t1 As PNMLTransition = Trans(doc, 100, 40, False, "split")
        t1.ProcessingTimeMean = 2.5
        Dim t2 As PNMLTransition = Trans(doc, 220, 80, True)
        Arc(p1, t1, True)
        Arc(p2, t1, False, 2)
        Arc(p2, t2, True)
        Arc(p1, t2, False)
        ' Two arcs join the transitions to the store: one of type CR from t1, one with an empty
        ' type from t2.
        Dim storeArc As New PNMLTransPlaceArc("CR", t1, store)
        Dim plainStoreArc As New PNMLTransPlaceArc("", t2, store)
        Dim role As New PNMLRole("clerk", doc, "")
        role.AddActor("ann")
        role.AddActor("bob")
        t1.AddRole(role)
        ' The page has its own net. pin stands in that net for p2, and t3 there takes from p2
        ' through it.
        Dim page As New PNMLPage(New Point(300, 80), New Size(40, 40), doc)
        Dim pin As New PNMLReferencePlace(New Point(-20, 0), PNMLRefOrPlace.DefaultSize, p2, page.net)
        Dim t3 As PNMLTransition = Trans(page.net, 20, 0)
        Arc(pin, t3, True)
        Return doc
    End Function

    <Fact>
    Public Sub ARoundTripKeepsTheNet()
        Dim doc As PNMLDocument = FromPnml(ToPnml(richNet()))
        Assert.Equal("rich", doc.Name)
        ' The page's reference place is not among doc.place, so three places remain: start, p2 and
        ' the store.
        Assert.Equal(3, doc.place.Count)
        Dim start As PNMLPlace = Nothing, p2 As PNMLPlace = Nothing, store As PNMLPlace = Nothing
        For Each p As PNMLPlace In doc.place
            ' start is found by name and the store by IsStore; p2 is whatever is left.
            If p.Name = "start" Then start = p Else If p.IsStore Then store = p Else p2 = p
        Next
        Assert.Equal(3, start.Marking.Count)
        Assert.NotNull(store)
        ' Six arcs: the four made by Arc and the two store arcs; t3's arc is not counted among
        ' doc.arc.
        Assert.Equal(6, doc.arc.Count)
        Dim split As PNMLTransition = Nothing, choice As PNMLTransition = Nothing
        For Each t As PNMLTransition In doc.trans
            If t.IsXor Then choice = t Else split = t
        Next
        Assert.Equal(2.5, split.ProcessingTimeMean)
        ' The weight 2 of t1's arc into p2 comes back as p2 counted twice in t1's outputs.
        Assert.Equal(2, split.PostDerefBag.Count(p2))
        ' The CR type survives the round trip and finds the store arc again.
        Assert.Equal("CR", split.ConnectingArcsFor("CR").One.FullType)
        Assert.Equal(1, choice.PreDerefBag.Count(p2))
        Dim role As PNMLRole = doc.ExistingRoleNamed("clerk")
        Assert.Equal(2, role.Count)
        Dim actors As New List(Of String)
        For Each a As IPNMLActor In role.Actors
            actors.Add(a.Name)
        Next
        ' Actors come back in the order they were added.
        Assert.Equal({"ann", "bob"}, actors.ToArray())
        Assert.True(split.PossibleRoles.Contains(role))
        Dim page As PNMLPage = doc.page.One
        Dim pin As PNMLReferencePlace = page.net.refPlace.One
        ' Same, not just equal: the reference is resolved to the very p2 object among the
        ' document's places.
        Assert.Same(p2, pin.Ref)
        ' t3 sees p2 itself among its inputs, through the reference place.
        Assert.Equal(1, page.net.trans.One.PreDerefBag.Count(p2))
    End Sub

    <Fact>
    Public Sub TheSchemaAcceptsWhatTheExporterWrites()
        Dim settings As New Xml.XmlReaderSettings()
        settings.ValidationType = Xml.ValidationType.Schema
        ' The schema comes from the installation folder and is added with no target namespace.
        settings.Schemas.Add("", PNMLUtilities.Installation.FullPathToFile("XMLSchema\Yasper_EPNML_1_1_4.xsd"))
        Dim problems As New List(Of String)
        ' Every validation message is collected instead of thrown.
        AddHandler settings.ValidationEventHandler, Sub(s, e) problems.Add(e.Message)
        Dim rdr As Xml.XmlReader = Xml.XmlReader.Create(New StringReader(ToPnml(richNet())), settings)
        ' Reading to the end is what runs the validation.
        While rdr.Read()
        End While
        Assert.Empty(problems)
        ' problems is not cleared, but it was empty above, so any message now can come only from
        ' this second document.
        rdr = Xml.XmlReader.Create(New StringReader("<pnml><net id='n'><stray/></net></pnml>"), settings)
        While rdr.Read()
        End While
        Assert.NotEmpty(problems)
    End Sub

    <Fact>
    Public Sub RepeatedArcsAreJoinedIntoOneWeightedArc()
        ' Two arcs run from p to t and one runs back from t to p.
        Dim pnml As String = "<pnml><net id='n'><place id='p'/><transition id='t'/>" & _
            "<arc id='a1' source='p' target='t'/><arc id='a2' source='p' target='t'/><arc id='a3' source='t' target='p'/></net></pnml>"
        Dim doc As PNMLDocument = FromPnml(pnml)
        Dim arc As PNMLTransPlaceArc = doc.arc.One
        Assert.Equal(1, doc.arc.Count)
        ' They merge into one arc that flows both ways: t consumes 2 tokens from p and produces 1
        ' into it.
        Assert.Equal("biflow", arc.FullType)
        Assert.Equal(2, arc.NrTokensConsumed)
        Assert.Equal(1, arc.NrTokensProduced)
    End Sub

    <Fact>
    Public Sub UnreadableInputIsReported()
        ' Text that is not XML fails with a message saying so.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() FromPnml("this is no XML"))
        Assert.Contains("cannot be loaded as an XML document", ex.Message)
        ' Well-formed XML whose root lies in another namespace is read as holding no net.
        ex = Assert.ThrowsAny(Of Exception)(Function() FromPnml("<pnml xmlns='urn:other'><net id='n'/></pnml>"))
        Assert.Contains("holds no net", ex.Message)
        ' A missing file gives Nothing, not an exception.
        Assert.Null(New XMLHandler(Nothing).ImportPNML(Path.Combine(Path.GetTempPath(), "no such file.pnml")))
    End Sub

    <Fact>
    Public Sub TheLibraryExportsToFiles()
        ' With no arguments, Folder makes an empty folder.
        Dim dir As String = Folder()
        Dim doc As PNMLDocument = richNet()
        doc.FilePath = Path.Combine(dir, "net.pnml")
        Dim handler As New XMLHandler(Nothing)
        ' ExportPNML writes to the document's FilePath, which ImportPNML then reads back.
        handler.ExportPNML(doc)
        Dim back As PNMLDocument = handler.ImportPNML(doc.FilePath)
        Assert.Equal(3, back.place.Count)

        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        ' This is a second, separate net; only its nodes are used by the firing sequence.
        Chain(p1, t, p2)
        Dim fsq As New PNML.Collections.PNMLFiringSequence()
        ' The sequence has its own document. Its path decides where ExportFSQ writes, here as
        ' chain.fsq beside chain.pnml.
        fsq.Document.FilePath = Path.Combine(dir, "chain.pnml")
        ' At time 1.5, t takes a token from p1 and gives one to p2; at time 3, it gives one more
        ' to p1.
        Dim f As New PNML.Collections.PNMLFiring(t, 1.5)
        f.Subtract(p1, New PNMLTokenContent())
        f.Add(p2, New PNMLTokenContent())
        fsq.Add(f)
        Dim later As New PNML.Collections.PNMLFiring(t, 3)
        later.Add(p1, New PNMLTokenContent())
        fsq.Add(later)
        Dim count As Integer = 0
        For Each firing As PNML.Collections.PNMLFiring In fsq
            count += 1
        Next
        Assert.Equal(2, count)
        ' Every gain is added, also in a place that lost nothing.
        Dim m As New PNML.Collections.PNMLPlaceMarking()
        m(p1).Add(New PNMLTokenContent())
        ' Worked through: p1 starts at 1. The first firing makes p1 0 and p2 1, and the second
        ' raises p1 back to 1.
        fsq.Apply(m)
        Assert.Equal(New Integer() {1, 1}, New Integer() {m(p1).Count, m(p2).Count})
        handler.ExportFSQ(fsq)
        Dim written As String = File.ReadAllText(Path.Combine(dir, "chain.fsq"))
        ' Each firing is written with the transition's id in the role attribute and with its time;
        ' the whole number 3 is written without decimals.
        Assert.Contains("<firing role=""" & t.Id & """ time=""1.5"">", written)
        Assert.Contains("<firing role=""" & t.Id & """ time=""3"">", written)
        ' Tokens name their place by id.
        Assert.Contains("<token place=""" & p1.Id & """ />", written)
        Assert.Contains("<token place=""" & p2.Id & """ />", written)

        ' A folder that does not exist: the handler logs the problem and writes nothing.
        Dim logger As New PNMLUtilities.ErrorLogger("export")
        doc.FilePath = Path.Combine(dir, "missing", "net.pnml")
        Call New XMLHandler(logger).ExportPNML(doc)
        ' The failure is read back from the logger's text.
        Assert.Contains("Cannot write to file", logger.ToString())
    End Sub

    <Fact>
    Public Sub Pnml2PnmlConvertsStandardInputAndFiles()
        Dim pnml As String = ToPnml(richNet())
        Dim dir As String = Folder("a.pnml", pnml, "bad.pnml", "not xml", "my net.pnml", pnml)
        ' With no file arguments, the program converts standard input.
        Dim fromStdin As Run = RunProgram("Pnml2Pnml.exe", "", dir, pnml)
        Assert.Equal(3, FromPnml(fromStdin.Output.TrimStart(ChrW(&HFEFF))).place.Count)
        Dim fromFiles As Run = RunProgram("Pnml2Pnml.exe", "bad.pnml a.pnml", dir)
        Assert.Contains("Problems reading the input:", fromFiles.Errors)
        ' bad.pnml is reported and skipped, and a.pnml gives exactly the text that standard input
        ' gave.
        Assert.Equal(fromStdin.Output, fromFiles.Output)
        ' A missing file is reported and the next one, whose name holds a space, still converts.
        Dim spaced As Run = RunProgram("Pnml2Pnml.exe", "missing.pnml ""my net.pnml""", dir)
        Assert.Contains("Problems reading the input:", spaced.Errors)
        Assert.Equal(fromStdin.Output, spaced.Output)
        ' Converting the output once more gives the same text, so a second pass changes nothing.
        Dim again As Run = RunProgram("Pnml2Pnml.exe", "", dir, fromStdin.Output.TrimStart(ChrW(&HFEFF)))
        Assert.Equal(fromStdin.Output, again.Output)
    End Sub

End Class
