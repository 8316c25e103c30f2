' Free-text node on a net: it has position, size, name and description but no arcs, and copies
' itself into another net through a bijection of old to new elements.
Namespace PNML
Public Class PNMLComment
  Inherits PNMLNode
  Sub New(ByVal center As Point, ByVal dimension As Size, ByVal parent As PNMLNet)
    MyBase.New(center, dimension, parent)
  End Sub
  Sub New(ByVal center As Point, ByVal dimension As Size, ByVal parent As PNMLNet, ByVal id As String)
    MyBase.New(center, dimension, parent, id)
  End Sub
  Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As Collections.PNMLNetElementBijection)
    ' Nothing is copied when this comment already has a copy or is itself a copy in the same
    ' bijection.
    If old2new.Of(Me) Is Nothing Then
      If old2new.Original(Me) IsNot Nothing Then Exit Sub
    Else
      Exit Sub
    End If
    ' The copy gets a fresh id; only geometry, name and description carry over.
    Dim t As New PNMLComment(Me.Center, Me.Dimension, net)
    old2new.SetOf(Me, t)
    t.Name = Me.Name
    t.Description = Me.Description
  End Sub
  Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
    visitor.visitComment(Me)
  End Sub
  Public Overrides ReadOnly Property IdPrefix() As String
    Get
      Return "tx"
    End Get
  End Property

  Public Overrides ReadOnly Property InputArcsWithVirtual() As Collections.IPNMLArcsCountableRO
    Get
      ' A new empty collection on each call, as a comment has no arcs.
      Return New Collections.PNMLArcs
    End Get
  End Property

  Public Overrides ReadOnly Property kind() As String
    Get
      Return "comment"
    End Get
  End Property

  Public Overrides ReadOnly Property OutputArcsWithVirtual() As Collections.IPNMLArcsCountableRO
    Get
      Return New Collections.PNMLArcs
    End Get
  End Property
End Class
End Namespace
