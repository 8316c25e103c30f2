Option Explicit On
Option Strict On

Namespace PNML
''' <summary>Utility superclass of transition-place arcs.</summary>
Public MustInherit Class PNMLProcessPlaceArc
    Inherits PNMLArc

#Region "Construction"
    ''' <summary>Create a new arc without a source or target.</summary>
    Protected Sub New(ByVal container As PNMLNet)
        MyBase.New(container)
    End Sub

    ''' <summary>Create a new arc with a given id, without a source or target.</summary>
    Protected Sub New(ByVal container As PNMLNet, ByVal id As String)
        MyBase.New(container, id)
    End Sub
#End Region


#Region "Effective source and target"
    ''' <summary>
    ''' Subclasses say which end is the process and which is the place side. The place side may be a
    ''' reference node.
    ''' </summary>
    Public MustOverride ReadOnly Property processNode() As PNMLProcess

    Public MustOverride ReadOnly Property placeNode() As PNMLRefOrPlace
#End Region

End Class
End Namespace
