' Writes a net back out as indented UTF-8 PNML XML on standard output, using the library's own
' exporter.
Imports System.Xml
Imports PNML
Imports PNMLIO
Imports System.Text
Public Class Pnml2PnmlConverter
   Inherits PnmlConverter

   Public Overrides ReadOnly Property MimeType() As String
      Get
         Return "text/pnml+xml"
      End Get
   End Property

   Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
      Dim wr As XmlTextWriter = New XmlTextWriter(Console.OpenStandardOutput(), Encoding.UTF8)
      wr.Formatting = Formatting.Indented
      PNMLIO.PNMLIO.Export(doc, wr, Nothing)
      wr.Close()
   End Sub
End Class
