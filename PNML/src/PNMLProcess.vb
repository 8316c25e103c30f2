' Abstract node base for process nodes, adding Joins and Splits, which are worked out from the
' input and output arc sets, virtual arcs included.
Option Explicit On
Option Strict On

Namespace PNML
Public MustInherit Class PNMLProcess
    Inherits PNMLNode

#Region "Construction"
    Public Sub New()
    End Sub

    Protected Sub New(ByVal center As System.Drawing.Point, ByVal dimension As System.Drawing.Size, ByVal parent As PNMLNet)
        MyBase.New(center, dimension, parent)
    End Sub

    Protected Sub New(ByVal center As System.Drawing.Point, ByVal dimension As System.Drawing.Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, dimension, parent, id)
    End Sub
#End Region


    ' does this explicit node connect more than one input arc
    Public ReadOnly Property Joins() As Boolean
        Get
            ' Virtual arcs count here. Zero or one arc gives False; for example, one real input
            ' arc plus one virtual input arc gives True.
            If InputArcsWithVirtual.IsEmpty OrElse InputArcsWithVirtual.IsSingleton Then Return False
            Return True
        End Get
    End Property

    ' does this explicit node connect more than one output arc
    Public ReadOnly Property Splits() As Boolean
        Get
            If OutputArcsWithVirtual.IsEmpty OrElse OutputArcsWithVirtual.IsSingleton Then Return False
            Return True
        End Get
    End Property
End Class
End Namespace
