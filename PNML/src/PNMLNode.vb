' Base for every positioned node of a net. It keeps a rectangular extent, stored as center plus
' radius, and all size, edge and overlap-shift members are derived from it. It also keeps three
' arc lists: transition/place arcs, virtual page/place arcs, and their union. These lists stay in
' step only through the OnAdded and OnDeleting callbacks. Subclasses supply the input and output
' arc lists that PresetNodes and PostsetNodes walk, and deleting a node deletes its
' transition/place arcs before the node itself is marked deleted.
Imports System.Drawing
Imports System.Math
Imports PNML.Collections

Namespace PNML
''' <summary>
''' A PNML node
''' </summary>
''' <remarks>Because of automatic arc reconnection while the origin of a connecting arc
'''is a transition or place, we can define that below and use it for
'''setting up collections of input and output nodes.</remarks>
Public MustInherit Class PNMLNode : Inherits PNMLNetElement
    Shared ReadOnly Property DefaultSize() As Size
        Get
            return new Size(32,32)
        End Get
    End Property
    ''' <summary>
    ''' Arcs entering this node, virtual ones included, as each subclass defines them; PresetNodes
    ''' is built from this list and PostsetNodes from OutputArcsWithVirtual.
    ''' </summary>
    Public MustOverride ReadOnly Property InputArcsWithVirtual() As IPNMLArcsCountableRO
    Public MustOverride ReadOnly Property OutputArcsWithVirtual() As IPNMLArcsCountableRO
