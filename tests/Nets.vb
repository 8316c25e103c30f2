Imports System.Diagnostics
Imports System.IO
Imports PNML

''' <summary>
''' Builds small nets and runs the programs for the tests.
''' </summary>
Public Module Nets

    ''' <summary>
    ''' Makes a place of default size at (x, y) in net and puts tokens fresh tokens in its marking;
    ''' a count of zero or less leaves it empty.
    ''' </summary>
    Public Function Place(ByVal net As PNMLNet, ByVal x As Integer, ByVal y As Integer, Optional ByVal tokens As Integer = 0, Optional ByVal name As String = "") As PNMLPlace
        Dim p As New PNMLPlace(False, False, New Point(x, y), PNMLRefOrPlace.DefaultSize, net)
        p.Name = name
        For i As Integer = 1 To tokens
            p.Marking.Add(New PNMLTokenContent())
        Next
        Return p
    End Function

    ''' <summary>
    ''' isXor goes to the constructor as its first argument and is read back elsewhere through
    ''' IsXor.
    ''' </summary>
    Public Function Trans(ByVal net As PNMLNet, ByVal x As Integer, ByVal y As Integer, Optional ByVal isXor As Boolean = False, Optional ByVal name As String = "") As PNMLTransition
        Dim t As New PNMLTransition(isXor, New Point(x, y), PNMLNode.DefaultSize, net)
        t.Name = name
        Return t
    End Function

    ''' <summary>
    ''' An arc from place p into t (inflow) when fromPlace, else from t into p (outflow).
    ''' </summary>
    Public Function Arc(ByVal p As PNMLRefOrPlace, ByVal t As PNMLTransition, ByVal fromPlace As Boolean, Optional ByVal weight As Integer = 1) As PNMLTransPlaceArc
        ' The arc always takes the transition before the place, and only its type string tells the
        ' direction.
        Dim a As New PNMLTransPlaceArc(If(fromPlace, "inflow", "outflow"), t, p)
        ' The weight lands only on the arc's own side: tokens consumed for an inflow, tokens
        ' produced for an outflow.
        If fromPlace Then a.SetNrTokensConsumed(weight) Else a.SetNrTokensProduced(weight)
        Return a
    End Function

    ''' <summary>
    ''' p1 -> t -> p2, p1 holding one token.
    ''' </summary>
    Public Function Chain(ByRef p1 As PNMLPlace, ByRef t As PNMLTransition, ByRef p2 As PNMLPlace) As PNMLDocument
        ' The nodes come back through ByRef parameters so tests can reach them as well as the
        ' document; all three sit on the line y = 40.
        Dim doc As New PNMLDocument()
        p1 = Place(doc, 40, 40, 1, "in")
        t = Trans(doc, 100, 40, False, "go")
        p2 = Place(doc, 160, 40, 0, "out")
        Arc(p1, t, True)
        Arc(p2, t, False)
        Return doc
    End Function

    Public Function ToPnml(ByVal doc As PNMLDocument) As String
        Dim sw As New StringWriter()
        ' Writing through a StringWriter keeps the whole PNML text in memory, for FromPnml or for
        ' a file made by Folder.
        PNMLIO.PNMLIO.Export(doc, New Xml.XmlTextWriter(sw), Nothing)
        Return sw.ToString()
    End Function

    Public Function FromPnml(ByVal pnml As String) As PNMLDocument
        Return PNMLIO.PNMLIO.Import(New Xml.XmlTextReader(New StringReader(pnml)), Nothing)
    End Function

    ''' <summary>
    ''' A new folder holding the given files, for a program's relative file arguments.
    ''' </summary>
    Public Function Folder(ByVal ParamArray files As String()) As String
        ' A random name under the temporary folder gives each call a fresh, empty folder, so tests
        ' never see each other's files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        ' files alternates name and content, so it must hold an even count; with no arguments the
        ' folder stays empty.
        For i As Integer = 0 To files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(dir, files(i)), files(i + 1))
        Next
        Return dir
    End Function

    ''' <summary>
    ''' Bytes keeps standard output unchanged for image formats. Output is the same bytes read as
    ''' UTF-8, and Errors is standard error.
    ''' </summary>
    Public Class Run
        Public Output As String
        Public Bytes As Byte()
        Public Errors As String
    End Class

    ''' <summary>
    ''' Runs one of the programs under Mono, as a user does, in folder dir.
    ''' </summary>
    Public Function RunProgram(ByVal exe As String, ByVal args As String, ByVal dir As String, Optional ByVal input As String = Nothing) As Run
        ' The programs are looked for beside the test assembly.
        Dim here As String = Path.GetDirectoryName(GetType(Nets).Assembly.Location)
        ' Only the program path is quoted here; args goes on as given, so callers quote file names
        ' holding spaces themselves.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(here, exe) & """ " & args)
        info.WorkingDirectory = dir
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            ' Standard error is drained in the background while standard output is read below, so
            ' a program that fills one pipe cannot stall waiting for the other to be read.
            Dim errors As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            ' Standard input is closed even when there is no input, so a program reading it sees
            ' its end; an IOException here, as when the program has already exited, is ignored.
            Try
                If input IsNot Nothing Then p.StandardInput.Write(input)
                p.StandardInput.Close()
            Catch ex As IO.IOException
            End Try
            Dim ms As New MemoryStream()
            ' Output is copied as raw bytes before WaitForExit, so binary pictures stay intact and
            ' the program never blocks on a full output pipe.
            p.StandardOutput.BaseStream.CopyTo(ms)
            p.WaitForExit()
            Dim result As New Run()
            result.Bytes = ms.ToArray()
            result.Output = Text.Encoding.UTF8.GetString(result.Bytes)
            ' Result waits until the program's standard error has ended.
            result.Errors = errors.Result
            Return result
        End Using
    End Function

End Module
