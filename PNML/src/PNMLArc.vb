' Arc base class for a net drawing: subclasses supply the end nodes and token counts, while this
' class keeps the support points that bend the arc and derives its geometry from them. The end
' points next to each node, the center and the coincidence test read the support points or, for a
' straight arc, the node centers.
Namespace PNML
Public MustInherit Class PNMLArc
  Inherits PNMLNetElement

  Private _supportPoints As New Collections.Points
  ''' <summary>
  ''' The size of the dot that marks a support point.
  ''' </summary>
  Public Shared ReadOnly SupportPointSize As New Size(6, 6)
  Property SupportPoints() As Collections.Points
    Get
      Return Me._supportPoints
    End Get
    Set(ByVal value As Collections.Points)
      Me._supportPoints = value
    End Set
  End Property

  ''' <summary>
  ''' An arc counts as positioned only once it has a bend; a straight arc's geometry comes from its
  ''' nodes.
  ''' </summary>
  Overrides ReadOnly Property HasPosition() As Boolean
    Get
      Return Me.SupportPoints.Count() > 0
    End Get
  End Property

#Region "isomorphic"
  Public MustOverride ReadOnly Property FullType() As String
  Public Function CoincidesWith(ByVal arc As PNMLArc) As Boolean
    'the two nodes of the arc are either identical or reversed
    'the support points of the arcs are either identical or reversed
    Dim arcReversed As Boolean = False
    ' When the sources differ, the arcs can only coincide if the other one runs the opposite way.
    If Me.sourceNode IsNot arc.sourceNode Then
      If Me.sourceNode IsNot arc.targetNode Then Return False
      arcReversed = True
    End If
    If Not arcReversed Then
      If Not Me.targetNode Is arc.targetNode Then Return False
    Else
      If Not Me.targetNode Is arc.sourceNode Then Return False
    End If
    'the two nodes of both arcs are the same.
    If Not arcReversed Then
      Return Me.SupportPoints.HasSamePointsAs(arc.SupportPoints)
    Else
      ' A reversed arc is compared with its points in reverse order, so A→(1,1)→(2,2)→B matches
      ' B→(2,2)→(1,1)→A.
      Return Me.SupportPoints.HasSamePointsAs(arc.SupportPoints.Reversed)
    End If
  End Function
  Public MustOverride ReadOnly Property sourceNode() As PNMLNode
  Public MustOverride ReadOnly Property targetNode() As PNMLNode
  Public MustOverride ReadOnly Property NrTokensConsumed() As Integer
  Public MustOverride ReadOnly Property NrTokensProduced() As Integer
#End Region

#Region "constructors"
  Public Sub New()
    ' Construction without a container always fails; subclasses must use a protected constructor.
    Throw New Exception("Not allowed!")
  End Sub
  Protected Sub New(ByVal container As PNMLNet)
    MyBase.New(container)
  End Sub

  Protected Sub New(ByVal container As PNMLNet, ByVal id As String)
    MyBase.New(container, id)
  End Sub
#End Region

  Property SourceAdjacentPoint() As Point
    Get
      ' Item(1) is the first support point and Item(Count) the last; with no bends, the point next
      ' to the source is the target node's center.
      If Me.SupportPoints.Count() > 0 Then Return Me.SupportPoints.Item(1)
      If targetNode Is Nothing = False Then Return targetNode.Center
    End Get
    Set(ByVal value As Point)
      If Me.SupportPoints.Count() > 0 Then Me.SupportPoints.Item(1) = value Else If targetNode Is Nothing = False Then targetNode.Center = value
    End Set

  End Property
  Property TargetAdjacentPoint() As Point
    Get
      If Me.SupportPoints.Count() > 0 Then Return Me.SupportPoints.Item(Me.SupportPoints.Count())
      If sourceNode Is Nothing = False Then Return sourceNode.Center

    End Get
    Set(ByVal value As Point)
      If Me.SupportPoints.Count() > 0 Then Me.SupportPoints.Item(Me.SupportPoints.Count()) = value Else If sourceNode Is Nothing = False Then sourceNode.Center = value
    End Set
  End Property
  Public Overrides Property Center() As System.Drawing.Point
    Get
      If Me.SupportPoints.Count() = 0 Then
        'should be a weighted average but for now it is a true average
        Return New Point(Me.sourceNode.cX / 2 + Me.targetNode.cX / 2, Me.sourceNode.cY / 2 + Me.targetNode.cY / 2)
      End If

      Dim scX As Double = 0, scY As Double = 0
      Dim avgD As Integer = Me.SupportPoints.Count()
      For Each p As Point In Me.SupportPoints
        ' Each coordinate is divided before summing, so points (0,0) and (10,20) average to
        ' (5,10).
        scX += p.X / avgD
        scY += p.Y / avgD
      Next
      Return New Point(CInt(scX), CInt(scY))
    End Get
    Set(ByVal value As System.Drawing.Point)
      Dim scX As Integer = Me.Center.X
      Dim scY As Integer = Me.Center.Y
      ' Every support point shifts by the distance from the current to the requested center,
      ' keeping the bends' shape.
      Me.SupportPoints.Offset(value.X - scX, value.Y - scY)
    End Set
  End Property

End Class
End Namespace
