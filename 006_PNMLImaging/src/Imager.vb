Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Module Imager

    Public Function BitmapWithNet(ByVal net As PNML.PNMLNet, ByVal useUmlAD As Boolean) As Bitmap
        ' The bitmap is exactly the margined bounding box of the net's content.
        Dim siz As Size = net.ContentAsSelection.BoundingBoxMargined.Size
        Dim bmp As New Bitmap(siz.Width, siz.Height, Imaging.PixelFormat.Format32bppArgb)
        Dim net2 As PNML.PNMLNet = net.Clone
        ' net2 is drawn centred in the bitmap. The shift halves and rounds down, so a 301x200
        ' bitmap centres at (150,100).
        net2.Center = New Point(siz.Width >> 1, siz.Height >> 1)
        Dim gfx As Graphics = Graphics.FromImage(bmp)
        ' A new 32bpp ARGB bitmap starts transparent, so it is painted white before drawing.
        gfx.Clear(Color.White)
        If (useUmlAD) Then
            Dim drawer As New visitEPNMLAndDrawUMLActivityDiagram(gfx)
            drawer.visitNet(net2)
        Else
            Dim drawer As New visitEPNMLAndDrawPetrinet(gfx)
            drawer.visitNet(net2)
        End If
        gfx.Dispose()
        Return bmp
    End Function

End Module
