' Holds net elements that all belong to one net and handles them as a unit: it sorts them into
' typed collections, measures them, moves or scales them and copies them. The base Add decides
' membership, so the first element added fixes the net. The typed views are rebuilt on every read.
' Node boxes and arc support points are combined into a bounding box, and Center and the side
' queries are built on that box. Most members are private interface implementations, so callers
' reach them through IPNMLSelectionRO and IPNMLSelectionWO.
Imports System.Drawing

Namespace PNML
Partial Public Class PNMLSelection
    Inherits PNMLSingleNetElements
    Implements IPNMLSelection

    ''' <summary>
    ''' An empty selection; the first element added gives it its net.
    ''' </summary>
    Public Sub New()
        ' The cast picks the constructor that takes a net, and passing no net leaves the container
        ' unset.
        MyBase.New(CType(Nothing, PNMLNet))
    End Sub
    Public Sub New(ByVal net As PNMLNet)
        MyBase.New(net)
    End Sub
    ''' <summary>
    ''' The selection takes the element's net first, and Add then accepts the element, since the
    ''' selection is still empty.
    ''' </summary>
    Public Sub New(ByVal elem As PNMLNetElement)
        MyBase.New(elem.Container)
        Me.Add(elem)
    End Sub


    ''' <summary>
    ''' Each id is followed by a comma, and the last comma is then cut off. For ids p1 and t2 this
    ''' gives "PNMLSelection {p1,t2}".
    ''' </summary>
    Public Overrides Function ToString() As String Implements IPNMLSelectionRO.ToString
        Dim s As String = "PNMLSelection {"
        For Each e As PNMLNetElement In Me
            s += e.Id + ","
        Next
        s = s.Substring(0, s.Length - 1) + "}"
        Return s
    End Function
    ''' <summary>
    ''' The default node size serves as the padding added around the margined bounding box.
    ''' </summary>
    Private Shared ReadOnly Property margin() As Size
        Get
            Return PNMLNode.DefaultSize
        End Get
    End Property

    Private ReadOnly Property boundingBoxMargined() As Rectangle _
    Implements IPNMLSelectionRO.BoundingBoxMargined
        Get
            ' An empty selection still gets a box at the origin, as large as the padding on both
            ' sides. Otherwise Inflate pads every side, so a margin of (40,30) makes the box 80
            ' wider and 60 taller.
            If IsEmpty() Then
                Return New Rectangle(Point.Empty, New Size(2 * margin.Width, 2 * margin.Height))
            End If

            Return membersBoundingBox(margin)
        End Get
    End Property

