' Page node that owns a subnet of its own; the subnet is created with the page, deleted before it
' and copied with it. The page's input and output arcs are not stored but derived on each read
' from the subnet's reference places, chosen by their arc type. IsPlaceXor tests whether the
' subnet has the shape of one core place with single-token transitions around it.
Imports System.Drawing

Namespace PNML
''' <summary>
''' PNML <page> element. Has a name, signal type, simple window bounds and 
''' an implementation of PNMLSubNet for its contents.
''' </summary>
Public NotInheritable Class PNMLPage : Inherits PNMLProcess
    ' not overridable by the extension, e.g. cannot re-define as a pt.subnet extension
    Public Overrides ReadOnly Property kind() As String
        Get
            return "subprocess"
        End Get
    End Property
    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            return "pg"
        End Get
    End Property

    Public ReadOnly Property net() As PNMLSubNet
        Get
            Return _net
        End Get
    End Property

    Public Sub New(ByVal center As Point, size As Size, parent As PNMLNet)
        MyBase.New(center,size,parent)
        ' The subnet's constructor already writes itself into _net, so this assignment stores the
        ' same object again.
        _net = new PNMLSubnetInPage(Me)
    End Sub

    Public Sub New(ByVal center As Point, size As Size, parent As PNMLNet, ByVal id As String, ByVal subid As String)
        MyBase.New(center,size,parent,id)
        ' An empty subid selects the subnet constructor that is not given an id.
        If subid = "" Then
            _net = new PNMLSubnetInPage(Me)
        Else
            _net = new PNMLSubnetInPage(Me,subid)
        End If
    End Sub

    Public Overrides Sub Delete()
        ' The subnet is deleted first, and the inherited deletion of this page runs afterwards.
        net.Delete()
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Private and nested, so only PNMLPage can create one; both constructors set the page's
    ''' private _net to the new subnet.
    ''' </summary>
    Private Class PNMLSubnetInPage : Inherits PNMLSubNet
        Public Sub New(page As PNMLPage)
            MyBase.New(page)
            page._net = Me
        End Sub
        Public Sub New(page As PNMLPage, id As String)
            MyBase.New(page, id)
            page._net = Me
        End Sub
    End Class
    Private _net As PNMLSubNet

    Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
        visitor.VisitPage(Me)
    End Sub

    Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As Collections.PNMLNetElementBijection)
        ' Skips a page already copied in this mapping, or one that is itself a copy, so a page is
        ' copied at most once per mapping.
        If old2new.Of(Me) IsNot Nothing OrElse old2new.Original(Me) IsNot Nothing Then Exit Sub
        ' The copy is made through the constructor without an id. Its mapping entry is set before
        ' the subnet is copied, so the subnet's contents can look up the new page.
        Dim newNode As PNMLPage = New PNMLPage(Center, Dimension, net)
        old2new.SetOf(Me, newNode)
        newNode.Name = Name
        newNode.Description = Description
        Me.net.CopyToUsing(newNode.net, old2new)
    End Sub
    ''' <summary>
    ''' Includes virtual arcs through page references
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property InputArcsWithVirtual() As Collections.IPNMLArcsCountableRO
        Get
            ' Collects the arc of each reference place whose ArcType is inflow or biflow, so a
            ' biflow arc appears both here and in OutputArcsWithVirtual.
            Dim res As New Collections.PNMLArcs()
            Dim refPlace As PNMLReferencePlace
            Dim refPlaceEn As Collections.IPNMLReferencePlaceEnumerator = net.refPlace.GetEnumerator()
            While refPlaceEn.MoveNext()
                refPlace = refPlaceEn.Current
                Select Case refPlace.ArcType
                    Case "inflow", "biflow"  ' bi-directional inputs also have outputs
                         res.Add(refPlace.Arc)
                End Select
            End While
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Includes virtual arcs through page references
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property OutputArcsWithVirtual() As Collections.IPNMLArcsCountableRO
        Get
            ' Picks outflow and biflow arcs into a new list on each read.
            Dim res As New Collections.PNMLArcs()
            Dim refPlace As PNMLReferencePlace
            Dim refPlaceEn As Collections.IPNMLReferencePlaceEnumerator = net.refPlace.GetEnumerator()
            While refPlaceEn.MoveNext()
                refPlace = refPlaceEn.Current
                Select Case refPlace.ArcType
                    Case "outflow", "biflow"  ' bi-directional inputs also have outputs
                         res.Add(refPlace.Arc)
                End Select
            End While
            Return res
        End Get
    End Property
    Public ReadOnly Property IsPlaceXor As Boolean
        Get
            ' Requires the SupportSubnetXors feature, then a subnet with no pages, at least one
            ' transition and exactly one place, the core place. Each transition is classed by the
            ' tokens its directed arcs consume and produce. A count of 0 and 1 makes it the single
            ' allowed target, 1 and 0 the single allowed source, and 1 and 1 is accepted. Any
            ' other count fails.
            If Not DefaultConfiguration.Features.SupportSubnetXors.Value Then Return False
            With Me.net
            If Not .page.IsEmpty Then Return False
            If .trans.IsEmpty Then Return False
            If Not .place.IsSingleton Then Return False
            Dim coreplace As PNMLPlace = .place.One
            Dim sourceRez As PNMLTransition = Nothing
            Dim targetRez As PNMLTransition = Nothing
            Dim coreplaceOuts As Integer = 0
            Dim coreplaceIns As Integer = 0
            Dim coreplaceInsEncountered As Integer
            Dim coreplaceOutsEncountered As Integer
            Dim handlingCoreplace As Boolean
            Dim trans As PNMLTransition
            Dim transEn As Collections.IPNMLTransitionEnumerator = .trans.GetEnumerator
            While transEn.MoveNext
                trans = transEn.Current
                coreplaceInsEncountered = 0
                coreplaceOutsEncountered = 0
                handlingCoreplace = False
                Dim arc As PNMLTransPlaceArc
                Dim arcEn As Collections.IPNMLTransPlaceArcEnumerator = trans.ConnectingArcs.GetEnumerator
                While arcEn.MoveNext
                    arc = arcEn.Current
                    ' Counts sum over every directed arc of the transition, whether it touches the
                    ' core place or a reference place; a non-directed arc is accepted only on a
                    ' reference place.
                    If PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType) Then
                        ' A single arc may move at most one token in total, so an arc that
                        ' consumes 1 and produces 1 fails.
                        If arc.NrTokensConsumed + arc.NrTokensProduced > 1 Then Return False 'fail
                        coreplaceInsEncountered += arc.NrTokensConsumed
                        coreplaceOutsEncountered += arc.NrTokensProduced
                        If arc.placeNode is coreplace Then
                            If handlingCoreplace Then Return False 'fail: can't handle doubly connected coreplace
                            handlingCoreplace = True
                            ' Adds the counts gathered on this transition so far, from the arcs
                            ' enumerated up to and including the core-place arc.
                            coreplaceIns += coreplaceInsEncountered
                            coreplaceOuts += coreplaceOutsEncountered
                        Else
                            If Not TypeOf arc.placeNode Is PNMLReferencePlace Then Return False 'fail: can't handle not-pro incident to another place (any ref) 
                        End If
                    Else
                        If Not TypeOf arc.placeNode Is PNMLReferencePlace Then Return False 'fail: can't handle not-pro incident to a non-ref place
                    End If
                End While
                Select Case coreplaceInsEncountered
                    Case 0
                        Select Case coreplaceOutsEncountered
                            Case 1
                                If targetRez Is Nothing Then 
                                    targetRez = trans
                                Else
                                    Return false
                                End If
                            Case Else
                                Return false
                        End Select
                        
                    Case 1
                        Select Case coreplaceOutsEncountered
                            Case 0
                                If sourceRez Is Nothing Then 
                                    sourceRez = trans
                                Else 
                                    Return false
                                End If
                            Case 1
                            Case Else
                                Return false
                        End Select
                    Case Else
                        Return false
                End Select
            End While
            ' The core place needs at least one outgoing and one incoming token overall; with more
            ' than one, a transition already marked as target or source makes the test fail.
            Select Case coreplaceOuts
                Case 0
                    Return False
                Case 1
                Case Else
                    If targetRez IsNot Nothing Then Return false
            End Select
            Select Case coreplaceIns
                Case 0
                    Return False
                Case 1
                Case Else
                    If sourceRez IsNot Nothing Then Return false
            End Select
            ' Finally, every reference place of the subnet must have at least one connecting arc.
            Dim refplace As PNMLReferencePlace
            Dim refplaceEn As Collections.IPNMLReferencePlaceEnumerator = .refPlace.GetEnumerator
            While refPlaceEn.MoveNext
                refplace = refPlaceEn.Current
                If refplace.ConnectingArcs.IsEmpty Then Return False
            End While
            Return True
            End With
        End Get
    End Property
End Class
End Namespace
