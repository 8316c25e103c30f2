' Renders a net to an image, encoded in the format its file extension names, and writes it to
' standard output.
Imports System.Drawing
Imports System.IO
Imports PNML
Imports PNMLImaging

Friend Class Pnml2BitmapConverter
   Inherits PnmlConverter

   Public Sub New(ByVal fileExt As String)
      ' Lowercased once so the encoder lookup and MimeType both see e.g. 'png' for 'PNG'.
      _extension = fileExt.ToLower()
   End Sub

   Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
      Dim netToRender As Bitmap = Imager.BitmapWithNet(doc, False, 1.0F)
      Dim ios As Stream = Console.OpenStandardOutput()
      Dim frm As Imaging.ImageFormat = PNMLImaging.Utilities.ImageFormat("." + _extension)
      ' Saved to memory first: some encoders (TIFF) need a seekable stream, which standard output is not.
      Dim ms As New MemoryStream()
      netToRender.Save(ms, frm)
      ms.WriteTo(ios)
      ios.Close()
   End Sub

   Public Overrides ReadOnly Property MimeType() As String
      Get
         Select Case _extension
            Case "ps", "eps"
               Return "application/postscript"
            ' Any other extension maps to 'image/<ext>', e.g. 'gif' gives 'image/gif'.
            Case Else
               Return "image/" + _extension
         End Select
      End Get
   End Property

   Private _extension As String
End Class
