' Defines a hollow node of kind "rectangle" with its own ID prefix and visitor hook; it copies
' itself into another net through a shared bijection, and its virtual-arc lists are always empty.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports PNML.Collections

Namespace PNML


Public Class PNMLInPage
    Inherits PNMLNode

    Sub New(ByVal center As Point, ByVal dimension As Size, ByVal parent As PNMLNet)
        MyBase.New(center, dimension, parent)
    End Sub

    Sub New(ByVal center As Point, ByVal dimension As Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, dimension, parent, id)
    End Sub

    ' Implementation of PNMLNode
    Public Overrides ReadOnly Property IsHollow As Boolean
        Get
            Return True
        End Get
    End Property

    ' The semantics of virtual places apply in nets that can contain InPage objects
    Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As PNMLNetElementBijection)
        ' Nothing is copied if this node already has an image in old2new or is itself the image of
        ' another element, so repeated copies add no duplicate.
        If old2new.Of(Me) IsNot Nothing Then Return
        If old2new.Original(Me) IsNot Nothing Then Return
        ' The copy is built without an id argument, and only geometry, name and description are
        ' carried over.
        Dim p As New PNMLInPage(Center, Dimension, net)
        old2new.SetOf(Me, p)

        p.Name = Name
        p.Description = Description
    End Sub

    Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
        visitor.visitInPage(Me)
    End Sub

    ' Implementation of IPNMLObject
    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "ip"
        End Get
    End Property

    Public Overrides ReadOnly Property InputArcsWithVirtual As IPNMLArcsCountableRO
        Get
            ' A new empty list is returned on each call, so no arcs are ever reported through this
            ' node.
            Return New PNMLArcs()
        End Get
    End Property

    Public Overrides ReadOnly Property kind As String
        Get
            Return "rectangle"
        End Get
    End Property


    Public Overrides ReadOnly Property OutputArcsWithVirtual As IPNMLArcsCountableRO
        Get
            Return New PNMLArcs()
        End Get
    End Property
End Class
End Namespace
