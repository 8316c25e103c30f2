Imports System.Drawing
Imports PNML
Imports PNML.Collections
Imports Drawing.HitTesting

Namespace Global.PNMLModifiers

    ''' <summary>
    ''' Geometry shared by the layout commands.
    ''' </summary>
    Friend Module Layout
        Public Function NodesOf(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As New ArrayList
            For Each n As PNMLNode In sel.Nodes
                If Not n.Deleted Then result.Add(n)
            Next
            Return result
        End Function

        ''' <summary>
        ''' The nodes of the selection's net that are not selected.
        ''' </summary>
        Public Function RestOf(ByVal sel As IPNMLSelectionRO) As PNMLNodes
            Dim result As New PNMLNodes
            For Each n As PNMLNode In sel.Net.Nodes
                If Not sel.Contains(n) Then result.Add(n)
            Next
            Return result
        End Function

        Public Function NodesBox(ByVal nodes As ArrayList) As Rectangle
            Dim box As Rectangle = Rectangle.Empty
            For Each n As PNMLNode In nodes
                If box.IsEmpty Then box = n.Bounds Else box = Rectangle.Union(box, n.Bounds)
            Next
            Return box
        End Function

        ''' <summary>
        ''' Whether the centre of n, moved by shift, or the centre of m lies inside the other node.
        ''' </summary>
        Public Function Overlap(ByVal n As PNMLNode, ByVal m As PNMLNode, ByVal shift As Point) As Boolean
            Dim w As Integer = Math.Max(n.Width, m.Width) \ 2, h As Integer = Math.Max(n.Height, m.Height) \ 2
            Return Math.Abs(n.cX + shift.X - m.cX) < w AndAlso Math.Abs(n.cY + shift.Y - m.cY) < h
        End Function

        ''' <summary>
        ''' The least shift down and right, grown on both axes at each step, after which none of
        ''' the movers overlaps a fixed node.
        ''' </summary>
        Public Function Clearing(ByVal movers As ArrayList, ByVal fixed As ArrayList) As Point
            Dim shift As Point = Point.Empty
            Dim moved As Boolean = True
            While moved
                moved = False
                For Each n As PNMLNode In movers
                    For Each m As PNMLNode In fixed
                        If Not Overlap(n, m, shift) Then Continue For
                        Dim w As Integer = Math.Max(n.Width, m.Width) \ 2, h As Integer = Math.Max(n.Height, m.Height) \ 2
                        shift = New Point(m.cX + w - n.cX, m.cY + h - n.cY)
                        moved = True
                    Next
                Next
            End While
            Return shift
        End Function

        ''' <summary>
        ''' The selected arcs and the arcs between two selected nodes.
        ''' </summary>
        Public Function ArcsWithin(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As New ArrayList
            For Each a As PNMLArc In sel.ArcsWithVirtual
                result.Add(a)
            Next
            For Each n As PNMLNode In sel.Nodes
                For Each a As PNMLArc In n.ConnectingArcsWithVirtual
                    If Not result.Contains(a) AndAlso sel.Contains(a.sourceNode) AndAlso sel.Contains(a.targetNode) Then result.Add(a)
                Next
            Next
            Return result
        End Function
    End Module

    ''' <summary>
    ''' Puts the selected nodes on one horizontal line (or a vertical one) through the centre of
    ''' their bounding box.
    ''' </summary>
    Public Class PNMLAlign
        Implements IPNMLModifier

        Private _vertical As Boolean

        Public Sub New(ByVal vertical As Boolean)
            _vertical = vertical
        End Sub

        Private Function aligned(ByVal n As PNMLNode, ByVal c As Point) As Point
            If _vertical Then Return New Point(c.X, n.cY)
            Return New Point(n.cX, c.Y)
        End Function

        Private Shared Function centre(ByVal nodes As ArrayList) As Point
            Dim box As Rectangle = NodesBox(nodes)
            Return New Point(box.X + box.Width \ 2, box.Y + box.Height \ 2)
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim nodes As ArrayList = NodesOf(sel)
            If nodes.Count < 2 Then Return False
            Dim c As Point = centre(nodes)
            For Each n As PNMLNode In nodes
                If aligned(n, c) <> n.Center Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim nodes As ArrayList = NodesOf(sel)
            Dim c As Point = centre(nodes)
            For Each n As PNMLNode In nodes
                n.Center = aligned(n, c)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Spaces the selected nodes evenly between the two outer ones, from left to right (or top to
    ''' bottom).
    ''' </summary>
    Public Class PNMLDistribute
        Implements IPNMLModifier

        Private _vertical As Boolean

        Public Sub New(ByVal vertical As Boolean)
            _vertical = vertical
        End Sub

        Private Function coordinate(ByVal n As PNMLNode) As Integer
            If _vertical Then Return n.cY
            Return n.cX
        End Function

        Private Function byCoordinate(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
            Return coordinate(n1).CompareTo(coordinate(n2))
        End Function

        ''' <summary>
        ''' The nodes in order with the centres they get.
        ''' </summary>
        Private Function plan(ByVal sel As IPNMLSelectionRO, ByRef centres As Point()) As IPNMLNodesCountableRO
            Dim sorted As IPNMLNodesCountableRO = New PNMLNodeSorter(AddressOf byCoordinate).Sorted(sel.Nodes)
            Dim n As Integer = sorted.Count
            ReDim centres(n - 1)
            If n < 3 Then Return sorted
            Dim i As Integer = 0
            Dim first As Integer = 0, last As Integer = 0
            For Each node As PNMLNode In sorted
                If i = 0 Then first = coordinate(node)
                last = coordinate(node)
                i += 1
            Next
            i = 0
            For Each node As PNMLNode In sorted
                Dim v As Integer = first + CInt(Math.Round((last - first) * i / (n - 1)))
                centres(i) = If(_vertical, New Point(node.cX, v), New Point(v, node.cY))
                i += 1
            Next
            Return sorted
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim centres As Point() = Nothing
            Dim sorted As IPNMLNodesCountableRO = plan(sel, centres)
            If sorted.Count < 3 Then Return False
            Dim i As Integer = 0
            For Each node As PNMLNode In sorted
                If node.Center <> centres(i) Then Return True
                i += 1
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim centres As Point() = Nothing
            Dim sorted As IPNMLNodesCountableRO = plan(sel, centres)
            If sorted.Count < 3 Then Return
            Dim i As Integer = 0
            For Each node As PNMLNode In sorted
                node.Center = centres(i)
                i += 1
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One step of a spring layout: nodes joined by an arc, and other selected nodes nearer than
    ''' the natural length, pull or push each other towards that length; every selected node moves
    ''' by factor times the sum of those forces.
    ''' </summary>
    Public Class PNMLSpringStep
        Implements IPNMLModifier

        Private _length As Integer
        Private _factor As Single

        Public Sub New(ByVal length As Integer, ByVal factor As Single)
            _length = length
            _factor = factor
        End Sub

        Private Function moves(ByVal nodes As ArrayList) As Point()
            Dim result(nodes.Count - 1) As Point
            For i As Integer = 0 To nodes.Count - 1
                Dim n As PNMLNode = DirectCast(nodes(i), PNMLNode)
                Dim fx As Double = 0, fy As Double = 0
                For j As Integer = 0 To nodes.Count - 1
                    If i = j Then Continue For
                    Dim m As PNMLNode = DirectCast(nodes(j), PNMLNode)
                    Dim joined As Boolean = n.AnArcExistsBetween(m) OrElse m.AnArcExistsBetween(n)
                    Dim dx As Double = m.cX - n.cX, dy As Double = m.cY - n.cY
                    Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
                    If Not joined AndAlso d >= _length Then Continue For
                    If d = 0 Then
                        ' Nodes on one spot part along the x axis.
                        dx = If(i < j, 1, -1) : dy = 0 : d = 1
                    End If
                    fx += (d - _length) * dx / d
                    fy += (d - _length) * dy / d
                Next
                result(i) = New Point(CInt(Math.Round(_factor * fx)), CInt(Math.Round(_factor * fy)))
            Next
            Return result
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each p As Point In moves(NodesOf(sel))
                If Not p.IsEmpty Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim nodes As ArrayList = NodesOf(sel)
            Dim m As Point() = moves(nodes)
            For i As Integer = 0 To nodes.Count - 1
                DirectCast(nodes(i), PNMLNode).Offset(m(i).X, m(i).Y)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A linear map of the plane in screen coordinates (y points down): x' = a x + b y, y' = c x + d y.
    ''' </summary>
    Public Class PNMLLinearlyTransform

        Private _a, _b, _c, _d As Integer

        Private Sub New(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer)
            _a = a : _b = b : _c = c : _d = d
        End Sub

        Public Shared ReadOnly HorizontalFlip As New PNMLLinearlyTransform(-1, 0, 0, 1)
        Public Shared ReadOnly VerticalFlip As New PNMLLinearlyTransform(1, 0, 0, -1)
        ''' <summary>
        ''' A quarter turn counter-clockwise on the screen.
        ''' </summary>
        Public Shared ReadOnly LeftRotate As New PNMLLinearlyTransform(0, 1, -1, 0)
        Public Shared ReadOnly RightRotate As New PNMLLinearlyTransform(0, -1, 1, 0)

        ''' <summary>
        ''' p mapped about the centre c.
        ''' </summary>
        Public Function Map(ByVal p As Point, ByVal c As Point) As Point
            Dim x As Integer = p.X - c.X, y As Integer = p.Y - c.Y
            Return New Point(c.X + _a * x + _b * y, c.Y + _c * x + _d * y)
        End Function

        ''' <summary>
        ''' True for a rotation, which also turns a node's width into its height.
        ''' </summary>
        Public ReadOnly Property SwapsAxes() As Boolean
            Get
                Return _b <> 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Maps the node centres and the support points of the selection about its centre.
    ''' </summary>
    Public Class PNMLLinearlyTransformCentered
        Implements IPNMLModifier

        Private _map As PNMLLinearlyTransform

        Public Sub New(ByVal map As PNMLLinearlyTransform)
            _map = map
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim c As Point = sel.Center
            For Each n As PNMLNode In NodesOf(sel)
                If _map.Map(n.Center, c) <> n.Center Then Return True
                If _map.SwapsAxes AndAlso n.Width <> n.Height Then Return True
            Next
            For Each a As PNMLArc In ArcsWithin(sel)
                For Each p As Point In a.SupportPoints
                    If _map.Map(p, c) <> p Then Return True
                Next
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim c As Point = sel.Center
            Dim arcs As ArrayList = ArcsWithin(sel)
            For Each n As PNMLNode In NodesOf(sel)
                If _map.SwapsAxes Then n.Dimension = New Size(n.Height, n.Width)
                n.Center = _map.Map(n.Center, c)
            Next
            For Each a As PNMLArc In arcs
                For i As Integer = 1 To a.SupportPoints.Count
                    a.SupportPoints(i) = _map.Map(a.SupportPoints(i), c)
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Moves the centres of the selected nodes to the nearest grid point.
    ''' </summary>
    Public Class PNMLSnapNodesToGrid
        Implements IPNMLModifier

        Private _grid As Drawing.GridProvider
        Private _where As RectangleHitProvider

        Public Sub New(ByVal grid As Drawing.GridProvider, ByVal where As RectangleHitProvider)
            _grid = grid
            _where = where
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim g As Drawing.Grid = _grid()
            For Each n As PNMLNode In NodesOf(sel)
                If g.Snap(n.Center) <> n.Center Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim g As Drawing.Grid = _grid()
            For Each n As PNMLNode In NodesOf(sel)
                n.Center = g.Snap(n.Center)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Moves the support points of the selected arcs to the nearest grid point.
    ''' </summary>
    Public Class PNMLSnapArcsToGrid
        Implements IPNMLModifier

        Private _grid As Drawing.GridProvider

        Public Sub New(ByVal grid As Drawing.GridProvider)
            _grid = grid
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim g As Drawing.Grid = _grid()
            For Each a As PNMLArc In sel.ArcsWithVirtual
                For Each p As Point In a.SupportPoints
                    If g.Snap(p) <> p Then Return True
                Next
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim g As Drawing.Grid = _grid()
            For Each a As PNMLArc In sel.ArcsWithVirtual
                For i As Integer = 1 To a.SupportPoints.Count
                    a.SupportPoints(i) = g.Snap(a.SupportPoints(i))
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Shifts the selected nodes down and right, one after the other, until no node's centre lies
    ''' inside another selected node.
    ''' </summary>
    Public Class PNMLUnOverlapWithin
        Implements IPNMLModifier

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim nodes As ArrayList = NodesOf(sel)
            For Each n As PNMLNode In nodes
                For Each m As PNMLNode In nodes
                    If n IsNot m AndAlso Overlap(n, m, Point.Empty) Then Return True
                Next
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim placed As New ArrayList
            For Each n As PNMLNode In NodesOf(sel)
                Dim shift As Point = Clearing(New ArrayList({n}), placed)
                n.Offset(shift.X, shift.Y)
                placed.Add(n)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Shifts the whole selection down and right until no centre of one of its nodes lies inside
    ''' a node of the rest of the net, or the other way round.
    ''' </summary>
    Public Class PNMLUnOverlapWithRest
        Implements IPNMLModifier

        Private Shared Function shift(ByVal sel As IPNMLSelectionRO) As Point
            Dim rest As New ArrayList
            For Each n As PNMLNode In RestOf(sel)
                rest.Add(n)
            Next
            Return Clearing(NodesOf(sel), rest)
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return Not shift(sel).IsEmpty
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            sel.Offset(shift(sel))
        End Sub
    End Class

    ''' <summary>
    ''' Makes room for a grown selection along one axis: the other nodes beyond the selection's
    ''' centre (right of it, or below when vertical; left or above when not forward) all move away
    ''' by the least distance that clears the selection's box of them.
    ''' </summary>
    Public Class PNML1DStretcher
        Implements IPNMLModifier

        Private _vertical As Boolean
        Private _forward As Boolean

        Public Sub New(ByVal vertical As Boolean, ByVal forward As Boolean)
            _vertical = vertical
            _forward = forward
        End Sub

        Private Function plan(ByVal sel As IPNMLSelectionRO, ByVal moved As ArrayList) As Integer
            Dim box As Rectangle = NodesBox(NodesOf(sel))
            Dim c As Integer = If(_vertical, box.Y + box.Height \ 2, box.X + box.Width \ 2)
            Dim distance As Integer = 0
            For Each n As PNMLNode In RestOf(sel)
                Dim v As Integer = If(_vertical, n.cY, n.cX)
                If (v > c) <> _forward OrElse v = c Then Continue For
                moved.Add(n)
                If Not n.Bounds.IntersectsWith(box) Then Continue For
                Dim d As Integer
                If _vertical Then
                    d = If(_forward, box.Bottom - n.Top, n.Bottom - box.Top)
                Else
                    d = If(_forward, box.Right - n.Left, n.Right - box.Left)
                End If
                distance = Math.Max(distance, d)
            Next
            Return distance
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return plan(sel, New ArrayList) > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim moved As New ArrayList
            Dim d As Integer = plan(sel, moved)
            If Not _forward Then d = -d
            For Each n As PNMLNode In moved
                If _vertical Then n.Offset(0, d) Else n.Offset(d, 0)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Makes room for a grown selection: each other node that overlaps the selection's box moves
    ''' out of it the shortest way, right, left, down or up.
    ''' </summary>
    Public Class PNMLCompactStretcher
        Implements IPNMLModifier

        Private Shared Function overlapping(ByVal sel As IPNMLSelectionRO, ByRef box As Rectangle) As ArrayList
            box = NodesBox(NodesOf(sel))
            Dim result As New ArrayList
            For Each n As PNMLNode In RestOf(sel)
                If n.Bounds.IntersectsWith(box) Then result.Add(n)
            Next
            Return result
        End Function

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return overlapping(sel, Rectangle.Empty).Count > 0
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim box As Rectangle
            For Each n As PNMLNode In overlapping(sel, box)
                Dim right As Integer = box.Right - n.Left, left As Integer = n.Right - box.Left
                Dim down As Integer = box.Bottom - n.Top, up As Integer = n.Bottom - box.Top
                Dim least As Integer = Math.Min(Math.Min(right, left), Math.Min(down, up))
                If least = right Then
                    n.Offset(right, 0)
                ElseIf least = left Then
                    n.Offset(-left, 0)
                ElseIf least = down Then
                    n.Offset(0, down)
                Else
                    n.Offset(0, -up)
                End If
            Next
        End Sub
    End Class

End Namespace
