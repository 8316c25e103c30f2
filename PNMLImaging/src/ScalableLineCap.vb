' Keeps a fixed set of line-cap shapes, built once by the shared constructor and stored unscaled.
' Callers pick one of the shared instances and call Scaled to get their own resized copy. Each
' shape is a stroke path in cap coordinates: the line's end sits at the origin, and negative y
' runs back along the line.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Friend NotInheritable Class ScalableLineCap
    Private _unscaled As CustomLineCap = Nothing

    Public Sub New()

    End Sub

    Public ReadOnly Property Unscaled() As CustomLineCap
        Get
            Return Me._unscaled
        End Get
    End Property

    ''' <summary>
    ''' Works on a clone, so setting WidthScale never changes the shared unscaled cap. The caller
    ''' owns the returned cap. A cap with no shape, such as none, gives Nothing.
    ''' </summary>
    Friend Function Scaled(ByVal factor As Single) As CustomLineCap
        Scaled = Nothing
        If Unscaled Is Nothing Then Return Scaled
        Scaled = DirectCast(Unscaled.Clone(), CustomLineCap)
        ' WidthScale sizes the cap relative to the pen width, so a factor of 2 doubles the drawn
        ' shape.
        Scaled.WidthScale = factor
    End Function

    Friend Shared none As New ScalableLineCap
    Friend Shared epnmlArrow As New ScalableLineCap
    Friend Shared epnmlInhibitor As New ScalableLineCap
    Friend Shared epnmlResetter As New ScalableLineCap
    Friend Shared umlCompositeArrow As New ScalableLineCap
    Friend Shared umlShared As New ScalableLineCap
    Friend Shared umlGeneralization As New ScalableLineCap
    Friend Shared umlActivityDiagram As New ScalableLineCap

    Shared Sub New()
        none._unscaled = Nothing

        Dim gp As GraphicsPath

        Dim AllRings As New GraphicsPath
        Dim R As Integer
        ' Four nested triangles shrink toward the tip. R = 1 gives (0,-1), (-4,-9), (4,-9), and R
        ' = 4 gives (0,-4), (-1,-6), (1,-6). Stroked together, they read as a filled arrowhead.
        For R = 1 To 4 Step 1
            AllRings.AddPolygon(New Point() {New Point(0, -R), New Point(R - 5, R - 10), New Point(5 - R, R - 10)})
        Next
        epnmlArrow._unscaled = New CustomLineCap(Nothing, AllRings)

        gp = New GraphicsPath
        Dim Rx As Integer
        For Rx = 0 To 3 Step 1
            ' Four concentric circles, all centred at (0,-5), with diameters 8, 6, 4 and 2.
            ' Stroked together, they form a solid dot.
            gp.AddEllipse(New RectangleF(Rx - 4, Rx - 9, 8 - 2 * Rx, 8 - 2 * Rx))
        Next
        epnmlInhibitor._unscaled = New CustomLineCap(Nothing, gp)

        Dim gp2 As New GraphicsPath
        ' This circle is centred at (0,-16), behind the arrow rings, which end at y = -9.
        Dim gpEllipse As New Rectangle(-4, -20, 8, 8)
        ' With connect False, the ring triangles stay separate figures and are not joined to the
        ' circle.
        gp2.AddPath(AllRings, False)
        gp2.AddEllipse(gpEllipse)
        epnmlResetter._unscaled = New CustomLineCap(Nothing, gp2)

        Dim gpUml As New GraphicsPath
        ' Two strokes run from the tip at the origin back to (-6,-11) and (6,-11), giving an open
        ' V head.
        gpUml.AddLine(New Point(0, 0), New Point(-6, -11))
        gpUml.AddLine(New Point(0, 0), New Point(6, -11))

        umlActivityDiagram._unscaled = New CustomLineCap(Nothing, gpUml)
    End Sub
End Class
