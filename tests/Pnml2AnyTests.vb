Imports System.IO
Imports System.Xml
Imports PNML

Public Class Pnml2AnyTests

    ''' <summary>
    ''' p1 (2 tokens) -> t1 -> p2 with weight 2; p2 -> x (XOR) -> p1 or p3.
    ''' </summary>
    Private Shared Function net() As String
        ' Places are made in the order p1, p2, p3 and transitions in the order t1, x; the PIM rows
        ' and LoLA ids below follow that order.
        Dim doc As New PNMLDocument()
        Dim p1 As PNMLPlace = Place(doc, 40, 40, 2, "p1")
        Dim p2 As PNMLPlace = Place(doc, 160, 40)
        Dim p3 As PNMLPlace = Place(doc, 280, 100)
        Dim t1 As PNMLTransition = Trans(doc, 100, 40)
        Dim x As PNMLTransition = Trans(doc, 220, 40, True)
        Arc(p1, t1, True)
        Arc(p2, t1, False, 2)
        Arc(p2, x, True)
        ' The support point bends the arc from x back to p1.
        Arc(p1, x, False).SupportPoints.Add(New Point(220, 0))
        Arc(p3, x, False)
        Return ToPnml(doc)
    End Function

    Private Shared Function convert(ByVal type As String, Optional ByVal operation As String = "") As Run
        ' Each call writes the net to a new folder as net.pnml and converts it there; an empty
        ' operation adds only a space to the arguments.
        Return RunProgram("Pnml2Any.exe", "-type=" & type & " " & operation & " net.pnml", Folder("net.pnml", net()))
    End Function

    <Fact>
    Public Sub PnmlIsWrittenBack()
        ' Decoding as UTF-8 keeps a leading byte order mark, which is cut before parsing.
        Dim doc As PNMLDocument = FromPnml(convert("pnml").Output.TrimStart(ChrW(&HFEFF)))
        Assert.Equal(3, doc.place.Count)
        Assert.Equal(2, doc.trans.Count)
    End Sub

    <Fact>
    Public Sub PimHoldsTheIncidenceRows()
        Dim lines As String() = convert("pim").Output.Split({vbLf}, StringSplitOptions.None)
        Assert.Equal("PIM 1.0", lines(0))
        Dim text As String = String.Join(vbLf, lines)
        ' There is one number per place, in the order p1 p2 p3, each followed by a space; p1 holds
        ' 2 tokens.
        Assert.Contains("# initial marking:" & vbLf & "2 0 0 ", text)
        ' t1 takes 1 from p1, giving the row 1 0 0, and x takes 1 from p2, giving 0 1 0.
        Assert.Contains("# inputs, one line per transition:" & vbLf & "1 0 0 " & vbLf & "0 1 0 ", text)
        ' t1 puts 2 into p2, giving 0 2 0. x has arcs to both p1 and p3, so its row is 1 0 1.
        Assert.Contains("# outputs, one line per transition:" & vbLf & "0 2 0 " & vbLf & "1 0 1 ", text)
    End Sub

    <Fact>
    Public Sub LolaSplitsTheXorTransition()
        ' Carriage returns are dropped so the patterns can match on line feeds alone.
        Dim text As String = convert("lola").Output.Replace(vbCr, "")
        ' The three place ids are taken from the PLACE line; group 0, the whole match, is skipped.
        Dim ids As String() = New Text.RegularExpressions.Regex("PLACE\n  (\w+), (\w+), (\w+);").Match(text).Groups.Cast(Of Text.RegularExpressions.Group)().Skip(1).Select(Function(g) g.Value).ToArray()
        Assert.Equal(3, ids.Length)
        ' The place marked with 2 is p1, so ids(0) is p1, and by t1's arc of weight 2, ids(1) is
        ' p2.
        Assert.Contains("MARKING" & vbLf & "  " & ids(0) & " : 2;", text)
        Assert.Contains("  CONSUME " & ids(0) & " : 1;" & vbLf & "  PRODUCE " & ids(1) & " : 2;", text)
        ' The XOR x becomes two transitions, each taking from p2 and feeding one output: p1 here,
        ' p3 in the next line.
        Assert.Contains("  CONSUME " & ids(1) & " : 1;" & vbLf & "  PRODUCE " & ids(0) & " : 1;", text)
        Assert.Contains("  CONSUME " & ids(1) & " : 1;" & vbLf & "  PRODUCE " & ids(2) & " : 1;", text)
        ' There are three transitions in all: t1 and the two made from x.
        Assert.Equal(3, New Text.RegularExpressions.Regex("TRANSITION").Matches(text).Count)
    End Sub

    <Fact>
    Public Sub CpnHoldsPlacesTransitionsAndWeightedArcs()
        Dim cpn As New XmlDocument()
        ' With no resolver, loading never fetches an external DTD or entity.
        cpn.XmlResolver = Nothing
        ' Everything before the workspaceElements root is cut off before loading.
        cpn.LoadXml(convert("cpn").Output.Substring(convert("cpn").Output.IndexOf("<workspaceElements")))
        Assert.Equal(3, cpn.SelectNodes("//page/place").Count)
        Assert.Equal(2, cpn.SelectNodes("//page/trans").Count)
        Assert.Equal(5, cpn.SelectNodes("//page/arc").Count)
        ' p1's two tokens appear as 2`(). The single TtoP arc with that text is t1's arc of weight
        ' 2 into p2.
        Assert.Equal(1, cpn.SelectNodes("//initmark/text[. = '2`()']").Count)
        Assert.Equal(1, cpn.SelectNodes("//arc[@orientation = 'TtoP']/annot/text[. = '2`()']").Count)
    End Sub

    <Fact>
    Public Sub BitmapsAreDrawn()
        Dim png As Run = convert("png")
        Using img As Image = Image.FromStream(New MemoryStream(png.Bytes))
            Assert.Equal(Imaging.ImageFormat.Png.Guid, img.RawFormat.Guid)
            ' The node centres span 240 across and 60 down, so the picture must be larger than
            ' both.
            Assert.True(img.Width > 240 AndAlso img.Height > 60)
        End Using
        For Each type As String In {"gif", "bmp", "jpg", "tif"}
            Using img As Image = Image.FromStream(New MemoryStream(convert(type).Bytes))
                ' Every other bitmap format must give a picture of the same size as the PNG.
                Assert.Equal(Image.FromStream(New MemoryStream(png.Bytes)).Size, img.Size)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub EmfRunsToItsEnd()
        Dim emf As Run = convert("emf")
        ' Only the absence of a fatal message on standard error is checked.
        Assert.DoesNotContain("Fatal", emf.Errors)
    End Sub

    <Fact>
    Public Sub OperationsApplyToFilesAndStandardInput()
        Dim dir As String = Folder("net.pnml", net())
        ' add-token turns the marking 2 0 0 into 3 1 1, one more token in each place.
        Dim marking As String = "# initial marking:" & vbLf & "3 1 1 "
        Assert.Contains(marking, RunProgram("Pnml2Any.exe", "-type=pim -operation=add-token net.pnml", dir).Output)
        ' With no file argument, the net is read from standard input.
        Assert.Contains(marking, RunProgram("Pnml2Any.exe", "-type=pim -operation=add-token", dir, net()).Output)
    End Sub

    <Fact>
    Public Sub UnknownOptionsAndMissingFiles()
        Dim dir As String = Folder("net.pnml", net(), "my net.pnml", net())
        ' A quoted name holding a space reaches the program as one file.
        Assert.StartsWith("PIM 1.0", RunProgram("Pnml2Any.exe", "-type=pim ""my net.pnml""", dir).Output)
        ' An unknown option gives the usage text on standard output.
        Assert.StartsWith("Usage:", RunProgram("Pnml2Any.exe", "-colour=red net.pnml", dir).Output)
        Dim run As Run = RunProgram("Pnml2Any.exe", "-type=pim missing.pnml net.pnml", dir)
        Assert.Contains("Warning: file 'missing.pnml' does not exist, ignored", run.Errors)
        ' The missing file is only warned about on standard error, and net.pnml after it is still
        ' converted.
        Assert.StartsWith("PIM 1.0", run.Output)
    End Sub

End Class
