' Writes a net to standard output in the text format that PNMLIO's exportToLola produces.
Imports PNML
Imports PNMLIO
Imports System.IO

Public Class pnml2lolaConverter
   Inherits PnmlConverter

   Public Overrides ReadOnly Property MimeType() As String
      Get
         Return "text/plain"
      End Get
   End Property

   Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
      Dim wr As TextWriter = Console.Out
      PNMLIO.PNMLIO.exportToLola(doc, wr)
   End Sub

End Class