#Region "Adjacent arcs"
    ''' <summary>
    ''' Only non-virtual arcs are deleted here. The base call comes last, so by the time Deleting is
    ''' raised each of those arcs has been deleted.
    ''' </summary>
    Public Overrides Sub Delete()
        If ConnectingArcs IsNot Nothing Then
            Dim arc As PNMLTransPlaceArc
            ' Enumerates a clone because a deleted arc may call back into OnDeletingArc and remove
            ' itself from the live list while the loop runs.
            Dim anArcEn As IPNMLTransPlaceArcEnumerator = ConnectingArcs.Clone.GetEnumerator
            While anArcEn.MoveNext
                arc = anArcEn.Current
                arc.Delete()
            End While
        End If
        MyBase.Delete()
    End Sub
    ''' <summary>
    ''' Each callback updates its own list and the combined list together, so
    ''' ConnectingArcsWithVirtual stays the union of ConnectingArcs and ConnectingVirtualArcs.
    ''' </summary>
    Overridable Sub OnAddedArc(arc As PNMLTransPlaceArc)
        _adjacentArcs.Add(arc)
        _adjacentAndVirtualArcs.Add(arc)
    End Sub
    Overridable Sub OnDeletingArc(arc As PNMLTransPlaceArc)
        _adjacentArcs.Remove(arc)
        _adjacentAndVirtualArcs.Remove(arc)
    End Sub
    Overridable Sub OnAddedVirtualArc(ByVal arc As PNMLPagePlaceArc)
        _adjacentVirtualArcs.Add(arc)
        _adjacentAndVirtualArcs.Add(arc)
    End Sub
    Overridable Sub OnDeletingVirtualArc(ByVal arc As PNMLPagePlaceArc)
        _adjacentVirtualArcs.Remove(arc)
        _adjacentAndVirtualArcs.Remove(arc)
    End Sub

    ''' <summary>
    ''' A fresh collection is built on each read. For a biflow arc its target node is taken rather
    ''' than its source; any other arc gives its source.
    ''' </summary>
    Public ReadOnly Property PresetNodes As IPNMLNodesRO
        Get
            Dim preset As New PNMLNodes
            Dim arc As PNMLArc
            Dim arcEn As IPNMLArcEnumerator = InputArcsWithVirtual.GetEnumerator
            While arcEn.MoveNext
                arc = arcEn.Current
                If arc.FullType = "biflow" Then
                    preset.Add(arc.targetNode)          'bi-directional inputs also have outputs
                Else
                    preset.Add(arc.sourceNode)
                End If
            End While
            Return preset
        End Get
    End Property

    ''' <summary>
    ''' Unlike PresetNodes, every output arc, biflow included, contributes its target node.
    ''' </summary>
    Public ReadOnly Property PostsetNodes As IPNMLNodesRO
        Get
            Dim postset As New PNMLNodes
            Dim arc As PNMLArc
            Dim arcEn As IPNMLArcEnumerator = OutputArcsWithVirtual.GetEnumerator
            While arcEn.MoveNext
                arc = arcEn.Current
                postset.Add(arc.targetNode)
            End While
            Return postset
        End Get
    End Property

    ''' <summary>
    ''' True when every adjacent arc, virtual ones included, has a type that IsDirectedChannelType
    ''' accepts; a node with no arcs at all also yields True.
    ''' </summary>
    Public ReadOnly Property HasOnlyFlowArcs As Boolean
        Get
            Dim arc As PNMLArc
            Dim arcEn As IPNMLArcEnumerator = ConnectingArcsWithVirtual.GetEnumerator
            While arcEn.MoveNext
                arc = arcEn.Current
                If PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType) = False Then
                    Return False
                End If
            End While
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property IsHollow As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasPosition As Boolean
        Get
            Return True
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Holds center and radius together; every geometric member reads or rewrites this one value,
    ''' which starts as RectangleByC.Origin.
    ''' </summary>
    Private _extent As Drawing.RectangleByC = Drawing.RectangleByC.Origin

    Public ReadOnly Property Width() As Integer
        Get
            Return Bounds.Width
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return Bounds.Height
        End Get
    End Property
    ''' <summary>
    ''' The setter halves each side by a right shift and stores the result as the radius, so odd
    ''' sizes lose one: 33 by 20 gives radius 16 by 10, and 1 by 1 gives 0 by 0, which Radius raises
    ''' to 1 by 1.
    ''' </summary>
    Public Property Dimension() As Size
        Get
            Return Bounds.Size
        End Get
        Set(ByVal value As Size)
            Radius = New Size(value.Width >> 1, value.Height >> 1)
        End Set
    End Property
    Public Overrides Property Center() As Point
        Get
            Return _extent.Center
        End Get
        Set(ByVal value As Point)
            _extent.Center = value
        End Set
    End Property
    ''' <summary>
    ''' Radius writes from Dimension, Bounds or direct assignment all pass this setter, so a written
    ''' half-extent below 1 is raised to 1: (0, 5) is stored as (1, 5).
    ''' </summary>
    Public Property Radius() As Size
        Get
            Return _extent.Radius
        End Get
        Set(ByVal value As Size)
            ' avoid collapsed width or height...
            _extent.Radius = new Size( _
                Max(value.Width,1), _
                Max(value.Height,1))
        End Set
    End Property
    Public ReadOnly Property Left() As Integer
        Get
            Return _extent.Left
        End Get
    End Property
    Public ReadOnly Property Top() As Integer
        Get
            Return _extent.Top
        End Get
    End Property
    ''' <summary>
    ''' The bounding box
    ''' </summary>
    ''' <returns> A rectangle enclosing the figure</returns>
    Public Property Bounds() As Rectangle
        Get
            Return _extent.ToRectangle
        End Get
        Set(ByVal value As Rectangle)
            _extent = new Drawing.RectangleByC(value)
            ' Assigning the radius to itself pushes the new extent through the Radius setter,
            ' applying its minimum of 1 to a rectangle with zero width or height.
            Radius = Radius
        End Set
    End Property
    ' Some shortcuts added later ...
    Public ReadOnly Property cX() As Integer
        Get
            Return Center.X
        End Get
    End Property
    Public ReadOnly Property cY() As Integer
        Get
            return Center.Y
        End Get
    End Property
    ''' <summary>
    ''' Mirrors the left edge about the center instead of reading the extent: center 50 and left 34
    ''' give right 66. Bottom does the same with Top.
    ''' </summary>
    Public ReadOnly Property Right() As Integer
        Get
            Return cX - Left + cX
        End Get
    End Property
    Public ReadOnly Property Bottom() As Integer
        Get
            Return cY - Top + cY
        End Get
    End Property
    ''' <summary>
    ''' Strict inclusion: a point lying exactly on an edge counts as outside.
    ''' </summary>
    Private Function BBoxProperlyIncludes(p As Point) As Boolean
        Return not (p.X <= Left OrElse p.X >= Right  _
                 OrElse p.Y <= Top  OrElse p.Y >= Bottom)
    End Function

    Public Function ShiftDownRightRequiredToAvoidMoreThanHalfOverlapping(node As PNMLNode) As Point
        Return shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping( _
            node, new Point(0,0))
    End Function

    ''' <summary>
    ''' Puts this node's center at its position plus preShift. If that point is strictly inside the
    ''' other node's box, it adds just enough to move the point onto that box's right and bottom
    ''' edges. Example: center (40, 40), other box 30 to 62 on both axes, preShift (0, 0) returns
    ''' (22, 22), leaving the center on the corner.
    ''' </summary>
    Private Function shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping _
                     (node As PNMLNode, preShift As Point) As Point
        Dim shifted As Point = New Point( _
             cX + preShift.X, _
             cY + preShift.Y)
        ' if the node doesn't properly overlap then no shift is required
        If (Not node.BBoxProperlyIncludes(shifted)) Then Return preShift
        Dim xmoveRightRequired As Integer
        If shifted.X < node.Left Then
            xmoveRightRequired = 0         ' shift is currently to the left
        ElseIf shifted.X > node.Right Then
            xmoveRightRequired = 0         ' shift is currently to the right
        Else
            xmoveRightRequired = node.Right - shifted.X  ' shift is in range
        End If
        Dim ymoveDownRequired As Integer
        If shifted.Y < node.Top Then
            ymoveDownRequired = 0          ' shift is currently to the top
        ElseIf shifted.Y > node.Bottom Then
            ymoveDownRequired = 0          ' shift is currently down
        Else
            ymoveDownRequired = node.Bottom - shifted.Y    ' shift is in range
        End If
        Dim totalshift As Point = New Point( _
            preShift.X + xmoveRightRequired, _
            preShift.Y + ymoveDownRequired)
        Return totalshift
    End Function

    ''' <summary>
    ''' Runs passes over the given nodes, this node removed, growing the shift whenever one still
    ''' contains the shifted center. A node is dropped from later passes once this node's shifted
    ''' right and bottom edges reach its own. The loop stops after a pass with no movement or when
    ''' no nodes remain; each step adds only positive amounts.
    ''' </summary>
    Public Function shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping _
                     (nodes As IPNMLNodesRO, preShift As Point) As Point
        Dim remaining As New PNMLNodes()
        remaining.AddRange(nodes)
        remaining.Remove(Me)
        Dim preshift2 As Point = preShift
        While True
            Dim temp As New PNMLNodes()
            ' Reset on each pass, so only movement during the current pass keeps the outer loop
            ' going.
            Dim movementLastTime As Boolean = False
            Dim node As PNMLNode
            Dim dotEn As IPNMLNodeEnumerator = remaining.GetEnumerator()
            While dotEn.MoveNext()
                node = dotEn.Current()
                Dim p As Point = shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping _
                                  (node, preshift2)
                If p.X <> preshift2.X OrElse p.Y <> preshift2.Y Then
                    movementLastTime = True
                    preshift2 = p
                End If
                ' Continue While moves on to the next node of the inner loop, leaving this node
                ' out of the next pass.
                If (Right + preshift2.X >= node.Right AndAlso _
                    Bottom + preshift2.Y >= node.Bottom) Then
                    Continue While
                End If
                temp.Add(node)
            End While
            If Not movementLastTime OrElse temp.IsEmpty() Then Return preshift2
            remaining = temp
        End While
    End Function

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Dimension is applied through its setter, so the given size is halved and clamped like any
    ''' later resize.
    ''' </summary>
    Protected Sub New(ByVal center As Point, ByVal dimension As Size, parent As PNMLNet)
        MyBase.New(parent)
        Me.center = center
        Me.Dimension = dimension
    End Sub
    Protected Sub New(ByVal center As Point, ByVal dimension As Size, parent As PNMLNet, id As String)
        MyBase.New(parent, id)
        Me.center = center
        Me.Dimension = dimension
    End Sub
    Private _adjacentArcs As New PNMLTransPlaceArcs
    Public ReadOnly Property ConnectingArcs() As IPNMLTransPlaceArcsRO
        Get
            Return _adjacentArcs
        End Get
    End Property
    Private _adjacentVirtualArcs As New PNMLPagePlaceArcs
    Public Overridable ReadOnly Property ConnectingVirtualArcs() As IPNMLPagePlaceArcsRO
        Get
            Return _adjacentVirtualArcs
        End Get
    End Property
    Private _adjacentAndVirtualArcs As New PNMLArcs
    Public Overridable ReadOnly Property ConnectingArcsWithVirtual() As IPNMLArcsRO
        Get
            return _adjacentAndVirtualArcs
        End Get
    End Property
    ''' <summary>
    ''' Exact string match on FullType over non-virtual arcs only, collected into a new list; an
    ''' unmatched type gives an empty list.
    ''' </summary>
    Public Function ConnectingArcsFor(ByVal arcType As String) As IPNMLTransPlaceArcsRO
        Dim found As New PNMLTransPlaceArcs()
        Dim arc As PNMLTransPlaceArc
        Dim arcEn As IPNMLTransPlaceArcEnumerator = ConnectingArcs.GetEnumerator()
        While arcEn.MoveNext()
            arc = arcEn.Current()
            If arc.FullType() = arcType Then found.Add(arc)
        End While
        Return found
    End Function
    Public Overridable Function ConnectingArcsWithVirtualFor(ByVal arcType As String) As IPNMLArcsRO
        Dim found As New PNMLArcs()
        Dim arc As PNMLArc
        Dim arcEn As IPNMLArcEnumerator = ConnectingArcsWithVirtual.GetEnumerator()
        While arcEn.MoveNext()
            arc = arcEn.Current()
            If arc.FullType() = arcType Then found.Add(arc)
        End While
        Return found
    End Function

    ''' <summary>
    ''' Nodes in different containers never count as connected, even if an arc joins them; otherwise
    ''' the first adjacent arc, virtual included, running either way between the two is returned.
    ''' </summary>
    Private Function anArcBetween(ByVal endNode As PNMLNode) As PNMLArc
        ' search both the arcs present and any virtual arcs present
        If endNode.Container IsNot [Container] Then Return Nothing
        Dim anArc As PNMLArc
        Dim arcEn As IPNMLArcEnumerator = ConnectingArcsWithVirtual.GetEnumerator()
        While arcEn.MoveNext()
            anArc = arcEn.Current
            If anArc.sourceNode Is Me AndAlso anArc.targetNode Is endNode Then Return anArc
            If anArc.sourceNode Is endNode AndAlso anArc.targetNode Is Me Then Return anArc
        End While
        Return Nothing
    End Function
    Public Function AnArcExistsBetween(ByVal endNode As PNMLNode) As Boolean
        Return anArcBetween( endNode ) IsNot Nothing
    End Function
    Public ReadOnly Property AsSelection() As IPNMLSelection
        Get
            Dim selection As IPNMLSelection = New PNMLSelection([Container])
            selection.Add(Me)
            Return selection
        End Get
    End Property
End Class
End Namespace
