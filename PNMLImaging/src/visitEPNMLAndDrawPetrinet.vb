' Draws a Petri net onto the Graphics passed to the constructor by visiting every node and arc of
' the net. Each place, reference place, transition and page is drawn as a shadow first, then a
' fill, then an outline. Tokens are drawn on top, and the node's attachment points are recorded
' last. The pen comes from the base class's default property, keyed by element and by whether the
' element is in the current selection. Each visitNet call installs that selection before any
' element is visited. Names are drawn in a second full pass so that later shapes cannot cover
' them.
Imports System.Drawing.Rectangle
Imports PNML
Imports PNMLUtilities
Imports System.Drawing
Imports PNML.Collections
Imports System.Drawing.Drawing2D

''' This visitor extends the visitEPNMLAndDraw to really draw the items
''' 
''' The features offered in Configuration are implemented here
Public Class visitEPNMLAndDrawPetrinet : Inherits visitEPNMLAndDraw

#Region "Drawing and Marking Configuration Info"
    ''' <summary>
    ''' The system's shared brush, so no read makes a brush to dispose.
    ''' </summary>
    Protected Shared ReadOnly Property shadowFill() As Brush
        Get
            Return Brushes.LightGray
        End Get
    End Property

    ''' <summary>
    ''' Each read returns a new 3 by 3 Size, so every shadow sits 3 pixels right of and below its
    ''' shape.
    ''' </summary>
    Protected Shared ReadOnly Property shadowOffset() As Size
        Get
            Return New Size(3, 3)
        End Get
    End Property
    Protected Shared drawType As String = "Normal"
    ''' <summary>
    ''' Used by drawTokenAt as both the width and the height of a single token dot, in pixels.
    ''' </summary>
    Protected Shared tokenRadius As Integer = 5
    Protected Shared minAngle As Double = 25
    Protected Shared maxAngle As Double = 65
#End Region

#Region "Selection info"
    ''' <summary>
    ''' Starts empty and is replaced at the start of every visitNet or visitNetWithSelection call,
    ''' so IsSelected only reflects the selection of the net being drawn now.
    ''' </summary>
    Private _selection As IPNMLSelection = New PNMLSelection

    Protected Overrides ReadOnly Property IsSelected(ByVal elem As PNML.PNMLNetElement) As Boolean
        Get
            Return _selection.Contains(elem)
        End Get
    End Property

#End Region

    Public Sub New(ByVal g As Graphics)
        MyBase.New(g)
    End Sub

    Public Sub New(ByVal g As Graphics, _
                   ByVal selectionColor As System. _
                   Drawing. _
                   Color)

        MyBase.New(g, selectionColor)
    End Sub

    ''' <summary>
    ''' Installs a fresh empty selection before drawing, so no element picks up the selected pen
    ''' from an earlier edit state drawn by this visitor.
    ''' </summary>
    Public Overloads Overrides Sub visitNet(ByVal currentNet As PNMLNet)
        _selection = New PNMLSelection
        visitNetWithSelection(currentNet)
    End Sub

    ''' <summary>
    ''' Draws with the edit state's own selection object, so IsSelected answers for the elements
    ''' selected in that edit state.
    ''' </summary>
    Public Overloads Sub visitNetWithSelection(ByVal editState As PNML.PNMLEditState)
        _selection = editState.Selection
        visitNetWithSelection(editState.Net)
    End Sub
    Private Overloads Sub visitNetWithSelection(ByVal currentNet As PNMLNet)

        ' First pass: each element dispatches back to the matching visit method through accept,
        ' drawing shapes, tokens and attachment points.
        For Each elem As PNMLNetElement In currentNet.NodesThenArcsWithVirtual
            elem.accept(Me)
        Next
        'draw the names at the end, such that they are not overwritten
        For Each elem As PNMLNetElement In currentNet.NodesThenArcsWithVirtual
            DrawName(elem)
        Next
    End Sub

    Public Overrides Sub visitPlace(ByVal place As PNMLPlace)
        If Not IsVisible(place) Then Exit Sub
        Dim rect As New Rectangle(place.Left, place.Top, place.Width, place.Height)

        Dim penToUse As Pen = Me(place, IsSelected(place))
        Dim fillToUse As Brush = visitEPNMLAndDraw.fillToUse(place)

        If place.IsStore Then
            ' For a store, difference is one sixth of the width and is the half-height of the top
            ' and bottom caps; for example, width 30 gives difference 5.
            Dim difference As Integer = Convert.ToInt32(rect.Width / 6)

            ' The shadow is built from the same three parts as the store itself (bottom
            ' half-ellipse, body rectangle, top ellipse), each offset by shadowOffset.
            g.FillPie(shadowFill, rect.X + shadowOffset.Width, rect.Y - 1 + rect.Height - 2 * difference + shadowOffset.Height, rect.Width, 2 * difference, 0, 180)

            g.FillRectangle(shadowFill, rect.X + shadowOffset.Width, rect.Y + difference + shadowOffset.Height, rect.Width, rect.Height - 2 * difference)

            g.FillEllipse(shadowFill, rect.X + shadowOffset.Width, rect.Y + shadowOffset.Height, rect.Width, 2 * difference)

            ' The pie from 0 to 180 degrees is the lower half of an ellipse 2*difference high,
            ' placed at the bottom of the rectangle. With height 40 and difference 5, it starts at
            ' Top + 29.
            g.FillPie(fillToUse, rect.X, rect.Y - 1 + rect.Height - 2 * difference, rect.Width, 2 * difference, 0, 180)
            g.DrawPie(penToUse, rect.X, rect.Y - 1 + rect.Height - 2 * difference, rect.Width, 2 * difference, 0, 180)
            g.FillEllipse(fillToUse, rect.X, rect.Y, rect.Width, 2 * difference)
            g.DrawEllipse(penToUse, rect.X, rect.Y, rect.Width, 2 * difference)

            ' The body rectangle is filled after the bottom cap, covering that cap's upper half,
            ' and it runs from Top + difference to Bottom - difference; only its two sides are
            ' then outlined.
            g.FillRectangle(fillToUse, rect.X, rect.Y + difference, rect.Width, rect.Height - 2 * difference)
            g.DrawLine(penToUse, rect.X, rect.Y + difference, rect.X, rect.Y + rect.Height - difference)
            g.DrawLine(penToUse, rect.X + rect.Width, rect.Y + difference, rect.X + rect.Width, rect.Y + rect.Height - difference)

            ' The top ellipse is redrawn with a 1-pixel pen over the filled body so its outline
            ' stays visible on top of the fill.
            Dim pen2 As New Pen(penToUse.Brush, 1)
            g.DrawEllipse(pen2, rect.X, rect.Y, rect.Width, 2 * difference)
        Else
            g.FillEllipse(shadowFill, rect.X + shadowOffset.Width, rect.Y + shadowOffset.Height, rect.Width, rect.Height)
            g.FillEllipse(fillToUse, rect)
            g.DrawEllipse(penToUse, rect)
            ' Only plain places show tokens here; a store shows no token dots.
            If Not place.Marking.IsEmpty Then
                drawTokens(place.Marking.Count, place.Center, place.Dimension, penToUse.Brush)
            End If
        End If
        ' Done after the shape is drawn so that arcs drawn later can attach to this node.
        rememberAttachmentPoints(place)
    End Sub

    Public Overrides Sub visitReferencePlace(ByVal refPlace As PNMLReferencePlace)
        If Not IsVisible(refPlace) Then Exit Sub

        Dim rect As New Rectangle(refPlace.Left, refPlace.Top, refPlace.Width, refPlace.Height)

        Dim penToUse As Pen = Me(refPlace, IsSelected(refPlace))
        Dim fillToUse As Brush = visitEPNMLAndDraw.fillToUse(refPlace)

        'draw refPlace's symbol
        g.FillEllipse(shadowFill, refPlace.Left + shadowOffset.Width, refPlace.Top + shadowOffset.Height, refPlace.Width, refPlace.Height)
        g.FillEllipse(fillToUse, refPlace.Left, refPlace.Top, refPlace.Width, refPlace.Height)

        'draw arctype in the center of the place
        Dim sfmt As New System.Drawing.StringFormat
        sfmt.Trimming = StringTrimming.Word
        sfmt.Alignment = StringAlignment.Center
        ' Integer assignment rounds the half-width, and the result is then nudged by the fixed
        ' offsets below before the arc-type letter is drawn.
        Dim exactCenter As Integer = refPlace.Left + refPlace.Width / 2
        Dim exactCenterY As Integer = refPlace.Top + refPlace.Height / 2

        'now compensate
        exactCenter += 1
        exactCenterY -= 6

        Dim whatToDraw As String
        ' One letter per known arc type: an empty type shows "?" and any other unknown type shows
        ' "s". "reset" and "inflow" are lifted one more pixel.
        Select Case refPlace.ArcType
            Case "inhibitor"
                whatToDraw = "x"
            Case "reset"
                whatToDraw = "r"
                exactCenterY -= 1
            Case "inflow"
                whatToDraw = "i"
                exactCenterY -= 1
            Case "outflow"
                whatToDraw = "o"
            Case "biflow"
                whatToDraw = "b"
            Case ""
                whatToDraw = "?"
            Case Else
                whatToDraw = "s"
        End Select
        ' A Static local in an instance method is created on the first call and kept for this
        ' visitor. Later changes to Font do not reach the bold letter.
        Static boldFont As New Font(Font, FontStyle.Bold)
        DrawString(boldFont, exactCenter, exactCenterY, whatToDraw, fontBrush, sfmt)

        ' When the referenced place holds tokens, the ellipse is filled again over the letter so
        ' the token dots replace it; the outline is drawn afterwards on top of both.
        If refPlace.MyPlace.Marking.Count > 0 Then
            g.FillEllipse(fillToUse, refPlace.Left, refPlace.Top, refPlace.Width, refPlace.Height)
            drawTokens(refPlace.MyPlace.Marking.Count, refPlace.Center, refPlace.Dimension, penToUse.Brush)
        End If

        g.DrawEllipse(penToUse, rect)
        rememberAttachmentPoints(refPlace)
    End Sub

    'draw join and/or split types
    '  Divide the width in a left and a right half
    '  Divide the height in a top and a bottom half
    '  If the node is a join node, draw a line from middle top of left half to middle of node
    '    and middle bottom of left half to middle of node
    '  If the node is a split node, draw a line from middle of node to middle top right half of node
    '    and middle of node to middle bottom right half of node
    Private Sub drawConnectionTypeMarks(ByVal trans As PNMLTransition)
        Dim penToUse As New Pen(Me(trans, IsSelected(trans)).Brush, 1)
        penToUse.CustomEndCap = New AdjustableArrowCap(2, 2, True)

        Dim leftCenterX As Integer = Convert.ToInt32((trans.Left + trans.cX) / 2)
        Dim rightCenterX As Integer = Convert.ToInt32((trans.Left + trans.cX + trans.Width) / 2)
        Dim topCenterY As Integer = Convert.ToInt32((trans.Top + trans.cY) / 2)
        Dim bottomCenterY As Integer = Convert.ToInt32((trans.Top + trans.cY + trans.Height) / 2)

        If trans.Joins Then
            Dim x As Integer = leftCenterX
            g.DrawLine(penToUse, x, topCenterY, trans.cX, trans.cY - 1)
            g.DrawLine(penToUse, x, bottomCenterY, trans.cX, trans.cY)
        Else
            ' A node that does not join still gets a single horizontal arrow from the left quarter
            ' point into the center, so the left half is never blank.
            g.DrawLine(penToUse, leftCenterX - 1, trans.cY, trans.cX, trans.cY)
        End If

        If trans.Splits Then
            Dim x As Integer = rightCenterX
            g.DrawLine(penToUse, trans.cX, trans.cY - 1, x, topCenterY)
            g.DrawLine(penToUse, trans.cX, trans.cY, x, bottomCenterY)
        Else
            ' Likewise, a node that does not split gets a single horizontal arrow from the center
            ' to the right quarter point.
            g.DrawLine(penToUse, trans.cX, trans.cY, rightCenterX + 1, trans.cY)
        End If
    End Sub

    Public Overrides Sub visitTransition(ByVal trans As PNMLTransition)
        If Not IsVisible(trans) Then Exit Sub

        Dim x As Integer = trans.Left
        Dim y As Integer = trans.Top
        Dim width As Integer = NodeSize(trans).Width
        Dim height As Integer = NodeSize(trans).Height
        Dim shadowOffsetWidth As Integer = shadowOffset.Width
        Dim shadowOffsetHeight As Integer = shadowOffset.Height

        Dim penToUse As Pen = Me(trans, IsSelected(trans))
        Dim fillToUse As Brush = visitEPNMLAndDraw.fillToUse(trans)

        ' For xor firing semantics, x moves to the horizontal middle of the node and both sides
        ' shrink by √2. A side of 30 becomes 21, and 21 × √2 ≈ 30 keeps the diagonal near the
        ' original size.
        If trans.firingSemantics = PNMLTransition.e_firingSemantics.xorSem Then
            x += width \ 2
            width = Convert.ToInt32(width / Math.Sqrt(2))
            height = Convert.ToInt32(height / Math.Sqrt(2))
            DrawFilledRectangle45Degrees(x + shadowOffsetWidth, y + shadowOffsetHeight, width, height, shadowFill)
            DrawFilledRectangle45Degrees(x, y, width, height, fillToUse)
            DrawRectangle45Degrees(x, y, width, height, penToUse)
        Else
            DrawFilledRectangle(x + shadowOffsetWidth, y + shadowOffsetHeight, width, height, shadowFill)
            DrawFilledRectangle(x, y, width, height, fillToUse)
            g.DrawRectangle(penToUse, New Rectangle(x, y, width, height))
        End If

        ' The join and split marks are drawn only when the feature is on and the transition either
        ' splits or joins.
        If Features.DrawConnectionTypeArrows.Value Then
            If trans.Splits OrElse trans.Joins Then
                drawConnectionTypeMarks(trans)
            End If
        End If

        Dim sfmt As New System.Drawing.StringFormat
        sfmt.Alignment = StringAlignment.Center
        'draw the timing marker on the transitions
        'that are marked as emitting or collecting
        If trans.IsXor AndAlso trans.IsMixedCase Then
            drawCenteredString(trans, "?")
        ElseIf trans.IsEmitter Then
            drawCenteredString(trans, "E")
        ElseIf trans.IsCollector Then
            drawCenteredString(trans, "C")
        End If

        ' If nets appear timeless, or this transition is untimed, a "!" is drawn only when the
        ' timedness feature is on. Otherwise a timed transition gets an inner circle only when
        ' that feature is off.
        If DefaultConfiguration.Features.NetsAppearTimeless.Value OrElse Not trans.IsTimed Then
            If Features.MarkTimednessOnUntimedTransitions.Value Then
                drawCenteredString(trans, "!")
            End If
        ElseIf Not DefaultConfiguration.Features.NetsAppearTimeless.Value AndAlso trans.IsTimed Then
            If Not Features.MarkTimednessOnUntimedTransitions.Value Then

                Dim p2 As New Pen(penToUse.Brush, 1)
                If trans.IsEmitter OrElse trans.IsCollector Then
                    'For collectors and emitters, draw a golden circle inside the transition to mark the way time progresses
                    'automatically
                    p2.Color = Color.DarkGoldenrod
                End If
                ' The circle is inset by one twentieth of the width and height on each side; a 40
                ' by 40 transition gets a 36 by 36 circle starting 2 pixels in.
                g.DrawEllipse(p2, trans.Left + CSng(trans.Width / 20), trans.Top + CSng(trans.Height / 20), trans.Width - 2 * CSng(trans.Width / 20), trans.Height - 2 * CSng(trans.Height / 20))
            End If
        End If

        'draw the tokens
        Dim nrTokens As Integer = trans.document.GameState.transitionMarking.Count(trans)
        If nrTokens > 0 Then
            drawTokens(nrTokens, trans.Center, trans.Dimension, penToUse.Brush)
        End If
        rememberAttachmentPoints(trans)
    End Sub

#Region "Drawing a centered string inside a node"

    ''' <summary>
    ''' Vertical centering subtracts half the measured text height from the center, plus 1 pixel;
    ''' horizontal centering comes from the center-aligned StringFormat reused across calls.
    ''' </summary>
    Private Sub drawCenteredString(ByVal text As String, ByVal textFont As Font, ByVal center As Point)
        Static sfmt As New System.Drawing.StringFormat
        sfmt.Alignment = StringAlignment.Center
        Dim fontHeight As Single = g.MeasureString(text, textFont).Height

        g.DrawString(text, textFont, fontBrush, center.X, center.Y - fontHeight / 2 + 1, sfmt)
    End Sub

    Private Sub drawCenteredString(ByVal node As PNMLNode, ByVal text As String)
        ' The font size is half the node height, so a 30-pixel-high node gets 15-point text.
        Dim nodeFont As New Font(Font.FontFamily, node.Height / 2)
        drawCenteredString(text, nodeFont, node.Center)
    End Sub
#End Region

    Public Overrides Sub visitPage(ByVal page As PNMLPage)

        If Not IsVisible(page) Then Exit Sub

        Dim width As Integer = NodeSize(page).Width
        Dim height As Integer = NodeSize(page).Height
        ' The page box is placed around its center point; integer assignment rounds the
        ' half-sizes.
        Dim x As Integer = page.cX - width / 2
        Dim y As Integer = page.cY - height / 2

        Dim penToUse As Pen = Me(page, IsSelected(page))
        Dim fillToUse As Brush = visitEPNMLAndDraw.fillToUse(page)

        DrawFilledRectangle(x + shadowOffset.Width, y + shadowOffset.Height, width, height, shadowFill)
        DrawFilledRectangle(x, y, width, height, fillToUse)
        g.DrawRectangle(penToUse, x, y, width, height)

        ' The symbol is scaled from one sixth of the page width; width 36 gives diameter 6, so the
        ' circle is 12 wide and centered 3 pixels up and left of the page center.
        Dim diameter As Single = width / 6
        g.DrawEllipse(New Pen(penToUse.Brush, 1), page.cX - diameter * 3 / 2, page.cY - diameter * 3 / 2, 2 * diameter, 2 * diameter)
        ' c is the diameter divided by √2. The thick line therefore starts at the circle's center
        ' moved by (c, c), which is exactly on its rim, and runs 2c further toward the lower
        ' right.
        Dim c As Single = CSng(diameter / Math.Sqrt(2))
        Dim exact As PointF = New PointF(page.cX - diameter * 1 / 2 + c, page.cY - diameter * 1 / 2 + c)
        g.DrawLine(New Pen(penToUse.Brush, 2), exact.X, exact.Y, exact.X + 2 * c, exact.Y + 2 * c)
        rememberAttachmentPoints(page)
    End Sub

#Region "Drawing tokens is in fact drawing from 1 to 9 colored filled circles"
    Private Sub drawTokens(ByVal nrTokens As Integer, ByVal center As Point, _
                           ByVal dimension As Size, ByVal brush As Brush)
        ' The token spacing is a quarter of the average node dimension. A 30 by 30 node gives
        ' diameter 30 and radius 8, since 7.5 rounds to even, so up to nine dots sit on a 3 by 3
        ' grid at offsets −8, 0 and +8.
        Dim diameter As Integer = (dimension.Height + dimension.Width) / 2
        Dim radius As Integer = diameter / 4

        Select Case nrTokens
            Case 1
                drawTokenAt(center, brush)
            Case 2
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)
            Case 3
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X, center.Y), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)
            Case 4
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X - radius, center.Y + radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)
            Case 5
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X - radius, center.Y + radius), brush)
                drawTokenAt(New Point(center.X, center.Y), brush)
                drawTokenAt(New Point(center.X + radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)
            Case 6
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X - radius, center.Y), brush)
                drawTokenAt(New Point(center.X - radius, center.Y + radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)
            Case 7
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X - radius, center.Y), brush)
                drawTokenAt(New Point(center.X - radius, center.Y + radius), brush)
                drawTokenAt(New Point(center.X, center.Y), brush)
                drawTokenAt(New Point(center.X + radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)

            Case 8
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X - radius, center.Y), brush)
                drawTokenAt(New Point(center.X - radius, center.Y + radius), brush)
                drawTokenAt(New Point(center.X, center.Y - radius), brush)
                drawTokenAt(New Point(center.X, center.Y + radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)
            Case 9
                drawTokenAt(New Point(center.X - radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X - radius, center.Y), brush)
                drawTokenAt(New Point(center.X - radius, center.Y + radius), brush)
                drawTokenAt(New Point(center.X, center.Y - radius), brush)
                drawTokenAt(New Point(center.X, center.Y), brush)
                drawTokenAt(New Point(center.X, center.Y + radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y - radius), brush)
                drawTokenAt(New Point(center.X + radius, center.Y), brush)
                drawTokenAt(New Point(center.X + radius, center.Y + radius), brush)
            ' Any count outside 1 to 9 is drawn as its number in the visitor's font, raised by
            ' half the font height to center it vertically.
            Case Else
                Dim tokenFont As Font = Me.Font
                Dim text As String = nrTokens.ToString()
                Dim height As Integer = Font.Height
                Dim sfmt As New System.Drawing.StringFormat
                sfmt.Alignment = StringAlignment.Center

                DrawString(tokenFont, center.X, center.Y - CInt(height / 2), text, brush, sfmt)
        End Select
    End Sub

    Private Sub drawTokenAt(ByVal center As Point, ByVal brush As Brush)
        Dim diameter As Integer = tokenRadius
        Dim radius As Integer = tokenRadius

        ' Half of tokenRadius is subtracted to center the dot; with tokenRadius 5, CInt(2.5)
        ' rounds to 2, so the 5-pixel dot starts 2 pixels left of and above the point.
        DrawFilledCircle(center.X - CInt(diameter / 2), center.Y - CInt(radius / 2), diameter, radius, brush)

    End Sub
#End Region

End Class
