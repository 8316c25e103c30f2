' Renders a PNML net either to a 32-bit ARGB bitmap or to an EMF+ dual metafile, in both cases
' sized to the net's margined content bounding box times the scale. Both public functions compute
' that size the same way and pass a white-cleared Graphics to drawNet. drawNet draws a clone whose
' Center is placed in the middle of the unscaled box, applies the scale as a transform, and hands
' the clone to either the UML activity-diagram visitor or the Petri-net visitor.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Public Module Imager

    Public Function BitmapWithNet(ByVal net As PNML.PNMLNet, ByVal useUmlAD As Boolean, Optional ByVal scale As Single = 1.0F) As Bitmap
        ' The bitmap is exactly the margined bounding box of the net's content, times scale.
        Dim siz As Size = net.ContentAsSelection.BoundingBoxMargined.Size
        ' scaled keeps each side at least one pixel, so an empty or tiny net still gives a valid
        ' bitmap.
        Dim bmp As New Bitmap(scaled(siz.Width, scale), scaled(siz.Height, scale), Imaging.PixelFormat.Format32bppArgb)
        Dim gfx As Graphics = Graphics.FromImage(bmp)
        gfx.Clear(Color.White)
        drawNet(gfx, net, useUmlAD, siz, scale)
        gfx.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' The net drawn into an enhanced metafile, sized and scaled as BitmapWithNet does.
    ''' </summary>
    Public Function MetaFileWithNet(ByVal net As PNML.PNMLNet, ByVal useUmlAD As Boolean, ByVal scale As Single) As Metafile
        Dim siz As Size = net.ContentAsSelection.BoundingBoxMargined.Size
        Dim bounds As New Rectangle(0, 0, scaled(siz.Width, scale), scaled(siz.Height, scale))
        ' A metafile is recorded against a reference device context; a small bitmap's serves.
        Using refBmp As New Bitmap(1, 1), refGfx As Graphics = Graphics.FromImage(refBmp)
            ' While the HDC is held, GDI+ calls on refGfx are not allowed, so it is released right
            ' after the metafile is created.
            Dim hdc As IntPtr = refGfx.GetHdc()
            Dim mf As Metafile
            Try
                ' EmfPlusDual records both EMF+ and plain GDI EMF records, so readers without EMF+
                ' support can still play the file.
                mf = New Metafile(New MemoryStream(), hdc, bounds, MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)
            Finally
                refGfx.ReleaseHdc(hdc)
            End Try
            ' Disposing this Graphics ends the recording, so mf is complete by the time it is
            ' returned.
            Using gfx As Graphics = Graphics.FromImage(mf)
                gfx.Clear(Color.White)
                drawNet(gfx, net, useUmlAD, siz, scale)
            End Using
            Return mf
        End Using
    End Function

    Private Function scaled(ByVal length As Integer, ByVal scale As Single) As Integer
        ' For example, 250 at scale 1.5 gives 375, and 100 at scale 0.001 gives 0.1, which rounds
        ' to 0 and is raised to 1.
        Return Math.Max(1, Convert.ToInt32(length * scale))
    End Function

    Private Sub drawNet(ByVal gfx As Graphics, ByVal net As PNML.PNMLNet, ByVal useUmlAD As Boolean, ByVal siz As Size, ByVal scale As Single)
        Dim net2 As PNML.PNMLNet = net.Clone
        ' Center is set in unscaled units, so 301 by 200 gives (150, 100). The scale transform
        ' below then maps that point to the middle of the scaled image.
        net2.Center = New Point(siz.Width >> 1, siz.Height >> 1)
        gfx.ScaleTransform(scale, scale)
        If (useUmlAD) Then
            Dim drawer As New visitEPNMLAndDrawUMLActivityDiagram(gfx)
            drawer.visitNet(net2)
        Else
            Dim drawer As New visitEPNMLAndDrawPetrinet(gfx)
            drawer.visitNet(net2)
        End If
    End Sub

End Module
