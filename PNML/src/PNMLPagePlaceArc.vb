Namespace PNML
''' <summary>
''' A "virtual arc" is used to connect a process with a place through a page component (interface place)
''' More specifically between an inner and outer place via a p/t channel. There must be at least one inner and
''' one outer arc to make the p/t channel work.
''' </summary>
Public Class PNMLPagePlaceArc : Inherits PNMLProcessPlaceArc

    Private _pin As PNMLReferencePlace    ' the interface place

    Public Overrides ReadOnly Property kind() As String
        Get
            return FullType+" arc"
        End Get
    End Property
    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "va"
        End Get
    End Property

    Public Sub New(ByVal pin As PNMLReferencePlace)
        ' Belongs to the net that holds the page whose subnet contains the pin.
        MyBase.New(CType(pin.Container, PNMLSubnet).Container.Container)
        _pin = pin
        ' Registers with both ends at once, so the pin's Ref must already be set.
        placeNode.OnAddedVirtualArc(Me)
        processNode.OnAddedVirtualArc(Me)
    End Sub

    Public Overrides Sub Delete()
        ' A Static local in an instance method is kept per arc; it blocks reentry from _pin.Delete
        ' and is never reset, so later calls do nothing.
        Static deleting As Boolean = False
        If deleting Then Exit Sub
        deleting = True
        ' Both ends drop this arc before the pin is deleted.
        placeNode.OnDeletingVirtualArc(Me)
        processNode.OnDeletingVirtualArc(Me)
        _pin.Delete()
        MyBase.Delete()
    End Sub

    Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
        visitor.visitArc(Me)
    End Sub

    Public ReadOnly Property Pin() As PNMLReferencePlace
        Get
            Return _pin
        End Get
    End Property
    ''' <summary>
    ''' The combined type imposed on the page resulted from internally connected 
    ''' arcs. The type of the outer arc, now only represents the pagination flow.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property FullType() As String
        Get
            Dim res As String = ""
            Dim arc As PNMLTransPlaceArc
            Dim arcEn As Collections.IPNMLTransPlaceArcEnumerator = Pin.ConnectingArcsInclRefs.GetEnumerator
            While arcEn.MoveNext
                arc = arcEn.Current
                res = PNMLTransPlaceArc.CombinedTypes(res, arc.FullType)
            End While
            ' With no inner arcs the type comes from the outer place's ArcType.
            If res = "" Then res = placeNode.ArcType
            Return res
        End Get
    End Property
    Public Overrides ReadOnly Property processNode As PNMLProcess
        Get
            Return CType(_pin.Container, PNMLSubNet).Container
        End Get
    End Property

    Public Overrides ReadOnly Property placeNode As PNMLRefOrPlace
        Get
            Return _pin.Ref
        End Get
    End Property
    Public Overrides ReadOnly Property sourceNode As PNMLNode
        Get
            ' Outflow and biflow both have the page as source.
            If FullType = "inflow" Then
                Return placeNode
            Else
                Return processNode
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property targetNode As PNMLNode
        Get
            If FullType = "inflow" Then
                Return processNode
            Else
                Return placeNode
            End If
        End Get
    End Property
    Public Overloads Overrides ReadOnly Property NrTokensConsumed() As Integer
        Get
            ' Sums the tokens of the inner arcs, e.g. two inner arcs consuming 1 each give 2; no
            ' inner arcs give 0.
            Dim res As Integer = 0
            Dim parc As PNMLTransPlaceArc
            Dim aEn As Collections.IPNMLTransPlaceArcEnumerator = Pin.ConnectingArcsInclRefs.GetEnumerator()
            While aEn.MoveNext()
                parc = aEn.Current()
                res += parc.NrTokensConsumed
            End While
            Return res
        End Get
    End Property
    Public Overloads Overrides ReadOnly Property NrTokensProduced() As Integer
        Get
            Dim res As Integer = 0
            Dim parc As PNMLTransPlaceArc
            Dim aEn As Collections.IPNMLTransPlaceArcEnumerator = Pin.ConnectingArcsInclRefs.GetEnumerator()
            While aEn.MoveNext()
                parc = aEn.Current()
                res += parc.NrTokensProduced
            End While
            Return res
        End Get
    End Property
    Public ReadOnly Property IsConnectedInside() As Boolean
        Get
            Return Not Pin.ConnectingArcsInclRefs.IsEmpty
        End Get
    End Property
    Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As Collections.PNMLNetElementBijection)
        If old2new.Of(Me) IsNot Nothing OrElse old2new.Original(Me) IsNot Nothing Then Exit Sub
        ' Read before copying, because the steps below register Pin in old2new.
        Dim originalPlaceNode As PNMLNetElement = old2new.Of(Pin)
        ' Does nothing if the page is already mapped.
        processNode.CopyToUsing(net, old2new)
        Dim newProcessNode As PNMLPage = CType(old2new.Of(processNode), PNMLPage)
        Pin.CopyToUsing(newProcessNode.net, old2new)
        ' Inner arcs are copied here only when the page maps to itself and the pin had not been
        ' copied before.
        If originalPlaceNode Is Nothing AndAlso newProcessNode Is processNode Then
            ' copy connected arcs 
            with Pin.ConnectingArcs.GetEnumerator()
                While .MoveNext()
                    Dim tp As PNMLTransPlaceArc = .Current()
                    ' Registers each transition other than the pin as its own image, so it counts
                    ' as already copied when the arc is copied.
                    If tp.transNode IsNot Pin Then old2new.SetOf(tp.transNode, tp.transNode)
                    tp.CopyToUsing(newProcessNode.net, old2new)
                End While
            end with
        End If
    End Sub
    Public Overloads Sub CopyContentTo(ByVal old2new As Collections.PNMLNetElementBijection)
        ' assumes that the pin is already copied, starts with copying the page arc
        ' possessing the pin
        Dim arc As PNMLPagePlaceArc = CType(old2new.Of(_pin), PNMLReferencePlace).Arc
        old2new.SetOf(Me, arc)
        ' The copy gets a cloned support-point list rather than this arc's own list.
        arc.SupportPoints = Me.SupportPoints.Clone
    End Sub
End Class
End Namespace
