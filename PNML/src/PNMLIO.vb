Imports System.IO
Imports System.Xml

Namespace PNMLIO

    ''' <summary>
    ''' Reads and writes PNML documents for the programs, through XMLHandler.
    ''' </summary>
    Public Class PNMLIO

        ''' <summary>
        ''' Reads one document. Throws with the reasons XMLHandler logged when the input is not
        ''' PNML that it can read.
        ''' </summary>
        Public Shared Function Import(ByVal rdr As XmlTextReader, ByVal filter As PNMLUtilities.IXMLFilter) As PNML.PNMLDocument
            Dim log As New PNMLUtilities.ErrorLogger("reading PNML")
            Dim doc As PNML.PNMLDocument = New PNML.XMLHandler(log).ImportPNML(rdr, filter)
            If doc Is Nothing Then
                ' The import finds no net outside /pnml/net without logging why.
                If log.Count = 0 Then log.Log("the input holds no net in PNML without a namespace")
                Throw New Exception(log.ToString())
            End If
            Return doc
        End Function

        Public Shared Sub Export(ByVal doc As PNML.PNMLDocument, ByVal writer As XmlTextWriter, ByVal errorHandler As PNMLUtilities.ErrorLogger)
            Dim handler As New PNML.XMLHandler(errorHandler)
            handler.ExportPNML(doc, writer)
        End Sub

        ''' <summary>
        ''' Writes the net, pages included, in LoLA's input format: every place, the initial
        ''' marking and every transition with the places it consumes from and produces into, with
        ''' the arc weights. An XOR transition consumes from one input and produces into one output,
        ''' so it becomes one transition for each such pair.
        ''' </summary>
        Public Shared Sub exportToLola(ByVal doc As PNML.PNMLDocument, ByVal writer As TextWriter)
            Dim names As New Hashtable
            Dim places As New ArrayList
            For Each p As PNML.PNMLPlace In doc.AllPlaces()
                places.Add(p)
            Next
            writer.WriteLine("{ net " & doc.Id & " }")
            writer.WriteLine("PLACE")
            Dim list As New ArrayList
            For Each p As PNML.PNMLPlace In places
                list.Add(lolaName(p.Id, names))
            Next
            writer.WriteLine("  " & String.Join(", ", CType(list.ToArray(GetType(String)), String())) & ";")
            writer.WriteLine("MARKING")
            list.Clear()
            For Each p As PNML.PNMLPlace In places
                If p.Marking.Count > 0 Then list.Add(names(p.Id) & " : " & p.Marking.Count)
            Next
            writer.WriteLine("  " & String.Join(", ", CType(list.ToArray(GetType(String)), String())) & ";")
            For Each t As PNML.PNMLTransition In doc.AllTransitions()
                Dim pre As PNML.Collections.IPNMLPlaceBagRO = t.PreDerefBag, post As PNML.Collections.IPNMLPlaceBagRO = t.PostDerefBag
                For Each a As PNML.PNMLTransPlaceArc In t.ConnectingArcs
                    If Not PNML.PNMLTransPlaceArc.IsDirectedChannelType(a.FullType) Then
                        writer.WriteLine("{ " & t.Id & " has inhibitor, reset or store arcs, which are left out }")
                        Exit For
                    End If
                Next
                If Not t.IsXor Then
                    writeLolaTransition(writer, lolaName(t.Id, names), places, pre, post, Nothing, Nothing, names)
                    Continue For
                End If
                Dim inputs As New ArrayList, outputs As New ArrayList
                For Each p As PNML.PNMLPlace In places
                    If pre.Count(p) > 0 Then inputs.Add(p)
                    If post.Count(p) > 0 Then outputs.Add(p)
                Next
                If inputs.Count = 0 Then inputs.Add(Nothing)
                If outputs.Count = 0 Then outputs.Add(Nothing)
                For Each i As PNML.PNMLPlace In inputs
                    For Each o As PNML.PNMLPlace In outputs
                        Dim name As String = t.Id
                        If i IsNot Nothing Then name &= "_" & i.Id
                        If o IsNot Nothing Then name &= "_" & o.Id
                        writeLolaTransition(writer, lolaName(name, names), places, pre, post, i, o, names)
                    Next
                Next
            Next
            writer.Flush()
        End Sub

        ''' <summary>
        ''' One transition; when only is given (for an XOR transition), only that input and that
        ''' output count.
        ''' </summary>
        Private Shared Sub writeLolaTransition(ByVal writer As TextWriter, ByVal name As String, ByVal places As ArrayList, ByVal pre As PNML.Collections.IPNMLPlaceBagRO, ByVal post As PNML.Collections.IPNMLPlaceBagRO, ByVal onlyInput As PNML.PNMLPlace, ByVal onlyOutput As PNML.PNMLPlace, ByVal names As Hashtable)
            Dim consume As New ArrayList, produce As New ArrayList
            Dim oneOfEach As Boolean = onlyInput IsNot Nothing OrElse onlyOutput IsNot Nothing
            For Each p As PNML.PNMLPlace In places
                If pre.Count(p) > 0 AndAlso (Not oneOfEach OrElse p Is onlyInput) Then consume.Add(names(p.Id) & " : " & pre.Count(p))
                If post.Count(p) > 0 AndAlso (Not oneOfEach OrElse p Is onlyOutput) Then produce.Add(names(p.Id) & " : " & post.Count(p))
            Next
            writer.WriteLine("TRANSITION " & name)
            writer.WriteLine("  CONSUME " & String.Join(", ", CType(consume.ToArray(GetType(String)), String())) & ";")
            writer.WriteLine("  PRODUCE " & String.Join(", ", CType(produce.ToArray(GetType(String)), String())) & ";")
        End Sub

        Private Shared ReadOnly lolaKeywords As String() = {"PLACE", "MARKING", "TRANSITION", "CONSUME", "PRODUCE", "SAFE", "STRONG", "WEAK", "FAIR"}

        ''' <summary>
        ''' A LoLA identifier for id, the same on every call: characters other than letters, digits
        ''' and underscores become underscores, and a keyword or a name already taken gets a suffix.
        ''' </summary>
        Private Shared Function lolaName(ByVal id As String, ByVal names As Hashtable) As String
            If names.Contains(id) Then Return DirectCast(names(id), String)
            Dim name As String = System.Text.RegularExpressions.Regex.Replace(id, "[^A-Za-z0-9_]", "_")
            If name = "" Then name = "_"
            Dim candidate As String = name
            Dim k As Integer = 1
            While names.ContainsValue(candidate) OrElse Array.IndexOf(lolaKeywords, candidate.ToUpper()) >= 0
                k += 1
                candidate = name & "_" & k
            End While
            names(id) = candidate
            Return candidate
        End Function

    End Class

End Namespace
