' Writes a net as PIM text: place and transition counts, each place's initial token count, then
' one row of inputs and one row of outputs per transition.
Imports PNML
Imports PNML.Collections
Imports System.IO

Public Class Pnml2PimConverter
   Inherits PnmlConverter

   Public Overrides ReadOnly Property MimeType() As String
      Get
         Return "text/pim"
      End Get
   End Property

   Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
      Dim trSet As PNMLTransitions = New PNMLTransitions()
      trSet.AddRange(doc.trans)
      Dim plSet As PNMLPlaces = New PNMLPlaces()
      plSet.AddRange(doc.place)
      Dim os As TextWriter = Console.Out
      os.WriteLine("PIM 1.0")
      os.WriteLine("# created with Pnml2Pim, VB.NET version")
      os.WriteLine()
      os.WriteLine("# number of places:")
      os.WriteLine(plSet.Count())
      os.WriteLine()
      os.WriteLine("# number of transitions:")
      os.WriteLine(trSet.Count())
      os.WriteLine()
      os.WriteLine("# initial marking:")
      ' Places keep the order of doc.place, and every later row lists its columns in that same
      ' order.
      For Each pl As PNMLPlace In plSet
         os.Write(pl.Marking.Count() & " ")
      Next
      os.WriteLine()
      os.WriteLine()
      os.WriteLine("# inputs, one line per transition:")
      For Each tr As PNMLTransition In trSet
         Dim setPr As IPNMLPlaceBagRO = tr.PreDerefBag
         For Each pl As PNMLPlace In plSet
            ' The place's count in the transition's input bag; a bag holding it twice writes '2 ',
            ' a place not in the bag '0 ', each followed by a space.
            os.Write(setPr.Count(pl) & " ")
         Next
         os.WriteLine()
      Next
      os.WriteLine()
      os.WriteLine("# outputs, one line per transition:")
      For Each tr As PNMLTransition In trSet
         Dim setPost As IPNMLPlaceBagRO = tr.PostDerefBag
         For Each pl As PNMLPlace In plSet
            os.Write(setPost.Count(pl) & " ")
         Next
         os.WriteLine()
      Next
      os.Close()
   End Sub

End Class
