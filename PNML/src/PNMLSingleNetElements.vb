' Keeps a set of net elements that share one net. Add skips Nothing, and once the set has members
' it also skips elements from another net.
Imports PNML.Collections

Namespace PNML
Public Class PNMLSingleNetElements
    Inherits PNMLNetElements 'A set of NetElements in a single net

    Private _container As PNMLNet
    ReadOnly Property Container() As PNMLNet
        Get
            Return _container
        End Get
    End Property

    Sub New(ByVal net As PNMLNet)
        _container = net
    End Sub

    Public Overrides Sub Add(ByVal elem As PNMLNetElement)
        If elem Is Nothing Then
            Return
        End If
        ' When the set is empty, any element is accepted and its net replaces the stored one, even
        ' if a net was given at construction.
        If _container IsNot Nothing Then
            If Not IsEmpty() AndAlso elem.Container IsNot _container Then
                Return
            End If
        End If
        MyBase.Add(elem)
        _container = elem.Container
    End Sub
End Class
End Namespace
