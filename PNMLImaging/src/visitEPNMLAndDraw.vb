#Region " Imports declarations "
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Imports PNML.Collections
Imports System.Threading
Imports PNML

#End Region


Public MustInherit Class visitEPNMLAndDraw
    Inherits PNML.visitEPNML
#Region " Private data "
    ''' <summary>Color to display when a net element is selected</summary> 
    Private _selectionColor As Color = usualSelectionColor
    Protected Const inPageCornerRadius As Integer = 15

#End Region

#Region "Drawing properties"
    Public Shared Font As Font = New Font("arial", 9, FontStyle.Regular)
    Protected Shared fontBrush As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
    Friend Shared usualSelectionColor As Color = Color.Blue
    Friend Shared arcNotConnectedColor As Color = Color.Red

    'attachmentpoints cannot be stored in the objects themselfs, because 'objects that are only visible temporarily (example 'virtualfixedarc') 
    'thus also attachments are not persistent in this way. To deal with this attachments are stored in this _sourceAttachmentPoint-object

    Private _graphics As Graphics
    Private _sourceAttachmentPoint As PNML.IPNMLArc2Point = New PNML.PNMLArc2Point
    Private _targetAttachmentPoint As PNML.IPNMLArc2Point = New PNML.PNMLArc2Point
    Protected ReadOnly Property g() As Graphics
        Get
            Return _graphics
        End Get
    End Property

    '-----------------------------------------------------
    'Constructor of superclass (an abstract class)
    '-----------------------------------------------------
    Protected Sub New(ByVal g As Graphics)
        _graphics = g
    End Sub
    Protected Sub New(ByVal g As Graphics, ByVal selectionColor As Color)
        _graphics = g
        _selectionColor = selectionColor
    End Sub
#End Region

#Region "Drawing functions"
    ' --------------------------------------
    ' N O T   I M P L E M E N T E D   Y E T 
    ' --------------------------------------
    Public Overrides Sub visitFiringSequence(ByVal fseq As PNML.Collections.PNMLFiringSequence)
        'Token are not yet drawn
    End Sub

    Public Overrides Sub visitRole(ByVal role As PNML.PNMLRole)
        'Role are not yet drawn
    End Sub

    ' --------------------------------------
    ' How a comment is drawn
    ' --------------------------------------

    Public Overrides Sub visitComment(ByVal comment As PNML.PNMLComment)
        Dim p As Pen = penToUse(comment, IsSelected(comment))
        Dim fillBrush As Brush = fillToUse(comment)
        g.FillRectangle(fillBrush, comment.Bounds)
        g.DrawRectangle(p, comment.Bounds)

        Dim rect As New Drawing.RectangleByC(comment.Bounds)
        Static format As New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        Dim dim1 As SizeF = g.MeasureString(comment.description, Font, Integer.MaxValue, format)
        rect.Radius = Size.Ceiling(New SizeF(dim1.Width / 2, dim1.Height / 2))
        DrawName(comment.description, New RectangleF(rect.Left, rect.Top, rect.Dimension.Width, rect.Dimension.Height), Font)
    End Sub

    ' --------------------------------------
    ' How an inpage is drawn
    ' --------------------------------------
    Public Overrides Sub visitInPage(ByVal inPage As PNML.PNMLInPage)
        Dim rect As Rectangle = inPage.Bounds()

        DrawFilledRoundRect(fillToUse(inPage), rect, inPageCornerRadius)
        DrawRoundRect(penToUse(inPage, IsSelected(inPage)), rect, inPageCornerRadius)
        DrawNodeName(inPage)
    End Sub

    ' --------------------------------------
    ' How an arc is drawn
    ' --------------------------------------

    Private ReadOnly Property cappedPen(ByVal arc As PNML.PNMLArc) As Pen
        Get
            Dim arcPen As Pen = CType(penToUse(arc, IsSelected(arc)).Clone(), Pen)
            If IsVisible(arc.sourceNode) Then
                Select Case arc.FullType
                    Case "inhibitor"
                        arcPen.StartCap = LineCap.Custom
                        arcPen.CustomStartCap = ScalableLineCap.epnmlInhibitor.Scaled(capScale)
                    Case "biflow"
                        If nrConsumedShown(arc) > 0 Then
                            arcPen.StartCap = LineCap.Custom
                            arcPen.CustomStartCap = ScalableLineCap.epnmlArrow.Scaled(capScale)
                        End If
                End Select
            End If
            If IsVisible(arc.targetNode) Then
                Select Case arc.FullType
                    Case "reset"
                        arcPen.EndCap = LineCap.Custom
                        arcPen.CustomEndCap = ScalableLineCap.epnmlResetter.Scaled(capScale)
                    Case "inflow", "outflow"
                        arcPen.EndCap = LineCap.Custom
                        arcPen.CustomEndCap = ScalableLineCap.epnmlArrow.Scaled(capScale)
                    Case "biflow"
                        If nrProducedShown(arc) > 0 Then
                            arcPen.EndCap = LineCap.Custom
                            arcPen.CustomEndCap = ScalableLineCap.epnmlArrow.Scaled(capScale)
                        End If
                End Select
            End If
            Return arcPen
        End Get
    End Property

    Public Overrides Sub visitArc(ByVal arc As PNML.PNMLArc)
        If Not IsVisible(arc) Then Exit Sub
        If IsSelected(arc) Then
            Dim pointSize As Size = PNML.PNMLArc.SupportPointSize
            Dim halfsize As New Size(System.Convert.ToInt32(pointSize.Width / 2), System.Convert.ToInt32(pointSize.Height / 2))
            For Each pt As Point In arc.SupportPoints
                g.FillEllipse(New SolidBrush(_selectionColor), pt.X - halfsize.Width, pt.Y - halfsize.Height, pointSize.Width, pointSize.Height)
            Next
        End If
        Dim arcPen As Pen = cappedPen(arc)
        If Features.DrawArcsAsSplines.Value Then
            Dim curvePoints As Point() = pointsToConnectWithNodeCenters(arc)
            g.DrawCurve(arcPen, curvePoints, 1, curvePoints.Length - 3, 1)
        Else
            Dim connectPoints As Point() = pointsToConnect(arc)
            g.DrawLines(arcPen, connectPoints)
        End If
    End Sub


    ''' <summary>This is the point where the arc ends at the source node.
    ''' </summary>
    Protected Property SourceAttachmentPoint(ByVal arc As PNML.PNMLArc) As Point
        Get
            Dim node As PNML.PNMLNode = arc.sourceNode
            If node Is Nothing Then
                Return Point.Empty
            End If
            If Not IsVisible(node) Then
                Return node.Center
            End If
            If (_sourceAttachmentPoint(arc).IsEmpty) Then
                Return node.Center
            End If
            Return _sourceAttachmentPoint(arc)
        End Get
        Set(ByVal value As Point)
            _sourceAttachmentPoint(arc) = value
        End Set
    End Property


    Private Shared Function gpRectangle(ByVal node As PNML.PNMLNode) As Rectangle
        Dim gp As New GraphicsPath
        Dim m As New Drawing2D.Matrix
        If TypeOf node Is PNML.PNMLTransition AndAlso CType(node, PNML.PNMLTransition).firingSemantics = PNML.PNMLTransition.e_firingSemantics.xorSem Then
            m.RotateAt(45, New PointF(System.Convert.ToInt32(node.Left + node.Width / 2), node.Top), MatrixOrder.Append)
            gp.AddRectangle(New Rectangle(System.Convert.ToInt32(node.Left + node.Width / 2), node.Top, System.Convert.ToInt32(node.Width / Math.Sqrt(2)), System.Convert.ToInt32(node.Height / Math.Sqrt(2))))
        Else
            gp.AddRectangle(New Rectangle(node.Left, node.Top, node.Width, node.Height))
        End If
        gp.Transform(m)
        Return Rectangle.Round(gp.GetBounds)
    End Function

    Private Shared Function nodeIsContainedBy(ByVal node As PNML.PNMLNode, ByVal rect As Rectangle) As Boolean
        Return rect.Contains(gpRectangle(node))
        'a node is contained within a rectangle if the rectangle contains it
    End Function

    Private Shared Function nodeOverlaps(ByVal node As PNML.PNMLNode, ByVal rect As Rectangle) As Boolean
        'a node overlaps a rectangle if the node contains a corner of the rectangle 
        'or a side of the rectangle contains a corner of the node
        If node.IsHollow Then
            'when a node is hollow, then all corners of the rectangle must overlap a line of the node
            If gpRectangle(node).IntersectsWith(rect) Then
                Dim r As rectangle = gpRectangle(node)
                If Not r.Contains(rect) Then Return True
            End If
            Return False
        Else
            'not hollow
            Dim r As rectangle = gpRectangle(node)
            Return r.IntersectsWith(rect)
        End If
    End Function

    Protected Shared Function HitSupportPoint(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer
        'returns -1, or the index of the support point that contains the point
        Dim w As Integer = PNML.PNMLArc.SupportPointSize.Width + 5
        Dim size As New Size(w, PNML.PNMLArc.SupportPointSize.Height + 5)
        Dim bias As New Size(System.Convert.ToInt32(size.Width / 2), System.Convert.ToInt32(size.Height / 2))
        Dim hit As Integer
        For hit = 1 To arc.SupportPoints.Count
            Dim gp As New GraphicsPath
            Dim point As Point = arc.SupportPoints.Item(hit)
            gp.AddEllipse(New Rectangle(point.X - bias.Width, point.Y - bias.Height, size.Width, size.Height))
            If gp.IsVisible(pt) Then Return hit
        Next hit
        Return -1
    End Function

#End Region


#Region " Some derived public methods to be used by clients"
    'Derived from visitEPNML
    Public Function VisibleElement(ByVal es As PNML.PNMLEditState, ByVal pt As Point) As PNML.PNMLNetElement
        'Returns a visible net element or nothing
        For Each elem As PNML.PNMLNetElement In es.Selection
            If IsVisible(elem) AndAlso HitTest(elem, pt) Then Return elem ' We do not need to check all selected elements
        Next
        For Each elem As PNML.PNMLNetElement In VisibleElements(es.Net, pt)
            Return elem
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The visible elements of net that pt hits, nodes before arcs.
    ''' </summary>
    Public Function VisibleElements(ByVal net As PNML.PNMLNet, ByVal pt As Point) As PNML.Collections.PNMLNetElements
        Dim result As New PNML.Collections.PNMLNetElements
        For Each elem As PNML.PNMLNetElement In net.NodesThenArcsWithVirtual
            If IsVisible(elem) AndAlso HitTest(elem, pt) Then result.Add(elem)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Hittest the segments of the arc.
    ''' </summary>
    ''' <param name="arc"></param>
    ''' <param name="pt"></param>
    ''' <returns>-1 if arc not visible or not hit.
    ''' 0 if arc has less than 2 segments
    ''' i if the piont is near arc segment i.
    ''' </returns>
    ''' <remarks></remarks> 
    Public Function VisibleSegment(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer
        If IsVisible(arc) Then Return HitSegment(arc, pt)
        Return -1
    End Function
    Public Function VisibleSupportPoint(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer
        'returns -1, or the index of the support point that contains the point
        If IsVisible(arc) Then Return HitSupportPoint(arc, pt)
        Return -1
    End Function
#End Region

#Region "Drawing and geometry primitives"

#Region "Hittests"
    Protected Function HitTest(ByVal elem As PNML.PNMLNetElement, ByVal pt As Point) As Boolean
        If TypeOf elem Is PNML.PNMLNode Then Return NodeHitTest(elem, pt)
        If TypeOf elem Is PNML.PNMLArc Then Return ArcHitTest(CType(elem, PNML.PNMLArc), pt)
    End Function

    Protected Overridable Function NodeHitTest(ByVal node As PNML.PNMLNode, ByVal pt As Point) As Boolean
        Dim gp As New GraphicsPath
        Dim m As New Drawing2D.Matrix
        If TypeOf node Is PNML.PNMLTransition AndAlso CType(node, PNML.PNMLTransition).firingSemantics = PNML.PNMLTransition.e_firingSemantics.xorSem Then
            m.RotateAt(45, New PointF(System.Convert.ToInt32(node.Left + node.Width / 2), node.Top), MatrixOrder.Append)
            gp.AddRectangle(New Rectangle(System.Convert.ToInt32(node.Left + node.Width / 2), node.Top, System.Convert.ToInt32(node.Width / Math.Sqrt(2)), System.Convert.ToInt32(node.Height / Math.Sqrt(2))))
        Else
            gp.AddRectangle(New Rectangle(node.Left, node.Top, node.Width, node.Height))
        End If
        gp.Transform(m)
        If node.IsHollow Then
            Dim p As Pen = penToUse(node, False)
            If p.Width < 10 Then
                p = CType(p.Clone(), Pen)
                p.Width = 10
            End If
            Return gp.IsOutlineVisible(pt, p)
        Else
            Return gp.IsVisible(pt)
        End If
    End Function

    ''' <summary>Determines if the point is somewhere near the arc.
    ''' </summary>
    Protected Function ArcHitTest(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Boolean
        Return HitSegment(arc, pt) > -1
    End Function
#End Region
#Region "Arc overlapped or contained"
    Private Function arcIsContainedBy(ByVal arc As PNML.PNMLArc, ByVal rect As Rectangle) As Boolean
        'an arc is contained within a rectangle if it is contained by the rectangle
        For Each pt As Point In arc.SupportPoints
            If Not rect.Contains(pt) Then Return False
        Next
        Dim sourcePoint As Point = AttachmentPoint(arc.sourceNode, AttachmentOrientation(arc.sourceNode, arc.SourceAdjacentPoint))
        If Not rect.Contains(sourcePoint) Then Return False
        Dim targetPoint As Point = AttachmentPoint(arc.targetNode, AttachmentOrientation(arc.targetNode, arc.TargetAdjacentPoint))
        If Not rect.Contains(targetPoint) Then Return False
        Return True
    End Function

    Private Function arcOverlaps(ByVal arc As PNML.PNMLArc, ByVal rect As Rectangle) As Boolean
        Dim connectPoints As Point() = pointsToConnect(arc)
        If connectPoints(0).Equals(connectPoints(connectPoints.Length - 1)) Then connectPoints(0).X += 1
        Dim gp As New GraphicsPath

        If Features.DrawArcsAsSplines.Value Then
            Dim curvePoints As Point() = pointsToConnectWithNodeCenters(arc)
            gp.AddCurve(curvePoints, 1, curvePoints.Length - 3, 1)
        Else
            gp.AddLines(connectPoints)
        End If
        Dim p As Pen = penToUse(arc, True)
        If p.Width < 10 Then
            p.Width = 10
        End If
        gp.Widen(p)
        Dim reg As New Region(gp)
        Return reg.IsVisible(rect)
    End Function

#End Region

    Private Shared ReadOnly Property scale(ByVal m As Drawing2D.Matrix) As Single
        Get
            Return (m.Elements(0) / 2) + (m.Elements(3) / 2)
        End Get
    End Property

    Private ReadOnly Property capScale() As Single
        Get
            Return Convert.ToSingle(1 / Math.Sqrt(scale(g.Transform)))
        End Get
    End Property


    ''' <summary>
    ''' Hittest the segments of the arc.
    ''' </summary>
    ''' <param name="arc"></param>
    ''' <param name="pt"></param>
    ''' <returns>-1 if not hit.
    ''' 0 if arc has less than 2 segments
    ''' i if the point is near arc segment i.
    ''' </returns>
    ''' <remarks></remarks> 
    Protected Function HitSegment(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer
        Dim connectPoints As Point() = pointsToConnect(arc)
        Dim gp As New GraphicsPath
        If Features.DrawArcsAsSplines.Value Then
            Dim curvePoints As Point() = pointsToConnectWithNodeCenters(arc)
            gp.AddCurve(curvePoints, 1, curvePoints.Length - 3, 1)
        Else
            gp.AddLines(connectPoints)
        End If
        Dim p As Pen = penToUse(arc, True)
        If p.Width < 10 Then
            p.Width = 10
        End If
        If Not gp.IsOutlineVisible(pt, p, g) Then
            Return -1
        End If
        'at this moment the pt is visible somewhere with respect to the outline of the arc
        If connectPoints.Length < 3 Then Return 0
        Dim minDistance As Double = Double.PositiveInfinity
        Dim s As Integer = -1
        For segmentIndex As Integer = 0 To connectPoints.Length - 2
            Dim d As Double = Distance(pt, Between(connectPoints(segmentIndex), connectPoints(segmentIndex + 1)))
            If d < minDistance Then
                s = segmentIndex
                minDistance = d
            End If
        Next
        Return s
    End Function

    Protected Function Overlaps(ByVal elem As PNMLNetElement, ByVal rect As Rectangle) As Boolean
        'two netelements "overlap" if they have lines that 'cross' or a corner is contained in the other net element
        If TypeOf elem Is PNML.PNMLNode Then Return nodeOverlaps(elem, rect)
        If TypeOf elem Is PNML.PNMLArc Then Return arcOverlaps(elem, rect)
    End Function


    Protected Function IsContainedBy(ByVal elem As PNMLNetElement, ByVal rect As Rectangle) As Boolean
        If TypeOf elem Is PNML.PNMLNode Then Return nodeIsContainedBy(elem, rect)
        If TypeOf elem Is PNML.PNMLArc Then Return arcIsContainedBy(elem, rect)
    End Function

    Protected Sub DrawFilledCircle(ByVal Left As Integer, ByVal Top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal brush As Brush)
        g.FillEllipse(brush, New Rectangle(Left, Top, width, height))
    End Sub

    Protected Sub DrawFilledRectangle(ByVal Left As Integer, ByVal Top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal brush As Brush)
        g.FillRectangle(brush, New Rectangle(Left, Top, width, height))
    End Sub

    Protected Sub DrawFilledRectangle45Degrees(ByVal Left As Integer, ByVal Top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal borderBrush As Brush)
        Dim nr_degrees As Integer = 45
        Dim gc As System.Drawing.Drawing2D.GraphicsContainer = g.BeginContainer()

        g.TranslateTransform(Left, Top)
        g.RotateTransform(nr_degrees)

        g.FillRectangle(borderBrush, New Rectangle(0, 0, width, height))
        g.EndContainer(gc)
    End Sub

    Protected Sub DrawRectangle45Degrees(ByVal Left As Integer, ByVal Top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal pen As Pen)
        Dim nr_degrees As Integer = 45
        Dim gc As System.Drawing.Drawing2D.GraphicsContainer = g.BeginContainer()

        g.TranslateTransform(Left, Top)
        g.RotateTransform(nr_degrees)

        g.DrawRectangle(pen, New Rectangle(0, 0, width, height))
        g.EndContainer(gc)
    End Sub

    Protected Sub DrawString(ByVal font As Font, ByVal beginX As Integer, ByVal beginY As Integer, ByVal text As String, ByVal brush As Brush, ByVal strAlignment As StringFormat)
        g.DrawString(text, font, brush, beginX, beginY, strAlignment)
    End Sub

    Protected Sub DrawStringWithRectangle(ByVal font As Font, ByVal rect As RectangleF, ByVal text As String, ByVal brush As Brush, ByVal format As StringFormat)
        g.DrawString(text, font, brush, rect, format)
    End Sub
    Protected Sub DrawName(ByVal name As String, ByVal rect As RectangleF, ByVal font As Font)
        Dim strAlignment As New StringFormat()
        strAlignment.Trimming = StringTrimming.Word
        strAlignment.Alignment = StringAlignment.Center


        DrawStringWithRectangle(font, rect, name, fontBrush, strAlignment)
    End Sub

    Protected Sub DrawName(ByVal elem As PNML.PNMLNetElement)
        If Not IsVisible(elem) Then Exit Sub
        If TypeOf elem Is PNML.PNMLArc Then
            DrawArcName(elem)
        ElseIf TypeOf elem Is PNML.PNMLNode Then
            DrawNodeName(elem)
        End If
    End Sub

    Private Sub DrawArcName(ByVal arc As PNML.PNMLArc)
        Dim angle As Double
        Dim name As String = Features.NameToDisplay(arc)


        Dim nrTokensProduced As Integer = arc.NrTokensProduced
        Dim nrTokensConsumed As Integer = arc.NrTokensConsumed
        If Not Features.DrawBiflows.Value Then
            Dim minToken As Integer = Math.Min(nrTokensProduced, nrTokensConsumed)
            nrTokensProduced -= minToken
            nrTokensConsumed -= minToken
        End If
        Try
            If nrTokensProduced > 1 Then
                If nrTokensConsumed > 0 Then
                    name = name & Environment.NewLine & "(" & nrTokensProduced & "," & nrTokensConsumed & ")"
                Else
                    name = name & Environment.NewLine & "(" & nrTokensProduced & ")"
                End If
            ElseIf nrTokensConsumed > 1 Then
                If nrTokensProduced > 0 Then
                    name = name & Environment.NewLine & "(" & nrTokensProduced & "," & nrTokensConsumed & ")"
                Else
                    name = name & Environment.NewLine & "(" & nrTokensConsumed & ")"
                End If
            End If
            name = name.Trim((Environment.NewLine).ToCharArray)

        Catch ex As Exception

        End Try

        If PNML.PNMLTransPlaceArc.IsStoreType(arc.FullType) Then
            If name <> "" Then name += Environment.NewLine
            If arc.FullType <> "" Then
                name += "(" + arc.FullType + ")"
            End If

        End If
        If name = "" Then Exit Sub
        Static format As New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        Dim dim1 As SizeF = g.MeasureString(name, Font, Integer.MaxValue, format)
        Dim connectPoints As Point() = pointsToConnect(arc)

        Dim middleIndex As Integer = System.Convert.ToInt32(Math.Floor(connectPoints.Length / 2))

        Dim middlePoint As Point
        If connectPoints.Length = (2 * middleIndex) Then
            middlePoint = Between(connectPoints(middleIndex - 1), connectPoints(middleIndex))
            angle = Math.Atan2(connectPoints(middleIndex).Y - connectPoints(middleIndex - 1).Y, connectPoints(middleIndex).X - connectPoints(middleIndex - 1).X)
        Else
            middlePoint = connectPoints(middleIndex)
            Dim angle1 As Double = Math.Atan2(connectPoints(middleIndex).Y - connectPoints(middleIndex - 1).Y, connectPoints(middleIndex).X - connectPoints(middleIndex - 1).X)
            Dim angle2 As Double = Math.Atan2(connectPoints(middleIndex + 1).Y - connectPoints(middleIndex).Y, connectPoints(middleIndex + 1).X - connectPoints(middleIndex).X)
            angle = angle2 / 2 + angle1 / 2
            If Math.Abs(angle2 - angle1) > Math.PI Then
                If angle > 0 Then
                    angle -= Math.PI
                Else
                    angle += Math.PI
                End If
            End If
            Dim x As Double = (angle2 - angle1) / Math.PI
            'bepaal het veelvoud a * (-Pi) te zijn
            Dim y As Double = Math.Floor(x)
            Dim plus As Boolean
            If y = -2 OrElse y = 0 Then 'x < 0.
                plus = False
            Else
                plus = Not x = 1
            End If
            If plus Then
                If angle > 0 Then
                    angle -= Math.PI
                Else
                    angle += Math.PI
                End If
            End If

        End If

        'The text must be drawn such that the bottom-left-corner of the rectangle is on the right side (northern half-plane)

        Dim draaihoek As Double = Math.PI - angle + Math.PI / 2 'This angle if the angle with the vertical axis (y) of the rectangle that contains the node name 
        'here additional 90 degree anticlockwise correction factor is added Pi/2
        Dim drawPoint As New PointF(middlePoint.X - CSng(Cos(draaihoek) * dim1.Width / 2), middlePoint.Y + CSng(Sin(draaihoek) * dim1.Height / 2))

        Dim rect As RectangleF = New RectangleF(New PointF(drawPoint.X - dim1.Width / 2, drawPoint.Y - dim1.Height / 2), dim1)
        DrawName(name, rect, Font)
    End Sub

    Protected Overridable Sub DrawNodeName(ByVal node As PNML.PNMLNode)
        Dim w As RectangleF
        If Not IsVisible(node) Then Exit Sub
        Dim name As String = Features.NameToDisplay(node)
        If TypeOf node Is PNML.PNMLReferencePlace Then name = Features.NameToDisplay(CType(node, PNML.PNMLReferencePlace).MyPlace)
        If name = "" Then Exit Sub
        Static format As New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        Dim dim1 As SizeF = g.MeasureString(name, Font, 3 * node.Width, format)
        Dim abovePoint As New PointF(node.cX - CSng(dim1.Width / 2), node.Top - dim1.Height - 3)
        Dim underPoint As New PointF(node.cX - CSng(dim1.Width / 2), node.Bottom + 3)
        Dim leftPoint As New PointF(node.Left - dim1.Width - 3, node.cY - dim1.Height / 2)
        Dim rightPoint As New PointF(node.Right + 3, node.cY - dim1.Height / 2)
        Dim arcs As IPNMLArcsRO = node.ConnectingArcsWithVirtual
        Dim fewestOverlaps As Integer = Integer.MaxValue
        For Each drawPoint As PointF In New PointF() {underPoint, abovePoint, leftPoint, rightPoint}
            Dim overlapCount As Integer = 0
            Dim rect As New Rectangle(New Point(System.Convert.ToInt32(drawPoint.X), System.Convert.ToInt32(drawPoint.Y)), dim1.ToSize)
            Dim arcenum As IPNMLArcEnumerator = arcs.GetEnumerator
            While arcenum.MoveNext
                Dim arc As PNML.PNMLArc = arcenum.Current
                If IsVisible(arc) AndAlso Overlaps(arc, rect) Then overlapCount += 1
            End While
            If overlapCount < fewestOverlaps Then
                fewestOverlaps = overlapCount
                w = New RectangleF(drawPoint, dim1)
            End If
        Next
        DrawName(name, w, Font)

    End Sub

    Private Shared Function roundedRect(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
        Dim x As Integer = rect.X
        Dim y As Integer = rect.Y
        Dim width As Integer = rect.Width
        Dim height As Integer = rect.Height
        If width < 0 Then width = 0
        If height < 0 Then height = 0
        radius = Math.Min(radius, System.Convert.ToInt32(Math.Floor(width / 2)))
        radius = Math.Min(radius, System.Convert.ToInt32(Math.Floor(height / 2)))
        Dim gp As New GraphicsPath
        gp.AddLine(x + radius, y, x + width - radius, y)
        gp.AddArc(x + width - radius, y, radius, radius, 270, 90)
        gp.AddLine(x + width, y + radius, x + width, y + height - radius)
        gp.AddArc(x + width - radius, y + height - radius, radius, radius, 0, 90)
        gp.AddLine(x + width - radius, y + height, x + radius, y + height)
        gp.AddArc(x, y + height - radius, radius, radius, 90, 90)
        gp.AddLine(x, y + height - radius, x, y + radius)
        gp.AddArc(x, y, radius, radius, 180, 90)
        gp.CloseFigure()
        Return gp
    End Function

    Protected Sub DrawFilledRoundRect(ByVal brush As Brush, ByVal rect As Rectangle, ByVal radius As Integer)
        Dim gp As GraphicsPath = roundedRect(rect, radius)
        Dim reg As New Region(rect)
        reg.Intersect(roundedRect(rect, radius))
        g.FillRegion(brush, reg)
        reg.Dispose()
        gp.Dispose()
    End Sub

    Protected Sub DrawRoundRect(ByVal p As Pen, ByVal rect As Rectangle, ByVal radius As Integer)
        Dim gp As GraphicsPath = roundedRect(rect, radius)
        g.DrawPath(p, gp)
        gp.Dispose()
    End Sub


    ' ------------------------------------------------------------------------------------------------------------------------------------------


    ' --------------------------------------
    ' All stuff needed to draw an arc
    ' --------------------------------------
    REM------------------------------------------------------------
    REM| Arc attachments
    REM------------------------------------------------------------


#End Region

#Region "Arc Geometry"

#Region "attachmentPoints"

    ''' <summary>This is the point where the arc ends at the target node.
    ''' </summary>
    Protected Property TargetAttachmentPoint(ByVal arc As PNML.PNMLArc) As Point
        Get


            Dim node As PNML.PNMLNode = arc.targetNode
            If node Is Nothing Then
                Return Point.Empty
            End If
            If Not IsVisible(node) Then
                Return node.Center
            End If
            If (_targetAttachmentPoint(arc).IsEmpty) Then
                Return node.Center
            End If
            Return _targetAttachmentPoint(arc)
        End Get
        Set(ByVal value As Point)
            _targetAttachmentPoint(arc) = value
        End Set
    End Property
#End Region

#Region "Arc corners (points)"

    Private ReadOnly Property pointsToConnect(ByVal arc As PNML.PNMLArc) As Point()
        Get
            Dim p(arc.SupportPoints.Count + 1) As Point   'reserve place for first and last point
            p(0) = SourceAttachmentPoint(arc)
            For index As Integer = 1 To p.Length - 2
                p(index) = arc.SupportPoints(index)
            Next
            p(p.Length - 1) = TargetAttachmentPoint(arc)
            'draw horizontal or vertical lines if the difference between start and end is smaller than three pixels 
            For i As Integer = 1 To p.Length - 1
                Dim current As Point = p(i)
                Dim prev As Point = p(i - 1)
                Dim differenceVector As New Point(current.X - prev.X, current.Y - prev.Y)
                Dim difference As Integer = (Math.Abs(differenceVector.X) - Math.Abs(differenceVector.Y)) 'The greater the difference the larger the number, if other is larger than one the result is negative
                Select Case difference
                    Case 2, 1
                        current.X -= Math.Sign(differenceVector.X) * Math.Sign(differenceVector.Y) * (difference)
                    Case -1
                        current.Y -= Math.Sign(differenceVector.X) * Math.Sign(differenceVector.Y) * (difference)
                End Select
                If Math.Abs(current.X - prev.X) <= 2 Then current.X = prev.X
                If Math.Abs(current.Y - prev.Y) <= 2 Then current.Y = prev.Y
                p(i) = current
            Next
            Return p
        End Get
    End Property

    ''' <summary>In order to draw arcs as spline it is necessary that a point to which the arc is connected can also be a point of the arc
    ''' and hence is in SupportPoints before drawing starts, which can be used for spline drawing.
    ''' </summary>
    ''' <param name="arc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property pointsToConnectWithNodeCenters(ByVal arc As PNML.PNMLArc) As Point()
        Get
            Dim connectPoints As Point() = pointsToConnect(arc)
            Dim pointsTCWNC(connectPoints.Length + 1) As Point
            pointsTCWNC(0) = arc.sourceNode.Center
            For index As Integer = 0 To connectPoints.Length - 1
                pointsTCWNC(index + 1) = connectPoints(index)
            Next
            pointsTCWNC(pointsTCWNC.Length - 1) = arc.targetNode.Center
            Return pointsTCWNC
        End Get
    End Property

#End Region

#End Region


#Region "Properties to be set by the visitor"
    ''' <summary>Returns the visibility of the arc. Also depends whether 
    '''    - The sourceNode is visible</summary>
    ''' <param name="elem">A netelement</param>
    ''' <remarks></remarks> 
    Protected Overridable Function IsVisible(ByVal elem As PNML.PNMLNetElement) As Boolean
        If TypeOf elem Is PNML.PNMLArc Then
            Return _isVisible(CType(elem, PNML.PNMLArc))
        ElseIf TypeOf elem Is PNML.PNMLNode Then
            Return _isVisible(CType(elem, PNML.PNMLNode))
        End If
    End Function

    'there are two visibility rules (source & sink node)
    Private Shared ReadOnly Property _isVisible(ByVal elem As PNML.PNMLArc) As Boolean
        Get
            Dim arctype As String = elem.FullType
            Select Case arctype
                Case "reset" 'do not draw resetters when rule set
                    If Not Features.DrawResetterArcs.Value Then Return False
                Case "inhibitor" 'do nog draw inhibitors when rule set
                    If Not Features.DrawInhibitorArcs.Value Then Return False
                Case "biflow"
                    'if not biflows are drawn the socalled "primordial" biflows are split into an inflow- and an outflow-arcs
                    'do not draw partial or complete biflows when no arcind is visible
                    If nrProducedShown(elem) = 0 AndAlso nrConsumedShown(elem) = 0 Then Return False
                Case Else : 'All other arcs (e.g. inflow, outflow) are drawn, if no rule is set
                    'if a complete inflow appears, then it is visible from the start
                    'if a complete outflow appears, then it is visible from the start
                    'if a biflow appears it is also split into an inflow and outflow-component (not the other way round) 
            End Select

            'no flowrule set prevents biflows (or its components) from being drawn
            'when biflows are drawn, then neither input nor output rule prevents the biflow from being drawn
            'There are two rules
            If Not _isVisible(elem.SourceNode) Then Return False
            If Not _isVisible(elem.TargetNode) Then Return False
            Return True
        End Get
    End Property

    Private Shared ReadOnly Property _isVisible(ByVal elem As PNML.PNMLProcess) As Boolean
        Get
            If DefaultConfiguration.Features.NetsAppearTimeless.Value Then Return True
            'A process with input or output becomes is visible only if the rule is set
            If Not elem.InputArcsWithVirtual.IsSingleton Then Return True
            If Not elem.OutputArcsWithVirtual.IsSingleton Then Return True
            'If net elements only appear when valuated then net-elements with only arcs 
            'to or from neighbours only have a chance to appear, when like the neighbours they have a value
            'and according to default rules each elem with value becomes visible
            Return Features.DrawOneToOneTransitions.Value

        End Get
    End Property

    Private Shared ReadOnly Property _isVisible(ByVal elem As PNML.PNMLPlace) As Boolean
        Get
            'A storenodecan always appear 
            If elem Is Nothing Then Return False
            If elem.IsStore Then Return Features.DrawStores.Value

            'channels: If a place or referenceplace has no inputs or no outputs it is the last 
            '  or first place of the channel. In this way the first and last place of 
            '  the channel are visible
            Dim preset As IPNMLTransitionsRO = elem.Preset
            If preset.IsEmpty Then Return Features.DrawBeginAndEndChannels.Value
            Dim postset As IPNMLTransitionsRO = elem.Postset
            If postset.IsEmpty Then Return Features.DrawBeginAndEndChannels.Value
            If preset.IsSingleton AndAlso postset.IsSingleton Then
                'a channelnode is only visible if it does not have a capacityconstraint
                If elem.CapacityFor IsNot Nothing Then Return Features.DrawCapacityChannels.Value
                Return PNMLImaging.Features.DrawOneToOneChannels.Value
            End If
            Return PNMLImaging.Features.DrawJoinAndSplitChannels.Value
        End Get
    End Property

    Private Shared ReadOnly Property _isVisible(ByVal elem As PNML.PNMLRefOrPlace) As Boolean
        Get
            Return _isVisible(elem.MyPlace)
        End Get
    End Property

    Private Shared ReadOnly Property _isVisible(ByVal elem As PNML.PNMLNode) As Boolean
        Get
            'A ReferencePlace can appear on the page 

            If TypeOf elem Is PNML.PNMLRefOrPlace Then Return _isVisible(CType(elem, PNML.PNMLRefOrPlace))

            'Places are only visible when valuated, so valuated places have a symmetry property
            'valuated transitions only appear when they are enabled because of symmetry reasons they also
            'only appear when valuated

            If TypeOf elem Is PNML.PNMLProcess Then Return _isVisible(CType(elem, PNML.PNMLProcess))
            Return True
        End Get
    End Property

    Private Shared ReadOnly Property nrConsumedShown(ByVal arc As PNML.PNMLArc) As Integer
        Get
            Dim a As Integer = arc.NrTokensConsumed
            If TypeOf arc Is PNML.PNMLTransPlaceArc AndAlso (Not Features.DrawBiflows.Value) AndAlso PNML.PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType) Then
                'if biflows are not drawn, then a primordial biflow is split into an inflow and outflow arc
                'and the shown Nr_tokens consumed is the difference of the two 
                a -= Math.Min(arc.NrTokensConsumed, arc.NrTokensProduced)
            End If
            Return a
        End Get
    End Property

    Private Shared ReadOnly Property nrProducedShown(ByVal arc As PNML.PNMLArc) As Integer
        Get
            Dim a As Integer = arc.NrTokensProduced
            If TypeOf arc Is PNML.PNMLTransPlaceArc AndAlso (Not Features.DrawBiflows.Value) AndAlso PNML.PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType) Then
                'if biflows are not drawn, then a primordial biflow is split into an inflow and outflow arc
                'and the shown Nr_tokens produced is the difference of the two 
                a -= Math.Min(arc.NrTokensConsumed, arc.NrTokensProduced)
            End If
            Return a
        End Get
    End Property
    ''' <summary>Returns a pen that is different for selected arcs, plain black for normal arcs and arcs
    '''  from a page to a pin that is not connected elsewhere are shown in red.</summary>
    ''' <param name="arc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks> 
    Default Friend Overloads ReadOnly Property penToUse(ByVal arc As PNML.PNMLArc, ByVal isSelected As Boolean) As Pen
        Get
            If isSelected Then Return New Pen(_selectionColor)
            If TypeOf arc Is PNML.PNMLPagePlaceArc AndAlso CType(arc, PNML.PNMLPagePlaceArc).Pin.ConnectingArcsInclRefs.IsEmpty Then Return New Pen(arcNotConnectedColor)
            Return New Pen(Color.Black)
        End Get
    End Property

    ' --------------------------------------
    ' All stuff needed to draw a node (without attachments)
    ' --------------------------------------
    REM------------------------------------------------------------
    REM| Node shapes
    REM------------------------------------------------------------


    Default Friend Overloads ReadOnly Property penToUse(ByVal elem As PNML.PNMLNode, ByVal isSelected As Boolean) As Pen
        Get
            If isSelected Then Return New Pen(_selectionColor, 3)
            If TypeOf elem Is PNML.PNMLComment Then Return Pens.Transparent
            If TypeOf elem Is PNML.PNMLInPage Then Return New Pen(Color.DarkSlateGray, 3)
            Return New Pen(Color.Black)
        End Get

    End Property
    Protected Shared ReadOnly Property fillToUse(ByVal elem As PNML.PNMLRefOrPlace) As Brush
        Get
            ' TimedPlace and Yellow are used for the Color differenency between mixedcase and casesensitive

            If elem.MyPlace.IsCaseSensitive Then Return New SolidBrush(Color.Yellow)
            If elem.MyPlace.IsStore Then Return New SolidBrush(Color.FromArgb(237, 232, 203))
            If TypeOf elem Is PNML.PNMLReferencePlace Then Return New SolidBrush(Color.FromArgb(204, 191, 142))
            Return New SolidBrush(Color.White)
        End Get
    End Property

    Protected Shared ReadOnly Property fillToUse(ByVal elem As PNML.PNMLTransition) As Brush
        Get

            ' TimedPlace and Orange are used for the Color differenency between or and and-transitions
            'if or-transitions and mixedcase then cross hatch brush else orange 

            If elem.IsXOr AndAlso elem.IsMixedCase Then Return New HatchBrush(HatchStyle.DiagonalCross, Color.FromArgb(246, 125, 0), Color.Yellow)
            If elem.IsEmitter OrElse elem.IsCollector Then Return Brushes.Yellow
            If elem.firingSemantics = PNML.PNMLTransition.e_firingSemantics.xorSem Then Return New SolidBrush(Color.FromArgb(246, 125, 0))
            Return New SolidBrush(Color.FromArgb(153, 204, 0))
        End Get
    End Property

    Protected Shared ReadOnly Property fillToUse(ByVal elem As PNML.PNMLProcess) As Brush
        Get
            If TypeOf elem Is PNML.PNMLTransition Then Return fillToUse(CType(elem, PNML.PNMLTransition))
            Return fillToUse(CType(elem, PNML.PNMLPage))
        End Get
    End Property
    ' ----------------------------------------------------------------------------------------------------------------------------------------------

    Protected Shared ReadOnly Property fillToUse(ByVal elem As PNML.PNMLPage) As Brush
        Get
            Return New SolidBrush(Color.FromArgb(103, 170, 203))
        End Get
    End Property
    Protected Shared ReadOnly Property fillToUse(ByVal elem As PNML.PNMLComment) As Brush
        Get
            Return Brushes.Transparent
        End Get
    End Property

    Protected Shared ReadOnly Property fillToUse(ByVal elem As PNML.PNMLInPage) As Brush
        Get
            Return Brushes.Transparent
        End Get
    End Property

    Protected Overloads Overridable ReadOnly Property IsSelected(ByVal elem As PNMLNetElement) As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

#Region " helper functions"
    '-----------------------------------------------------
    'Geometric helper functions
    '-----------------------------------------------------
    Protected Enum Shape
        circle = 1
        rectangle = 2
        diamond = 3
    End Enum

    Protected Overloads Shared Function Distance(ByVal p As Point, ByVal q As Point) As Double
        Return Sqrt((q.X - p.X) ^ 2 + (q.Y - p.Y) ^ 2)
    End Function


    Protected Overloads Shared Function Between(ByVal p As Point, ByVal q As Point) As Point
        'Tupels are convenient as parameters
        Between = New Point(System.Convert.ToInt32((p.X + q.X) / 2), System.Convert.ToInt32((p.Y + q.Y) / 2))
    End Function
    Protected Overloads Shared Function MirroredIn(ByVal p As Point, ByVal q As Point) As Point
        MirroredIn = New Point(q.X - p.X + q.X, q.Y - p.Y + q.Y)
    End Function



    '-----------------------------------------------------
    'But Angles in degrees are convenient for arithmetic
    '-----------------------------------------------------


    'end helper functions"
#End Region

#Region "Attachment points of Nodes"
    Protected Overridable ReadOnly Property NodeShape(ByVal node As PNML.PNMLNode) As Shape
        Get
            If TypeOf node Is PNML.PNMLTransition AndAlso _
            CType(node, PNML.PNMLTransition).firingSemantics = PNML.PNMLTransition.e_firingSemantics.xorSem Then
                Return Shape.diamond
            End If
            If TypeOf node Is PNML.PNMLRefOrPlace Then
                'Store, buffers and transitions must be drawn with a reference point on the circumference
                Return Shape.circle
            Else
                Return Shape.rectangle
            End If
        End Get
    End Property

    Protected Overridable ReadOnly Property NodeSize(ByVal node As PNML.PNMLNode) As Size
        Get
            Return node.Dimension()
        End Get
    End Property
    Protected Overridable Function AttachmentOrientation(ByVal node As PNML.PNMLNode, ByVal towards As Point) As String
        Dim shape As Shape = Me.NodeShape(node)

        If shape = Shape.rectangle Then Return attachmentOrientationBy12(node, towards)
        Return attachmentOrientationBy8(node, towards)
    End Function

    'helper function
    Private Overloads Shared Function attachmentOrientationBy8(ByVal node As PNML.PNMLNode, ByVal towards As Point) As String
        Dim angle As Double = Math.Atan2(towards.Y - node.Center.Y, towards.X - node.Center.X)
        Dim nr As Double = (((angle / Math.PI) * 4)) 'nr is between -4 and 4
        Select Case Convert.ToInt32(nr)
            Case 0
                'east slofte
                Return "east"
            Case 1
                'Southeast
                Return "southEast"
            Case 2
                Return "south"
            Case 3
                Return "southWest"
            Case 4, -4
                Return "west"
            Case -3
                Return "northWest"
            Case -2
                'north slofte
                Return "north"
            Case -1
                Return "northEast"
        End Select
    End Function
    'helper function
    Private Overloads Shared Function attachmentOrientationBy12(ByVal node As PNML.PNMLNode, ByVal towards As Point) As String
        Dim angle As Double = Math.Atan2(towards.Y - node.Center.Y, towards.X - node.Center.X)
        Dim nr As Double = (((angle / Math.PI) * 6)) 'nr is between -6 and 6
        Select Case Convert.ToInt32(nr + 1 / 2)
            Case 0, 1
                Return "east"
            Case 2
                Return "southEast"
            Case 3, 4
                Return "south"
            Case 5
                Return "southWest"
            Case -5, 6
                Return "west"
            Case -4
                Return "northWest"
            Case -3, -2
                Return "north"
            Case -1
                Return "northEast"
        End Select
    End Function


    Protected Sub rememberAttachmentPoints(ByVal node As PNML.PNMLNode)
        For Each arc As PNML.PNMLArc In node.ConnectingArcsWithVirtual
            'A reflexive arc is in the list twice!
            If arc.SourceNode Is node Then
                SourceAttachmentPoint(arc) = AttachmentPoint(node, arc.SourceAdjacentPoint)
            Else
                TargetAttachmentPoint(arc) = AttachmentPoint(node, arc.TargetAdjacentPoint)
            End If
        Next
    End Sub

    Private Function AttachmentPointOnCircle(ByVal node As PNML.PNMLNode, ByVal towards As Point) As Point
        'remember that the circle y-axis is negative (go down the screen to increse y-value)
        Dim angle As Double = Math.Atan2(towards.Y - node.Center.Y, towards.X - node.Center.X) 'x, y coordinates of towards relative to origin where center is placed
        AttachmentPointOnCircle = New Point(node.cX + Convert.ToInt32(Math.Cos(angle) * NodeSize(node).Width / 2), node.cY + Convert.ToInt32(Math.Sin(angle) * NodeSize(node).Height / 2))
        Return AttachmentPointOnCircle
    End Function

    Private Function AttachmentPoint(ByVal node As PNML.PNMLNode, ByVal attachmentDirection As String) As Point
        Dim dimension As Size = NodeSize(node)
        Dim halfsize As New Size(System.Convert.ToInt32(dimension.Width / 2), System.Convert.ToInt32(dimension.Height / 2))
        Dim rect As New Rectangle(node.cX - halfsize.Width, node.cY - halfsize.Height, dimension.Width, dimension.Height)
        Return attachmentPointR(rect, NodeShape(node), attachmentDirection)

    End Function

    ''' <summary>Calculates the attachmentPoint of an arc when it is anchored to the circumference of a node nd</summary>
    ''' <param name="node"></param>
    Protected Overridable Function AttachmentPoint(ByVal node As PNML.PNMLNode, ByVal towards As Point) As Point

        Dim shape As Shape = Me.NodeShape(node)
        If shape = Shape.circle Then Return AttachmentPointOnCircle(node, towards)
        Return AttachmentPoint(node, AttachmentOrientation(node, towards))
    End Function

    Private Shared Function attachmentPointR(ByVal rect As Rectangle, ByVal shape As Shape, ByVal attachmentDirection As String) As Point
        'remember that the circle y-axis is negative (go down the screen to increse y-value)

        Dim halfsize As New Size(System.Convert.ToInt32(rect.Width / 2), System.Convert.ToInt32(rect.Height / 2))
        Dim cx As Integer = rect.X + halfsize.Width
        Dim cy As Integer = rect.Y + halfsize.Height

        Dim zij1, zij2 As Integer
        Select Case shape
            Case Shape.diamond
                zij1 = Convert.ToInt32(rect.Width / 4)
                zij2 = Convert.ToInt32(rect.Height / 4)
            Case Shape.circle
                zij1 = Convert.ToInt32(Math.Sqrt(2) * rect.Width / 4)
                zij2 = Convert.ToInt32(Math.Sqrt(2) * rect.Height / 4)
            Case Shape.rectangle
                zij1 = halfsize.Width
                zij2 = halfsize.Height
            Case Else
                'the default is the most elementary shape, the square
                zij1 = halfsize.Width
                zij2 = halfsize.Height
        End Select
        Dim attachmentpoint As Point
        'The following cases exist: 


        Select Case attachmentDirection
            Case "north" '       N
                attachmentpoint.X = cx
                attachmentpoint.Y = cy - halfsize.Height
            Case "northEast" '       N-Ast
                attachmentpoint.X = cx + zij1
                attachmentpoint.Y = cy - zij2
            Case "east" '       E      
                attachmentpoint.X = cx + halfsize.Width
                attachmentpoint.Y = cy
            Case "southEast" '       S-Ast
                attachmentpoint.X = cx + zij1
                attachmentpoint.Y = cy + zij2
            Case "south" '       S
                attachmentpoint.X = cx
                attachmentpoint.Y = cy + halfsize.Height
            Case "southWest" '       S-West
                attachmentpoint.X = cx - zij1
                attachmentpoint.Y = cy + zij2
            Case "west" '       W
                attachmentpoint.X = cx - halfsize.Width
                attachmentpoint.Y = cy
            Case "northWest" '       N-West
                attachmentpoint.X = cx - zij1
                attachmentpoint.Y = cy - zij2
        End Select
        Return attachmentpoint

    End Function

#End Region

#Region "Derived subs that can be used by base class (methods of this class that ascend from base class)"
    Private Class WithRectangle
        Private _visitor As visitEPNMLAndDraw
        Private _rect As Rectangle
        Friend Sub New(ByVal rect As Rectangle, ByVal v As visitEPNMLAndDraw)
            _rect = rect
            _visitor = v
        End Sub

        Friend Function Overlaps(ByVal elem As PNML.PNMLNetElement) As Boolean
            Return _visitor.Overlaps(elem, _rect)
        End Function

    End Class

    'Class to call derived methods 
    Private Class WithPoint
        Private _visitor As visitEPNMLAndDraw
        Private _point As Point
        Friend Sub New(ByVal pt As Point, ByVal v As visitEPNMLAndDraw)
            _point = pt
            _visitor = v
        End Sub
        Friend Function HitTest(ByVal elem As PNML.PNMLNetElement) As Boolean
            Return _visitor.HitTest(elem, _point)
        End Function

    End Class
#End Region
End Class
