Imports System.IO
Imports System.Xml
Imports PNMLUtilities

Public Class UtilitiesTests

    <Fact>
    Public Sub ErrorLoggerCountsErrorsButNotWarnings()
        ' The name given here becomes the prefix of ToString, so "an error" reads back as
        ' "reading: an error".
        Dim log As New ErrorLogger("reading")
        ' Messages logged through NonFatal leave Count at zero, so only the direct Log call below
        ' is counted.
        log.NonFatal.Log("a warning")
        Assert.Equal(0, log.Count)
        log.Log("an error")
        Assert.Equal(1, log.Count)
        Assert.Equal("reading: an error", log.ToString())
    End Sub

    ''' <summary>
    ''' Averages 20000 draws so the sample mean lands close to the true mean. For a deviation of 2
    ''' the standard error is about 0.014, well inside the ±0.1 window used below.
    ''' </summary>
    Private Shared Function meanOf(ByVal d As GammaDistribution, ByVal gen As IUniform01RandomGenerator) As Double
        Dim sum As Double = 0
        For i As Integer = 1 To 20000
            sum += d.Random(gen)
        Next
        Return sum / 20000
    End Function

    <Fact>
    Public Sub DistributionsDrawAroundTheirMean()
        ' A single seeded generator feeds both distributions, so every run draws the same numbers.
        Dim gen As New SeedableUniform01RandomGenerator(7)
        Dim gamma As New GammaDistribution()
        gamma.Mean = 4
        gamma.Deviation = 2
        Assert.InRange(meanOf(gamma, gen), 3.9, 4.1)
        Dim erlang As New ErlangDistribution()
        ' The test expects a fractional count to be rounded to a whole number of draws, so 2.6
        ' reads back as 3.
        erlang.NrExponentialDraws = 2.6
        Assert.Equal(3.0, erlang.NrExponentialDraws)
        erlang.ExponentialMean = 0.5
        ' Three exponential draws with mean 0.5 each sum to an expected 1.5.
        Assert.InRange(meanOf(erlang, gen), 1.45, 1.55)
    End Sub

    <Fact>
    Public Sub ASeedRepeatsItsSequence()
        Dim gen As ISeedableUniform01RandomGenerator = New SeedableUniform01RandomGenerator(42)
        Dim first As Double() = {gen.NextDouble(), gen.NextDouble(), gen.NextDouble()}
        ' Setting Seed again restarts the sequence, so the next three draws equal the first three.
        gen.Seed = 42
        Assert.Equal(first, {gen.NextDouble(), gen.NextDouble(), gen.NextDouble()})
        ' A generator seeded from the clock tells its seed, so its sequence can be replayed.
        gen = New SeedableUniform01RandomGenerator()
        ' The replay is seeded from gen's reported seed before gen draws anything, so both
        ' generators start at the same point.
        Dim replay As ISeedableUniform01RandomGenerator = New SeedableUniform01RandomGenerator(gen.Seed)
        Assert.Equal({gen.NextDouble(), gen.NextDouble()}, {replay.NextDouble(), replay.NextDouble()})
    End Sub

    ''' <summary>
    ''' A number whose value the undo managers save and restore.
    ''' </summary>
    Private Class Counter
        Implements IRestorable
        Public Value As Integer
        ''' <summary>
        ''' The value is boxed into an Object; Restore unboxes it with CInt.
        ''' </summary>
        Public Function Backup() As Object Implements IRestorable.Backup
            Return Value
        End Function
        Public Sub Restore(ByVal backup As Object) Implements IRestorable.Restore
            Value = CInt(backup)
        End Sub
    End Class

    <Fact>
    Public Sub UndoAndRedoGoBackAndForthInOrder()
        Dim c As New Counter()
        Dim changes As Integer = 0
        Dim restored As Integer = 0
        ' The function hands the managed object to UndoManager. The two callbacks count change
        ' notifications and restore notifications.
        Dim um As New ObservantUndoManager(New UndoManager(Function() c), Sub() changes += 1, Sub() restored += 1)
        Assert.False(um.CanUndo)
        For v As Integer = 1 To 3
            ' ToUndo snapshots the value before each change, saving 0, 1 and 2 while the value
            ' becomes 3.
            um.ToUndo()
            c.Value = v
        Next
        um.Undo()
        Assert.Equal(2, c.Value)
        um.Undo()
        Assert.Equal(1, c.Value)
        um.Redo()
        Assert.Equal(2, c.Value)
        um.RedoAll()
        Assert.Equal(3, c.Value)
        Assert.False(um.CanRedo)
        um.UndoAll()
        Assert.Equal(0, c.Value)
        Assert.False(um.CanUndo)
        ' A new snapshot taken after undoing throws away the redo history.
        um.ToUndo()
        Assert.False(um.CanRedo)
        Assert.True(changes > 0)
        ' Undo, Undo, Redo, RedoAll and UndoAll make five calls. UndoAll spans three steps, yet
        ' the test expects one restore notification per call.
        Assert.Equal(5, restored)
    End Sub

    <Fact>
    Public Sub InstalledFilesAreFoundInSubfolders()
        ' The relative path, including its subfolder, is resolved against the installation.
        Dim path As String = Installation.FullPathToFile("Cpn\pnml2cpn.xslt")
        Assert.True(File.Exists(path))
        Assert.Throws(Of InstallationException)(Function() Installation.FullPathToFile("Cpn\no such file.xslt"))
    End Sub

    <Fact>
    Public Sub StylesheetsTransformXml()
        ' The stylesheet writes the number of c children of the root a into attribute n. The
        ' source has two, giving "2".
        Dim dir As String = Folder("copy.xslt", "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" & _
            "<xsl:template match='/a'><b n='{count(c)}'/></xsl:template></xsl:stylesheet>")
        Dim source As String = "<a><c/><c/></a>"
        Dim filter As New XsltXmlFilter(Path.Combine(dir, "copy.xslt"))
        Dim result As New XmlDocument()
        result.Load(filter.Translate(New XmlTextReader(New StringReader(source))))
        Assert.Equal("2", result.DocumentElement.GetAttribute("n"))
        ' This filter returns raw bytes. Up to 1000 of them are decoded as UTF-8 and searched for
        ' the output element.
        Dim bytes As BinaryReader = New Xslt2AnyFilter(Path.Combine(dir, "copy.xslt")).Xml2Any(New XmlTextReader(New StringReader(source)))
        Assert.Contains("<b n=""2""", Text.Encoding.UTF8.GetString(bytes.ReadBytes(1000)))
    End Sub

    <Fact>
    Public Sub ObservablesKeepTheirBounds()
        Dim changes As Integer = 0
        Dim inner As New DoubleObservable(0.5)
        ' The bounds 0 and 1 clamp every assignment.
        Dim limited As New LtdDoubleObservable(inner, 0, 1)
        limited.AddObserver(Sub() changes += 1)
        ' 1.5 is stored as 1 and -2 as 0. Both assignments change the value, so the observer fires
        ' twice.
        limited.Value = 1.5
        Assert.Equal(1.0, limited.Value)
        limited.Value = -2
        Assert.Equal(0.0, limited.Value)
        Assert.Equal(2, changes)
        Dim copy As IDoubleObservable = limited.Clone()
        ' 7 is clamped to 1 in the clone alone; the original keeps 0.
        copy.Value = 7
        Assert.Equal(1.0, copy.Value)
        Assert.Equal(0.0, limited.Value)
    End Sub

    <Fact>
    Public Sub RootNamespacesAreRegistered()
        Dim doc As New XmlDocument()
        doc.LoadXml("<r xmlns='urn:a' xmlns:x='urn:x'><x:e/></r>")
        ' Prefixes declared on the root element are registered. This lets x resolve in the XPath
        ' below, while the undeclared prefix y looks up as Nothing.
        Dim ns As XmlNamespaceManager = XML.RootNamespaceManager(doc)
        Assert.Equal("urn:x", ns.LookupNamespace("x"))
        Assert.Equal(1, doc.SelectNodes("/*/x:e", ns).Count)
        Assert.Null(ns.LookupNamespace("y"))
    End Sub

End Class
