Imports PNML
Imports PNMLImaging
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Renders a net as an enhanced metafile written to standard output.
''' </summary>
Friend Class Pnml2MetafileConverter
   Inherits PnmlConverter

   Private _emfType As MetafileType

   Public Sub New(ByVal emfType As MetafileType)
      _emfType = emfType
   End Sub

   Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
      Dim g As Graphics = Nothing
      Dim hdc As IntPtr
      Dim ios As Stream = Console.OpenStandardOutput()
      Dim netToRender As Metafile = Imager.MetaFileWithNet(doc, False, 1.0F)
      Dim ems As MemoryStream = New MemoryStream()
      Dim result As Metafile = Nothing
      Dim h As Graphics = Nothing
      ' GetHdc must be paired with ReleaseHdc before the Graphics object is disposed, so the
      ' release sits in the outer Finally.
      Try
         ' Create a Graphics object.
         g = Graphics.FromHwnd(IntPtr.Zero)
         hdc = g.GetHdc()
         Try
            ' Create a new Metafile in the memory stream, referencing the screen device context.
            result = New Metafile(ems, hdc)
            h = Graphics.FromImage(result)
            h.DrawImage(netToRender, 0, 0)
         Finally
            If h IsNot Nothing Then h.Dispose()
            ' The metafile is disposed before the stream is copied, so its records are complete
            ' when written.
            If result IsNot Nothing Then result.Dispose()
         End Try
      Finally
         ' When FromHwnd fails (no display), g is Nothing and its exception goes on unhidden.
         If g IsNot Nothing Then
            g.ReleaseHdc(hdc)
            g.Dispose()
         End If
      End Try
      ems.Position = 0
      ems.WriteTo(ios)
      ios.Close()
   End Sub

   Public Overrides ReadOnly Property MimeType() As String
      Get
         Return "image/x-emf"
      End Get
   End Property
End Class
