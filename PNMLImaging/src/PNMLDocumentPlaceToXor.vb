Imports PNML

Namespace PNMLTransformation

    ''' <summary>
    ''' A copy of a document in which every place that chooses among several output transitions or
    ''' merges several input transitions stands as an XOR transition: each of its arcs passes
    ''' through a new place with one input and one output arc. A place with no input (a start) or
    ''' no output (an end) stays, joined to the XOR transition by one arc. The document itself is
    ''' left unchanged.
    ''' </summary>
    Public Class PNMLDocumentPlaceToXor
        Inherits PNMLDocument

        Public Sub New(ByVal doc As PNMLDocument)
            MyBase.New()
            Name = doc.Name
            CopyFrom(doc.ContentAsSelection)
            For Each p As PNMLPlace In place.Clone()
                If isChoiceOrMerge(p) Then replaceByXor(p)
            Next
        End Sub

        Private Shared Function isChoiceOrMerge(ByVal p As PNMLPlace) As Boolean
            If p.IsStore OrElse Not p.ReferringRefs.IsEmpty Then Return False
            For Each a As PNMLTransPlaceArc In p.ConnectingArcs
                If a.FullType <> "inflow" AndAlso a.FullType <> "outflow" Then Return False
            Next
            Return p.Preset.Count > 1 OrElse p.Postset.Count > 1
        End Function

        Private Sub replaceByXor(ByVal p As PNMLPlace)
            Dim x As New PNMLTransition(True, p.Center, PNMLTransition.DefaultSize, Me)
            x.Name = p.Name
            Dim keep As Boolean = p.Preset.IsEmpty OrElse p.Postset.IsEmpty
            For Each a As PNMLTransPlaceArc In p.ConnectingArcs.Clone()
                Dim t As PNMLTransition = a.transNode
                If a.FullType = "outflow" Then
                    ' t -> q -> x
                    Dim q As PNMLPlace = between(t, x)
                    Dim tq As New PNMLTransPlaceArc("outflow", t, q)
                    Dim qx As New PNMLTransPlaceArc("inflow", x, q)
                Else
                    ' x -> r -> t
                    Dim r As PNMLPlace = between(x, t)
                    Dim xr As New PNMLTransPlaceArc("outflow", x, r)
                    Dim rt As New PNMLTransPlaceArc("inflow", t, r)
                End If
                a.Delete()
            Next
            If keep Then
                ' A start feeds the XOR transition; an end is fed by it.
                Dim px As New PNMLTransPlaceArc(If(x.Preset.IsEmpty, "inflow", "outflow"), x, p)
            Else
                p.Delete()
            End If
        End Sub

        Private Function between(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As PNMLPlace
            Dim c As New Point((n1.cX + n2.cX) \ 2, (n1.cY + n2.cY) \ 2)
            Return New PNMLPlace(False, False, c, PNMLRefOrPlace.DefaultSize, Me)
        End Function

    End Class

End Namespace