#Region "IPNMLSelectionRO implementation"

    ' READONLY properties
    Public ReadOnly Property Nodes() As PNML.Collections.IPNMLNodesCountableRO _
    Implements IPNMLSelectionRO.Nodes
        Get
            ' A fresh collection is built on each read, so changing it does not change the
            ' selection. The properties that follow filter the members by type in the same way.
            Dim result As New Collections.PNMLNodes
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLNode Then
                    result.Add(DirectCast(e, PNMLNode))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property Transitions() As PNML.Collections.IPNMLTransitionsCountableRO _
    Implements IPNMLSelectionRO.Transitions
        Get
            Dim result As New Collections.PNMLTransitions
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLTransition Then
                    result.Add(DirectCast(e, PNMLTransition))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property Pins() As PNML.Collections.IPNMLReferencePlacesCountableRO _
    Implements IPNMLSelectionRO.Pins
        Get
            Dim result As New Collections.PNMLReferencePlaces
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLReferencePlace Then
                    result.Add(DirectCast(e, PNMLReferencePlace))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property RefOrPlaces() As PNML.Collections.IPNMLRefOrPlacesCountableRO _
    Implements IPNMLSelectionRO.RefOrPlaces
        Get
            Dim result As New Collections.PNMLRefOrPlaces
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLRefOrPlace Then
                    result.Add(DirectCast(e, PNMLRefOrPlace))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property Places() As PNML.Collections.IPNMLPlacesCountableRO _
    Implements IPNMLSelectionRO.Places
        Get
            Dim result As New Collections.PNMLPlaces
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLPlace Then
                    result.Add(DirectCast(e, PNMLPlace))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property Pages() As PNML.Collections.IPNMLPagesCountableRO _
    Implements IPNMLSelectionRO.Pages
        Get
            Dim result As New Collections.PNMLPages
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLPage Then
                    result.Add(DirectCast(e, PNMLPage))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property Arcs() As PNML.Collections.IPNMLTransPlaceArcsCountableRO _
    Implements IPNMLSelectionRO.Arcs
        Get
            Dim result As New Collections.PNMLTransPlaceArcs
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLTransPlaceArc Then
                    result.Add(DirectCast(e, PNMLTransPlaceArc))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property ArcsVirtual() As PNML.Collections.IPNMLPagePlaceArcsCountableRO _
    Implements IPNMLSelectionRO.ArcsVirtual
        Get
            Dim result As New Collections.PNMLPagePlaceArcs
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLPagePlaceArc Then
                    result.Add(DirectCast(e, PNMLPagePlaceArc))
                End If
            Next
            Return result
        End Get
    End Property
    Private ReadOnly Property ArcsWithVirtual() As PNML.Collections.IPNMLArcsCountableRO _
    Implements IPNMLSelectionRO.ArcsWithVirtual
        Get
            Dim result As New Collections.PNMLArcs
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLArc Then
                    result.Add(DirectCast(e, PNMLArc))
                End If
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' All nodes come first and then all arcs, and each group keeps the enumeration order of the
    ''' selection.
    ''' </summary>
    Private ReadOnly Property NodesThenArcsWithVirtual() As PNML.Collections.IPNMLNetElementsCountableRO _
    Implements IPNMLSelectionRO.NodesThenArcsWithVirtual
        Get
            Dim result As New Collections.PNMLNetElements
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLNode Then
                    result.Add(e)
                End If
            Next
            For Each e As PNMLNetElement In Me
                If TypeOf e Is PNMLArc Then
                    result.Add(e)
                End If
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Shrinks within to the part on pt's side of each padded node box, and returns Empty if pt
    ''' lies inside one. Example: within (0,0,100,100), padded box (40,40,20,20), pt (10,50): pt is
    ''' left of 40, so the width becomes 40; Y lies between 40 and 60, so the height is kept, giving
    ''' (0,0,40,100).
    ''' </summary>
    Private Function nodeEnclosingBox(ByVal pt As Point, ByVal within As Rectangle, ByVal margin As Size) As Rectangle
        Dim r As Rectangle = within
        Dim bb As Rectangle
        For Each n As PNMLNode In Nodes
            bb = n.Bounds
            bb.Inflate(margin)
            If bb.Contains(pt) Then
                Return Rectangle.Empty
            End If
            ' Clipping bb to r keeps the new edges inside the region found so far.
            bb.Intersect(r)
            'Division according to border of bb with r
            ' 1| 2 |3
            'Stick to (2),(4),(6),(8) parts of r
            If pt.X < bb.Left Then
                r.Width = (bb.Left - r.Left)
            ElseIf pt.X > bb.Right Then
                r.Width = (r.Right - bb.Right)
                r.X = bb.Right
            End If
            If pt.Y < bb.Top Then
                r.Height = (bb.Top - r.Top)
            ElseIf pt.Y > bb.Bottom Then
                r.Height = (r.Bottom - bb.Bottom)
                r.Y = bb.Bottom
            End If
        Next

        Return r
    End Function

    ''' <summary>
    ''' Unions the padded bounds of the selected nodes. With no nodes the result is a default
    ''' Rectangle, which membersBoundingBox treats as empty.
    ''' </summary>
    Private Function nodeBoundingBox(ByVal margin As Size) As Rectangle
        Dim first As Boolean = False
        Dim bba As Rectangle = New Rectangle
        For Each n As PNMLNode In Me.Nodes
            Dim bb As Rectangle = n.Bounds
            bb.Inflate(margin)
            If Not first Then
                bba = bb
                first = True
            Else
                bba = Rectangle.Union(bba, bb)
            End If
        Next
        Return bba
    End Function
    Private ReadOnly Property boundingBox() As Rectangle Implements IPNMLSelectionRO.BoundingBox
        Get
            Return membersBoundingBox(Size.Empty)
        End Get
    End Property
    ''' <summary>
    ''' The node box and the arc box are united, and an empty part is skipped so the origin is not
    ''' pulled in. Nodes giving (10,10,30,30) and no support points give (10,10,30,30).
    ''' </summary>
    Private Function membersBoundingBox(ByVal margin As Size) As Rectangle
        Dim nb As Rectangle = nodeBoundingBox(margin)
        Dim ab As Rectangle = arcBoundingBox(margin)
        If nb.IsEmpty Then Return ab
        If ab.IsEmpty Then Return nb
        Return Rectangle.Union(nb, ab)
    End Function

    ''' <summary>
    ''' Each point becomes a zero-size box grown by margin, so point (50,50) with margin (5,5) gives
    ''' (45,45,10,10).
    ''' </summary>
    Private Function arcBoundingBox(ByVal margin As Size) As Rectangle
        ' The box around the support points of the selected arcs; all-zero when they have none.
        Dim first As Boolean = True
        Dim bba As Rectangle = New Rectangle
        For Each a As PNMLArc In ArcsWithVirtual
            For Each pt As Point In a.SupportPoints
                Dim bb As New Rectangle(pt, Size.Empty)
                bb.Inflate(margin)
                If first Then
                    bba = bb
                    first = False
                Else
                    bba = Rectangle.Union(bba, bb)
                End If
            Next
        Next
        Return bba
    End Function

    ''' <summary>
    ''' Gives a new selection on the same net with the same members.
    ''' </summary>
    Public Shadows Function Clone() As IPNMLSelection Implements IPNMLSelectionRO.Clone
        Return OnlyRW(Nothing)
    End Function

    Private Function CloneTo(ByVal net As PNMLNet) As IPNMLSelection Implements IPNMLSelectionRO.CloneTo
        ' The elements of net that carry the ids of the selected ones.
        Dim result As New PNMLSelection(net)
        For Each e As PNMLNetElement In Me
            ' Add ignores a lookup that yields Nothing. After the first element, it also ignores
            ' any element from a different net.
            result.Add(net.Document.NetElementByID(e.Id))
        Next
        Return result
    End Function

    Private Function OnlyRW(ByVal crit As Collections.PNMLNetElementPredicate) As IPNMLSelection Implements IPNMLSelectionRO.OnlyRW
        ' The selected elements that meet crit; all of them when crit is Nothing.
        Dim result As New PNMLSelection(Net)
        For Each e As PNMLNetElement In Me
            ' Adding to the result follows the same single-net rule as the source.
            If crit Is Nothing OrElse crit(e) Then result.Add(e)
        Next
        Return result
    End Function

    Private Function Except(ByVal sel As IPNMLSelectionRO) As IPNMLSelection Implements IPNMLSelectionRO.Except
        ' Keeps the members that sel does not contain, so sel may come from another selection or
        ' net.
        Return OnlyRW(Function(e As PNMLNetElement) Not sel.Contains(e))
    End Function

    ''' <summary>
    ''' The nodes of the net, selected or not, whose centres lie more than d beyond the given side of
    ''' the bounding box.
    ''' </summary>
    Private Function Above(ByVal d As Integer) As IPNMLSelection Implements IPNMLSelectionRO.Above
        ' Uses the unpadded bounding box. For box top 100 and d 10, this keeps nodes whose cY is
        ' below 90.
        Dim top As Integer = boundingBox.Top - d
        Return netNodesWhere(Function(n As PNMLNode) n.cY < top)
    End Function

    Private Function Below(ByVal d As Integer) As IPNMLSelection Implements IPNMLSelectionRO.Below
        Dim bottom As Integer = boundingBox.Bottom + d
        Return netNodesWhere(Function(n As PNMLNode) n.cY > bottom)
    End Function

    Private Function LeftOf(ByVal d As Integer) As IPNMLSelection Implements IPNMLSelectionRO.LeftOf
        Dim left As Integer = boundingBox.Left - d
        Return netNodesWhere(Function(n As PNMLNode) n.cX < left)
    End Function

    Private Function RightOf(ByVal d As Integer) As IPNMLSelection Implements IPNMLSelectionRO.RightOf
        Dim right As Integer = boundingBox.Right + d
        Return netNodesWhere(Function(n As PNMLNode) n.cX > right)
    End Function

    ''' <summary>
    ''' Scans every node of the net, not only the selected ones, so the result can include nodes
    ''' outside this selection.
    ''' </summary>
    Private Function netNodesWhere(ByVal crit As Func(Of PNMLNode, Boolean)) As IPNMLSelection
        Dim result As New PNMLSelection(Net)
        For Each n As PNMLNode In Net.Nodes
            If crit(n) Then result.Add(n)
        Next
        Return result
    End Function

    Private ReadOnly Property IsResizable() As Boolean Implements IPNMLSelectionRO.IsResizable
        Get
            ' Scale resizes the boxes of the selected nodes.
            Return Not Nodes.IsEmpty
        End Get
    End Property

    ''' <summary>
    ''' This is the net that the base class tracks: the one given to the constructor, or that of the
    ''' first element added.
    ''' </summary>
    Private ReadOnly Property Net() As PNMLNet Implements IPNMLSelectionRO.Net
        Get
            Return MyBase.Container
        End Get
    End Property

    ''' <summary>
    ''' Each read builds a new standalone document that is filled from a copy of the selection.
    ''' </summary>
    Private ReadOnly Property AsDocument() As PNMLDocument Implements IPNMLSelectionRO.AsDocument
        Get
            Dim doc As New PNMLDocument()
            doc.CopyFrom(Me)
            Return doc
        End Get
    End Property


