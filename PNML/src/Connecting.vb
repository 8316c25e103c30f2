' Creates the nodes and arcs that link two nodes of a Petri net, and checks beforehand whether a
' link is allowed. Connect chooses by the first node: a place-like node goes to pConnect, and a
' process goes to tConnect. Two places are joined through a new transition at their midpoint, and
' two non-place nodes through a new place. A target inside a subnet is reached through its page by
' way of a reference place. Every created node and arc is collected in one returned selection.
Imports System.Drawing

Namespace PNML
Public Module Connecting

    ''' <summary>
    ''' A place accepts the type only if its store flag matches IsStoreType. A reference place
    ''' refuses only when LastRef already has arcs and their type cannot combine with the new one.
    ''' Any other node refuses.
    ''' </summary>
    Private Function canBeConnectedToUsing(ByVal startNode As PNMLRefOrPlace, ByVal arcType As String) As Boolean
        If TypeOf startNode Is PNMLPlace Then
            Dim place As PNMLPlace = CType(startNode, PNMLPlace)
            Return place.IsStore = PNMLTransPlaceArc.IsStoreType(arcType)
        End If
        If TypeOf startNode Is PNMLReferencePlace Then
            Dim refPlace As PNMLReferencePlace = CType(startNode, PNMLReferencePlace)
            If Not refPlace.LastRef.ConnectingArcsInclRefs.IsEmpty() AndAlso Not PNMLTransPlaceArc.CanCombineTypes(refPlace.ArcType, arcType) Then
                Return False
            End If
            Return True
        End If
        Return False
    End Function

    Public Function CanConnect(ByVal p As PNMLRefOrPlace, ByVal tgt As PNMLNode, ByVal arcType As String) As Boolean
        If Not canBeConnectedToUsing(p, arcType) Then
            Return False
        End If
        If TypeOf tgt Is PNMLRefOrPlace Then
            If Not canBeConnectedToUsing(CType(tgt, PNMLRefOrPlace), arcType) Then
                Return False
            End If
            ' Two place-like nodes are joined through an inserted transition, which pConnect
            ' creates only when neither underlying place is a store.
            If p.MyPlace.IsStore OrElse CType(tgt, PNMLRefOrPlace).MyPlace.IsStore Then
                Return False
            End If
            Return True
        End If
        ' Refuses a second arc of this type, including virtual arcs, between p and tgt in either
        ' direction.
        For Each arc As PNMLArc In p.ConnectingArcsWithVirtualFor(arcType)
            If arc.sourceNode Is tgt OrElse arc.targetNode Is tgt Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function pConnect(ByVal p As PNMLRefOrPlace, ByVal tgt As PNMLNode, ByVal arcType As String) As IPNMLSelection
        Dim result As IPNMLSelection = New PNMLSelection(p.Container)
        ' Nodes in different containers are joined only when the target is in a subnet; otherwise
        ' the selection comes back empty.
        If p.Container IsNot tgt.Container Then
            If TypeOf tgt.Container Is PNMLSubNet Then
                Dim page As PNMLPage = CType(tgt.Container, PNMLSubNet).Container
                ' The recursive call links p to the subnet's page and yields its page arc. The
                ' arc's pin is then linked to the target, and only the page arc is added to the
                ' result.
                Dim pageArc As PNMLPagePlaceArc = pConnect(p, page, arcType).ArcsVirtual.One
                If pageArc IsNot Nothing Then
                    pConnect(pageArc.Pin, tgt, arcType)
                    result.Add(pageArc)
                End If
            End If
        ElseIf TypeOf tgt Is PNMLRefOrPlace Then
            If Not p.MyPlace.IsStore AndAlso Not CType(tgt, PNMLRefOrPlace).MyPlace.IsStore Then
                ' Convert.ToInt32 rounds halves to even. For example, places at (10, 20) and (30,
                ' 41) give (20, 30), because 30.5 rounds to 30.
                Dim position As New Point(Convert.ToInt32((p.cX + tgt.cX) / 2), Convert.ToInt32((p.cY + tgt.cY) / 2))
                Dim transition As New PNMLTransition(False, position, PNMLNode.DefaultSize, p.Container)
                result.Add(transition)
                result.AddRange(pConnect(p, transition, PNMLTransPlaceArc.OppositeFullType(arcType)))
                result.AddRange(pConnect(CType(tgt, PNMLRefOrPlace), transition, arcType))
            End If
        ElseIf TypeOf tgt Is PNMLTransition Then
            Dim arc As New PNMLTransPlaceArc(arcType, CType(tgt, PNMLTransition), p)
            result.Add(arc)
        ElseIf TypeOf tgt Is PNMLPage Then
            Dim done As Boolean
            Dim page As PNMLPage = CType(tgt, PNMLPage)
            Dim refPlace As PNMLReferencePlace
            Dim position As New Point(p.cX - page.cX, p.cY - page.cY)
            refPlace = New PNMLReferencePlace(position, PNMLRefOrPlace.DefaultSize, p, page.net)
            done = False
            ' Each overlap shifts the reference place by (10, 10) and forces another full pass, so
            ' the loop ends only when it overlaps no node on the page.
            Do While Not done
                done = True
                For Each node As PNMLNode In page.net.Nodes
                    If node IsNot refPlace Then
                        If node.Bounds.IntersectsWith(refPlace.Bounds) Then
                            refPlace.Offset(10, 10)
                            done = False
                        End If
                    End If
                Next
            Loop
            result.Add(refPlace.Arc)
        End If
        Return result
    End Function

    Private Function tConnect(ByVal src As PNMLProcess, ByVal tgt As PNMLNode, ByVal arcType As String) As IPNMLSelection
        If TypeOf tgt Is PNMLRefOrPlace Then
            ' For a place target the roles swap, with the place first, and the arc type stays the
            ' same.
            Return pConnect(CType(tgt, PNMLRefOrPlace), src, arcType)
        End If
        Dim position As New Point(Convert.ToInt32((src.cX + tgt.cX) / 2), Convert.ToInt32((src.cY + tgt.cY) / 2))
        Dim place As New PNMLPlace(False, DefaultConfiguration.Features.NewPlacesAreCaseSensitive.Value, position, PNMLRefOrPlace.DefaultSize, src.Container)
        Dim result As IPNMLSelection = New PNMLSelection(place.Container)
        result.Add(place)
        result.AddRange(pConnect(place, src, PNMLTransPlaceArc.OppositeFullType(arcType)))
        result.AddRange(pConnect(place, tgt, arcType))
        Return result
    End Function

    Public Function Connect(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode, ByVal arcType As String) As IPNMLSelection
        If TypeOf n1 Is PNMLRefOrPlace Then
            Return pConnect(CType(n1, PNMLRefOrPlace), n2, arcType)
        End If
        If TypeOf n1 Is PNMLProcess Then
            Return tConnect(CType(n1, PNMLProcess), n2, arcType)
        End If
        Return New PNMLSelection(n1.Container)
    End Function

    ''' <summary>
    ''' The type follows the role of the second node. Traced through tConnect, process to place
    ''' gives an "outflow" arc on the place, and place to process gives an "inflow" arc.
    ''' </summary>
    Public Function Connect(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As IPNMLSelection
        If TypeOf n2 Is PNMLRefOrPlace Then
            Return Connect(n1, n2, "outflow")
        End If
        Return Connect(n1, n2, "inflow")
    End Function

End Module
End Namespace
