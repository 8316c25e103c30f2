' Draws a PNML net as a UML activity diagram by overriding the drawing visitor. visitNet first
' measures every transition and page to find one shared block size, then visits all nodes before
' all arcs, and finally draws every name in a second pass. A process is drawn as a diamond when it
' has XOR firing semantics, as a rounded block when it has exactly one input and one output arc,
' and otherwise as a small bar rotated in 45-degree steps. Places become a filled dot, with a ring
' added for end places, while pass-through places and store places are hidden. For bars, arc ends
' are spread along the rotated edges by sorting the arcs on their angle in the bar's own frame.
Imports System.Drawing
Imports system.drawing.drawing2d


Imports Core = PNML
Imports PNML.Tools
Imports PNML.Features

''' <summary>
''' Specialization of visitEPNMLAndDraw for drawing UMLActivity diagrams. 
''' </summary>
''' <remarks>
''' The following subset of elements is included by default: places except isStore,
''' processes. If a place is an input and/or output place, it is only visibible as
''' output and input places, respectively. 
''' </remarks>
Public Class visitEPNMLAndDrawUMLActivityDiagram
    Inherits visitEPNMLAndDraw

    ''' <summary>
    ''' Per-dimension maximum of blockSize over all transitions and pages, filled by visitNet. It is
    ''' empty until then and is never reset, so on a reused instance it can only grow.
    ''' </summary>
    Protected maxBlockSize As Size
    ''' <summary>
    ''' Shared defaults assigned once by the shared constructor at the end of the class: 10x10 bars
    ''' and start dots, and 20x20 end rings.
    ''' </summary>
    Protected Shared barColor As Color
    Protected Shared barSize As Size
    Protected Shared endPlaceSize As Size
    Protected Shared startPlaceSize As Size

    ''' <summary>
    ''' Used for both the fill and the outline of block rectangles, so the two shapes coincide.
    ''' </summary>
    Protected Const blockCornerRadius As Integer = 15

    Public Sub New(ByVal g As Graphics)
        MyBase.New(g)
    End Sub

    ''' <summary>
    ''' Hides any place with exactly one input and one output arc (virtual arcs counted), any store
    ''' place that is not such a pass-through, and any process-place arc whose place is a store.
    ''' Everything else is left to the base rule.
    ''' </summary>
    Protected Overrides Function IsVisible(ByVal elem As Core.PNMLNetElement) As Boolean
        If TypeOf elem Is Core.PNMLRefOrPlace Then
            Dim p As Core.PNMLRefOrPlace = DirectCast(elem, PNML.PNMLRefOrPlace)

            If p.InputArcsWithVirtual.IsSingleton AndAlso p.OutputArcsWithVirtual.IsSingleton Then
                Return False
            Else
                If p.MyPlace.IsStore Then Return False
            End If
        ElseIf TypeOf elem Is Core.PNMLProcessPlaceArc Then
            Dim arc As Core.PNMLProcessPlaceArc = DirectCast(elem, PNML.PNMLProcessPlaceArc)
            If arc.placeNode.MyPlace.IsStore Then Return False
        End If

        Return MyBase.IsVisible(elem)
    End Function
    ''' <summary>
    ''' XOR and block processes get the shared maxBlockSize once visitNet has set it, and their own
    ''' text-based size before that. Other processes are bars, and places are sized as end rings or
    ''' start dots.
    ''' </summary>
    Default Protected Overloads Overrides ReadOnly Property NodeSize(ByVal node As Core.PNMLNode) As System.Drawing.Size
        Get
            If TypeOf node Is Core.PNMLProcess Then
                Dim process As Core.PNMLProcess = DirectCast(node, PNML.PNMLProcess)
                If isXOR(process) OrElse isBlock(process) Then
                    If maxBlockSize.IsEmpty Then
                        Return blockSize(process)
                    Else
                        Return maxBlockSize
                    End If
                End If
                Return barSize
            ElseIf TypeOf node Is Core.PNMLRefOrPlace Then
                Dim place As Core.PNMLRefOrPlace = DirectCast(node, PNML.PNMLRefOrPlace)
                If isEndPlace(place) Then Return endPlaceSize
                Return startPlaceSize
            End If
            Return MyBase.NodeSize(node)
        End Get
    End Property

    ''' <summary>
    ''' Returns true for an EndPlace, false for a StartPlace.
    ''' </summary>
    ''' <returns>true for places without outgoing arcs and for references with ArcType = "outflow",
    ''' false otherwise for places or for references without ArcType.</returns>
    Private Shared Function isEndPlace(ByVal place As Core.PNMLRefOrPlace) As Boolean
        ' A real place is an end place when its postset is empty. Any other RefOrPlace is an end
        ' place only when its ArcType is exactly "outflow".
        If TypeOf place Is Core.PNMLPlace Then
            Return place.Postset.IsEmpty
        Else
            Return place.ArcType = "outflow"
        End If
    End Function

    Private Shared Function isXOR(ByVal process As Core.PNMLProcess) As Boolean
        If TypeOf process Is Core.PNMLTransition AndAlso _
        DirectCast(process, Core.PNMLTransition).firingSemantics = Core.PNMLTransition.e_firingSemantics.xorSem Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The XOR test comes first, so an XOR transition with single in and out arcs is still drawn as
    ''' a diamond, not a block.
    ''' </summary>
    Private Shared Function isBlock(ByVal process As Core.PNMLProcess) As Boolean
        If Not isXOR(process) AndAlso process.InputArcsWithVirtual.IsSingleton AndAlso process.OutputArcsWithVirtual.IsSingleton Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Sub visitNet(ByVal net As Core.PNMLNet)
        ' A whole document is wrapped in PNMLDocumentPlaceToXor, and that wrapper is what gets
        ' sized and drawn from here on.
        If TypeOf net Is Core.PNMLDocument Then net = New PNMLTransformation.PNMLDocumentPlaceToXor(DirectCast(net, PNML.PNMLDocument))

        Dim s As Size
        ' Width and height are maximised independently, so they may come from different processes.
        ' Bars also contribute 75x20, so any net with a transition or page ends up at least 75x20.
        For Each t As Core.PNMLTransition In net.trans
            s = blockSize(t)
            If s.Width > maxBlockSize.Width Then maxBlockSize.Width = s.Width
            If s.Height > maxBlockSize.Height Then maxBlockSize.Height = s.Height
        Next
        For Each p As PNML.PNMLPage In net.page
            s = blockSize(p)
            If s.Width > maxBlockSize.Width Then maxBlockSize.Width = s.Width
            If s.Height > maxBlockSize.Height Then maxBlockSize.Height = s.Height
        Next

        ' Nodes are visited before arcs, so the attachment points that nodes record already exist
        ' when any arc is visited.
        For Each elem As Core.PNMLNetElement In net.NodesThenArcsWithVirtual
            elem.accept(Me)
        Next

        ' Names are drawn in a separate pass after all shapes, so no later shape or arc paints
        ' over them.
        For Each elem As Core.PNMLNetElement In net.NodesThenArcsWithVirtual
            DrawName(elem)
        Next
    End Sub

    ''' <summary>
    ''' The name wraps at 60 px, then 10 px of width and 8 px of height are added, with a minimum of
    ''' 75x20. For example, text measuring 40x14 becomes 50x22, and the width is then raised to give
    ''' 75x22. Bars always return 75x20.
    ''' </summary>
    Private Function blockSize(ByVal process As Core.PNMLProcess) As Size
        If isXOR(process) OrElse isBlock(process) Then
            Dim textSize As SizeF = g.MeasureString(Features.NameToDisplay(process), visitEPNMLAndDraw.Font, 60)
            textSize.Width += 10
            textSize.Height += 8
            If textSize.Width < 75 Then textSize.Width = 75
            If textSize.Height < 20 Then textSize.Height = 20
            Return textSize.ToSize
        Else
            Return New System.Drawing.Size(75, 20)
        End If
    End Function

    Public Overrides Sub visitPlace(ByVal place As Core.PNMLPlace)
        visitRefOrPlace(place)
    End Sub
    Public Overrides Sub visitReferencePlace(ByVal refplace As Core.PNMLReferencePlace)
        visitRefOrPlace(refplace)
    End Sub
    Friend Sub visitRefOrPlace(ByVal place As Core.PNMLRefOrPlace)
        ' Hidden places draw nothing and record no attachment points.
        If Not IsVisible(place) Then Exit Sub

        'Draw a filled circle for the source for messages flowing out of the flow
        'most places have at least one inflow
        Dim pt As Point = New Point(place.cX - Convert.ToInt32(startPlaceSize.Width / 2), place.cY - Convert.ToInt32(startPlaceSize.Height / 2))
        g.FillEllipse(Drawing.Brushes.Black, New Rectangle(pt, startPlaceSize))

        'draw a filled black circle with hollow border for the endplace where a message flows into the flow
        If isEndPlace(place) Then
            ' The end ring is centred on the same point as the dot already filled above, so an end
            ' place shows a dot inside a ring.
            pt = New Point(place.cX - Convert.ToInt32(endPlaceSize.Width / 2), place.cY - Convert.ToInt32(endPlaceSize.Height / 2))
            Dim outline As Pen = New Pen(Color.Black, 1)
            g.DrawEllipse(outline, New Rectangle(pt, endPlaceSize))
        End If

        ' Attachment points are recorded even for end places, after both shapes are drawn.
        rememberAttachmentPoints(place)
    End Sub

    Public Overrides Sub visitTransition(ByVal trans As Core.PNMLTransition)
        visitProcess(trans)
    End Sub
    Public Overrides Sub visitPage(ByVal page As Core.PNMLPage)
        visitProcess(page)
    End Sub
    ''' <summary>
    ''' Names of XOR and block processes are drawn centred inside the shape. Names of all other
    ''' nodes, including bars, use the base placement.
    ''' </summary>
    Protected Overrides Sub DrawNodeName(ByVal node As Core.PNMLNode)
        If Not TypeOf node Is Core.PNMLProcess Then
            MyBase.DrawNodeName(node)
        Else
            Dim process As Core.PNMLProcess = DirectCast(node, PNML.PNMLProcess)
            If isXOR(process) OrElse isBlock(process) Then
                drawNodeNameInCenter(process)
            Else
                MyBase.DrawNodeName(process)
            End If
        End If
    End Sub
    Private Sub drawNodeNameInCenter(ByVal node As Core.PNMLNode)
        ' The name wraps at 80 px here, while blockSize wraps at 60 px. The box is centred on the
        ' node centre.
        Dim textSize As SizeF = g.MeasureString(Features.NameToDisplay(node), visitEPNMLAndDraw.Font, 80)
        Dim fmt As New StringFormat
        fmt.Alignment = StringAlignment.Near
        DrawStringWithRectangle(visitEPNMLAndDraw.Font, New RectangleF(node.cX - textSize.Width / 2, node.cY - textSize.Height / 2, textSize.Width, textSize.Height), Features.NameToDisplay(node), New SolidBrush(Color.Black), fmt)
    End Sub
    Friend Sub visitProcess(ByVal process As Core.PNMLProcess)
        ' These are half sizes. They serve as the diamond's reach from the centre and as the bar's
        ' half extents.
        Dim width As Single = Me.NodeSize(process).Width / 2
        Dim height As Single = Me.NodeSize(process).Height / 2

        ' The diamond joins the midpoints of the four sides of the node's bounding box.
        If isXOR(process) Then
            Dim top As PointF = New PointF(process.cX, process.cY - height)
            Dim front As PointF = New PointF(process.cX + width, process.cY)
            Dim bottom As PointF = New PointF(process.cX, process.cY + height)
            Dim back As PointF = New PointF(process.cX - width, process.cY)
            Dim gp As New Drawing2D.GraphicsPath
            gp.AddLine(top, front)
            gp.AddLine(front, bottom)
            gp.AddLine(bottom, back)
            gp.AddLine(back, top)

            Dim rect As New RectangleF(process.cX - width, process.cY - height, process.cX + width, process.cY + height)
            ' The fill is the rectangle's region intersected with the diamond path. The path
            ' itself is then outlined.
            Dim diamondRegion As New Region(rect)
            diamondRegion.Intersect(gp)

            g.FillRegion(fillToUse(process), diamondRegion)
            Dim outline As New Pen(Color.Black, 1)
            g.DrawPath(outline, gp)
            rememberAttachmentPoints(process)

        ElseIf isBlock(process) Then
            ' This uses maxBlockSize directly rather than NodeSize; after visitNet has run, the
            ' two give the same size.
            Dim rect As New Rectangle(process.cX - Convert.ToInt32(maxBlockSize.Width / 2), process.cY - Convert.ToInt32(maxBlockSize.Height / 2), maxBlockSize.Width, maxBlockSize.Height)
            DrawFilledRoundRect(fillToUse(process), rect, blockCornerRadius)
            Dim outline As New Pen(Color.Black, 1)
            DrawRoundRect(outline, rect, blockCornerRadius)
            rememberAttachmentPoints(process)

        Else
            'bar symbol
            Dim asum As Point = Point.Empty
            Dim bsum As Point = Point.Empty
            Dim acount As Integer = 0
            Dim bcount As Integer = 0
            ' Averages the points where outgoing arcs leave (SourceAdjacentPoint) into a, and the
            ' points where incoming arcs arrive (TargetAdjacentPoint) into b. A side with no arcs
            ' falls back to the centre.
            For Each arc As Core.PNMLArc In process.ConnectingArcsWithVirtual
                If arc.sourceNode Is process Then
                    Dim sap As Point = arc.SourceAdjacentPoint
                    asum.Offset(sap.X, sap.Y)
                    acount += 1
                Else
                    Dim tap As Point = arc.TargetAdjacentPoint
                    bsum.Offset(tap.X, tap.Y)
                    bcount += 1
                End If
            Next
            Dim a As Point
            Dim b As Point
            If acount = 0 Then
                a = New Point(process.cX, process.cY)
            Else
                a = New Point(Convert.ToInt32(asum.X / acount), Convert.ToInt32(asum.Y / acount))
            End If
            If bcount = 0 Then
                b = New Point(process.cX, process.cY)
            Else
                b = New Point(Convert.ToInt32(bsum.X / bcount), Convert.ToInt32(bsum.Y / bcount))
            End If

            ' The direction from a to b, in degrees, is rounded to a multiple of 45. For example,
            ' d=(10,10) gives 45 and d=(0,-20) gives -90. Convert.ToInt32 rounds halves to even,
            ' so 22.5/45=0.5 becomes 0.
            Dim d As Point = New Point(b.X - a.X, b.Y - a.Y)
            Dim angle As Single = Math.Atan2(d.Y, d.X) * 180 / Math.PI
            angle = Convert.ToInt32(angle / 45) * 45

            ' With the default prepend order, a local point is first rotated about the origin and
            ' then moved to the process centre.
            Dim transform As New Matrix
            transform.Translate(process.cX, process.cY)
            transform.Rotate(angle)
            ' The container saves the graphics state, so EndContainer drops the extra transform.
            ' Multiply prepends the bar transform to the existing one.
            Dim gContainer As GraphicsContainer = g.BeginContainer
            Dim currentTransform As Matrix = g.Transform
            currentTransform.Multiply(transform)
            g.Transform = currentTransform

            Dim aBrush As New SolidBrush(barColor)
            ' The rectangle is centred on the local origin, so after the transform it is centred
            ' on the process and rotated.
            g.FillRectangle(aBrush, -width, -height, 2 * width, 2 * height)

            g.EndContainer(gContainer)

            ' Receives the local-to-world transform, from which it builds its own inverse.
            rememberBarAttachmentPoints(process, transform)
        End If
    End Sub

    ''' <summary>
    ''' Wraps the inverse of the bar transform. Each measure maps an arc's adjacent point into
    ''' bar-local coordinates and returns its angle in degrees from Atan2, in the range -180 to 180.
    ''' </summary>
    Private Class Transformed
        Friend Sub New(ByVal transform As Matrix)
            _transform = transform
        End Sub

        Private _transform As Matrix
        Friend Function RelativeAngleOfSourceAdjacentPoint(ByVal arc As Core.PNMLArc) As Double
            Dim pts() As Point = New Point() {arc.SourceAdjacentPoint}
            _transform.TransformPoints(pts)
            Return Math.Atan2(pts(0).Y, pts(0).X) * 180 / Math.PI
        End Function
        ''' <summary>
        ''' Turns the angle by 180 so that directions near ±180 land near 0. For example, 170
        ''' becomes -10 and -170 becomes 10; 0 stays 0 because Sign(0) is 0.
        ''' </summary>
        Friend Function InvertedRelativeAngleOfSourceAdjacentPoint(ByVal arc As Core.PNMLArc) As Double
            Dim angle As Double = Me.RelativeAngleOfSourceAdjacentPoint(arc)
            Return angle - 180 * Math.Sign(angle)
        End Function
        Friend Function RelativeAngleOfTargetAdjacentPoint(ByVal arc As Core.PNMLArc) As Double
            Dim pts() As Point = New Point() {arc.TargetAdjacentPoint}
            _transform.TransformPoints(pts)
            Return Math.Atan2(pts(0).Y, pts(0).X) * 180 / Math.PI
        End Function
        Friend Function InvertedRelativeAngleOfTargetAdjacentPoint(ByVal arc As Core.PNMLArc) As Double
            Dim angle As Double = Me.RelativeAngleOfTargetAdjacentPoint(arc)
            Return angle - 180 * Math.Sign(angle)
        End Function
    End Class

    ''' <summary>
    ''' Pairs an arc with the measure used to order it along one side of a bar.
    ''' </summary>
    Private Class MeasuredArc
        Implements IComparable

        Private _arc As Core.PNMLArc
        Private _measure As PNMLArcMeasureDelegate

        Friend ReadOnly Property Arc() As PNML.PNMLArc
            Get
                Return Me._arc
            End Get
        End Property

        Friend Sub New(ByVal arcToMeasure As Core.PNMLArc, ByVal measure As PNMLArcMeasureDelegate)
            Me._arc = arcToMeasure
            Me._measure = measure
        End Sub

        ''' <summary>
        ''' Sorts in descending order of measure. The measure of this item is applied to both arcs,
        ''' and comparing against a non-MeasuredArc returns 0.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf obj Is MeasuredArc Then
                Return Math.Sign(Me._measure.Invoke(DirectCast(obj, MeasuredArc).Arc) - Me._measure.Invoke(Me.Arc))
            End If
            Return 0
        End Function
    End Class

    Private Delegate Function PNMLArcMeasureDelegate(ByVal arc As Core.PNMLArc) As Double

    ''' <summary>
    ''' Gives every visible arc of a bar an attachment point. Arcs near local +x go to the right
    ''' edge and arcs near ±180 go to the left edge, each group sorted and spread evenly. Arcs
    ''' pointing 60 to 120 degrees up or down attach at the middle of the top or bottom edge.
    ''' </summary>
    Private Sub rememberBarAttachmentPoints(ByVal process As Core.PNMLProcess, ByVal fromBarCenter As Matrix)
        Dim inverse As Matrix = fromBarCenter.Clone
        inverse.Invert()
        Dim transformer As Transformed = New Transformed(inverse)
        Dim sourceMeasure1 As PNMLArcMeasureDelegate = AddressOf transformer.RelativeAngleOfSourceAdjacentPoint
        Dim sourceMeasure3 As PNMLArcMeasureDelegate = AddressOf transformer.InvertedRelativeAngleOfSourceAdjacentPoint
        Dim targetMeasure1 As PNMLArcMeasureDelegate = AddressOf transformer.RelativeAngleOfTargetAdjacentPoint
        Dim targetMeasure3 As PNMLArcMeasureDelegate = AddressOf transformer.InvertedRelativeAngleOfTargetAdjacentPoint

        Dim half_width As Integer = Convert.ToInt32(Me.NodeSize(process).Width / 2)
        Dim half_height As Integer = Convert.ToInt32(Me.NodeSize(process).Height / 2)
        ' points at the middle of the bar's upper and lower edge
        Dim left() As Point = New Point() {New Point(0, -half_height), New Point(0, half_height)}
        ' These are the middles of the bar's upper and lower edges in world coordinates. In GDI,
        ' +y points down, so left(1) is the lower edge.
        fromBarCenter.TransformPoints(left)
        Dim leftUp As Point = left(0)
        Dim leftDown As Point = left(1)

        ' convert arcs into two categories: those attaching to the left side and those to the right.
        Dim left_list As ArrayList = New ArrayList
        Dim right_list As ArrayList = New ArrayList

        ' and classify arcs into left/right by measuring the angle between center-corner line and connected arc
        For Each arc As Core.PNMLArc In process.ConnectingArcsWithVirtual
            ' Invisible arcs are skipped and get no attachment point here.
            If Me.IsVisible(arc) Then
                If arc.sourceNode Is process Then
                    Dim angle As Double = sourceMeasure1.Invoke(arc)
                    ' The right band is inclusive at ±60, while the top and bottom bands exclude
                    ' both ends. An angle of exactly ±120 falls into the left list.
                    If angle >= -60 AndAlso angle <= 60 Then
                        right_list.Add(New MeasuredArc(arc, sourceMeasure1))
                    ElseIf angle > 60 AndAlso angle < 120 Then
                        SourceAttachmentPoint(arc) = leftDown
                    ElseIf angle < -60 AndAlso angle > -120 Then
                        SourceAttachmentPoint(arc) = leftUp
                    Else
                        ' Left arcs use the inverted measure, so their sort key runs continuously
                        ' across the ±180 seam.
                        left_list.Add(New MeasuredArc(arc, sourceMeasure3))
                    End If
                Else
                    Dim angle As Double = targetMeasure1.Invoke(arc)
                    If angle >= -60 AndAlso angle <= 60 Then
                        right_list.Add(New MeasuredArc(arc, targetMeasure1))
                    ElseIf angle > 60 AndAlso angle < 120 Then
                        TargetAttachmentPoint(arc) = leftDown
                    ElseIf angle < -60 AndAlso angle > -120 Then
                        TargetAttachmentPoint(arc) = leftUp
                    Else
                        left_list.Add(New MeasuredArc(arc, targetMeasure3))
                    End If
                End If
            End If
        Next
        Dim points As Point()
        Dim leftstep As Single
        Dim rightstep As Single
        If left_list.Count > 0 Then
            ' After the descending sort, slots fill from top to bottom at the centres of equal
            ' steps. With a half height of 5 and two arcs, the step is 5 and y is -5+2=-3, then
            ' -5+8=3, since 2.5 rounds to 2. An arc at -170 (key 10) sorts first, so it takes the
            ' upper slot.
            left_list.Sort()
            ' A VB bound of Count gives Count+1 elements. The last one is transformed but never
            ' assigned to an arc.
            points = New Point(left_list.Count) {}
            leftstep = half_height * 2 / left_list.Count
            For i As Integer = 0 To left_list.Count - 1
                points(i) = New Point(-half_width, -half_height + Convert.ToInt32(leftstep * (i + .5)))
            Next
            fromBarCenter.TransformPoints(points)
            Dim i2 As Integer = 0
            For Each ma As MeasuredArc In left_list
                If ma.Arc.sourceNode Is process Then
                    SourceAttachmentPoint(ma.Arc) = points(i2)
                Else
                    TargetAttachmentPoint(ma.Arc) = points(i2)
                End If
                i2 += 1
            Next
        End If
        If right_list.Count > 0 Then
            right_list.Sort()
            points = New Point(right_list.Count) {}
            rightstep = half_height * 2 / right_list.Count
            For i As Integer = 0 To right_list.Count - 1
                ' The right edge fills from bottom to top, so the arc with the largest angle
                ' (pointing most downward) takes the lowest slot.
                points(i) = New Point(half_width, half_height - Convert.ToInt32(rightstep * (i + .5)))
            Next
            fromBarCenter.TransformPoints(points)
            Dim i2 As Integer = 0
            For Each ma As MeasuredArc In right_list
                If ma.Arc.sourceNode Is process Then
                    SourceAttachmentPoint(ma.Arc) = points(i2)
                Else
                    TargetAttachmentPoint(ma.Arc) = points(i2)
                End If
                i2 += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs once before the first use of the class, setting the shared sizes and colour that
    ''' NodeSize and the drawing routines read.
    ''' </summary>
    Shared Sub New()
        barColor = Color.Black
        barSize = New Size(10, 10)
        endPlaceSize = New Size(20, 20)
        startPlaceSize = New Size(10, 10)

    End Sub
End Class