#End Region

#Region "IPNMLSelectionWO implementation"
    ''' <summary>
    ''' The offset from c is multiplied and then rounded by Convert.ToInt32, which rounds halves to
    ''' even. p 30, c 10, factor 1.5 gives 20 × 1.5 = 30, then 40.
    ''' </summary>
    Private Shared Function scaled1d(ByVal p As Integer, ByVal c As Integer, ByVal factor As Single) As Integer
        Return Convert.ToInt32((p - c) * factor) + c
    End Function
    Private Shared Function scaled2d(ByVal p As Point, ByVal c As Point, ByVal factor As PointF) As Point
        Return New Point(scaled1d(p.X, c.X, factor.X), scaled1d(p.Y, c.Y, factor.Y))
    End Function
    ''' <summary>
    ''' Both corners are scaled, and the box is rebuilt from their minimum and absolute difference
    ''' so a negative factor still gives a positive size. (10,10,20,20) about (0,0) with factor
    ''' (-1,1) gives corners (-10,10) and (-30,30), so the result is (-30,10,20,20).
    ''' </summary>
    Private Shared Function scaled2d(ByVal rect As Rectangle, ByVal c As Point, ByVal factor As PointF) As Rectangle
        Dim lt As Point = scaled2d(rect.Location, c, factor)
        Dim br As Point = scaled2d(New Point(rect.Right, rect.Bottom), c, factor)
        Return New Rectangle(New Point(Math.Min(br.X, lt.X), Math.Min(br.Y, lt.Y)), _
                             New Size(Math.Abs(br.X - lt.X), Math.Abs(br.Y - lt.Y)))
    End Function
    ' WRITEONLY property
    Public Property Center() As Point Implements IPNMLSelectionRO.Center
        Get
            ' The centre of the bounding box.
            Dim bb As Rectangle = boundingBox
            ' Integer division rounds down, so box (10,10,5,5) has centre (12,12).
            Return New Point(bb.X + bb.Width \ 2, bb.Y + bb.Height \ 2)
        End Get
        Set(ByVal value As Point)
            ' The current centre is read before anything moves. Moving from (12,12) to (20,12)
            ' gives the shift (8,0).
            Dim d As Point = Me.Center()
            Dim xy As New Point(value.X - d.X, value.Y - d.Y)
            ' offset() expects the difference xy with the original xy
            offset(xy)
        End Set
    End Property
    ''' <summary>
    ''' Answers True as soon as one member has a position. An empty selection answers False.
    ''' </summary>
    Private ReadOnly Property hasPosition() As Boolean Implements IPNMLSelectionRO.HasPosition
        Get
            For Each e As PNMLNetElement In Me
                If e.HasPosition Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Private Sub Scale(ByVal center As Point, ByVal factor As PointF) Implements IPNMLSelectionWO.Scale
        ' Node boxes and arc support points are scaled about center.
        For Each n As PNMLNode In Nodes
            ' The node's box is replaced by its scaled box, so its size changes as well as its
            ' place.
            n.Bounds = scaled2d(n.Bounds, center, factor)
        Next
        For Each a As PNMLArc In ArcsWithVirtual
            For i As Integer = 1 To a.SupportPoints.Count
                ' Each support point is written back by index, so the arc keeps its own
                ' collection.
                a.SupportPoints(i) = scaled2d(a.SupportPoints(i), center, factor)
            Next
        Next
    End Sub

    Private Sub offset(ByVal dxy As Point) Implements IPNMLSelectionWO.Offset
        ' A zero shift returns at once and leaves every element untouched.
        If dxy.X = 0 AndAlso dxy.Y = 0 Then Return
        For Each e As PNMLNetElement In Me
            'Delegate to type of element
            e.Offset(dxy.X, dxy.Y)
        Next

    End Sub

#End Region

#Region "IPNMLSelection implementation"

    Private ReadOnly Property withEndPoints() As IPNMLSelection _
    Implements IPNMLSelectionRO.WithEndPoints
        Get
            ' Starts from a copy, so the selection itself does not change. The end nodes then pass
            ' through Add's single-net rule.
            Dim s As IPNMLSelection = clone()
            For Each a As PNMLNetElement In Me
                If TypeOf a Is PNMLArc Then
                    s.Add(DirectCast(a, PNMLArc).sourceNode)
                    s.Add(DirectCast(a, PNMLArc).targetNode)
                End If

            Next

            Return s
        End Get
    End Property
    Private ReadOnly Property ConnectingArcsWithVirtual() As IPNMLSelection _
    Implements IPNMLSelectionRO.ConnectingArcsWithVirtual
        Get
            ' Adds every arc that touches a selected node, virtual arcs included, to a copy of the
            ' selection.
            Dim s As IPNMLSelection = clone()
            For Each n As PNMLNode In Me.Nodes
                For Each a As PNMLArc In n.ConnectingArcsWithVirtual
                    s.Add(a)
                Next
            Next

            Return s
        End Get
    End Property

#End Region

End Class
End Namespace
