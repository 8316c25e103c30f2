' Converts a net to the CPN format by serialising it to PNML text in memory, running an XSLT
' stylesheet over that text, and copying the transformed bytes to standard output.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports PNML
Imports PNMLIO
Imports PNMLUtilities

Public Class Pnml2Cpn6Converter
   Inherits PnmlConverter

   Public Overrides ReadOnly Property MimeType() As String
      Get
         Return "text/cpn6+xml"
      End Get
   End Property

   Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
      Dim br As BinaryReader
      Dim pnmlText As New StringBuilder()
      PNMLIO.PNMLIO.Export(doc, New XmlTextWriter(New StringWriter(pnmlText)), Nothing)
      ' Static: the filter is built once and reused for every later conversion in the process.
      Static doc2CpnXslt2Converter As New Xslt2AnyFilter("Cpn\pnml2cpn.xslt")
      br = doc2CpnXslt2Converter.Xml2Any(New XmlTextReader(New StringReader(pnmlText.ToString())))

      Dim output As BinaryWriter = New BinaryWriter(Console.OpenStandardOutput())
      While True
         Dim bytesBuff As Byte() = br.ReadBytes(2048)
         If bytesBuff.Length = 0 Then
            Exit While
         End If
         output.Write(bytesBuff)
      End While
      output.Close()
   End Sub
End Class
