' Reference nodes stand on a page for another reference or place. Each keeps its direct target
' (Ref), the whole chain down to the actual place (RecRef), and a virtual page-place arc. Name and
' description are read from and written to the actual place. Creating a reference registers it
' down the chain through OnAddedRef, and deleting it undoes that through OnDeleteRef. Copying
' either builds a new reference to the copied or reused target, or turns the reference into a
' separate place.
Option Explicit On
Option Strict On

Namespace PNML
Public Class PNMLReferencePlace
    Inherits PNMLRefOrPlace

#Region "Computed attributes, read-only"
    Public Overrides ReadOnly Property kind() As String
        Get
            Return "pin"
        End Get
    End Property
#End Region


    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "pn"
        End Get
    End Property


#Region "Construction"
    ''' <summary>Create a new Place reference node. The "size" determines only the simulator's graphical display.</summary>
    Public Sub New(ByVal center As System.Drawing.Point, ByVal size As System.Drawing.Size, ByVal refOrPlace As PNMLRefOrPlace, ByVal parent As PNMLNet)
        MyBase.New(center, size, parent)

        _ref = refOrPlace
        _virtualArc = New PNMLPagePlaceArc(Me)

        ' The chain is Ref followed by Ref's own chain. For example, with p ← r1 ← r2, r2's chain
        ' is {r1, p}.
        _recRef.Add(refOrPlace)
        If TypeOf Ref Is PNMLReferencePlace Then
            _recRef.AddRange(DirectCast(Ref, PNMLReferencePlace).RecRef)
        End If

        ' Registration comes last, once the chain is complete, so the target and every node below
        ' it can record this reference and its arcs.
        Ref.OnAddedRef(Me)
    End Sub

    Public Sub New(ByVal center As System.Drawing.Point, ByVal size As System.Drawing.Size, ByVal refOrPlace As PNMLRefOrPlace, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)

        _ref = refOrPlace
        _virtualArc = New PNMLPagePlaceArc(Me)

        _recRef.Add(refOrPlace)
        If TypeOf Ref Is PNMLReferencePlace Then
            _recRef.AddRange(DirectCast(Ref, PNMLReferencePlace).RecRef)
        End If

        Ref.OnAddedRef(Me)
    End Sub

    Public Overrides Sub Delete()
        ' A Static local is kept per instance here, so a nested or repeated Delete on the same
        ' node does nothing.
        Static Trace As Boolean = False
        If Trace Then Return
        Trace = True

        ' The reference is unregistered while Ref and the chain are still set, because OnDeleteRef
        ' walks them and reads this node's caches.
        Ref.OnDeleteRef(Me)

        _recRef.Clear()

        Arc.Delete()
        MyBase.Delete()
    End Sub
#End Region


#Region "Implementation"
    Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
        visitor.visitReferencePlace(Me)
    End Sub

    Public Overrides Function CanChangeAdjacentArcTypeTo(ByVal arcType As String) As Boolean
        ' The check is made against the reference that points straight at the place, not against
        ' this node.
        Dim lR As PNMLReferencePlace = LastRef

        If lR.MyPlace.IsStore <> PNMLTransPlaceArc.IsStoreType(arcType) Then
            Return False
        ElseIf Not PNMLTransPlaceArc.CanCombineTypes(arcType, lR.ArcType) Then
            Dim lRCA As Collections.IPNMLTransPlaceArcsRO = lR.ConnectingArcsInclRefs
            If Not lRCA.IsEmpty AndAlso Not lRCA.IsSingleton Then Return False
        End If

        Return True
    End Function

    Public Overrides ReadOnly Property ArcType() As String
        Get
            ' The virtual arc carries this node's arc type.
            Return _virtualArc.FullType
        End Get
    End Property

    Public Overrides ReadOnly Property MyPlace() As PNMLPlace
        Get
            If Ref Is Nothing Then Return Nothing
            Return Ref.MyPlace
        End Get
    End Property

    Public ReadOnly Property LastRef() As PNMLReferencePlace
        Get
            If Ref Is Nothing Then Return Nothing
            If TypeOf Ref Is PNMLReferencePlace Then
                ' The chain is followed recursively until a reference whose Ref is a place. With p
                ' ← r1 ← r2, r2.LastRef gives r1.
                Return DirectCast(Ref, PNMLReferencePlace).LastRef
            Else
                Return Me
            End If
        End Get
    End Property


    Private _recRef As New Collections.PNMLRefOrPlaces()


    ' References
    Private _ref As PNMLRefOrPlace
    Private _virtualArc As PNMLPagePlaceArc

    Public Overrides Property Name() As String
        Get
            ' Names are stored only on the place, so renaming any reference renames the place and
            ' every other reference to it.
            Return MyPlace.Name
        End Get
        Set(ByVal value As String)
            MyPlace.Name = value
        End Set
    End Property

    Public Overrides Property Description() As String
        Get
            Return MyPlace.Description
        End Get
        Set(ByVal value As String)
            MyPlace.Description = value
        End Set
    End Property

    Public ReadOnly Property Arc() As PNMLPagePlaceArc
        Get
            Return _virtualArc
        End Get
    End Property

    Public ReadOnly Property RecRef() As Collections.IPNMLRefOrPlacesRO
        Get
            Return _recRef
        End Get
    End Property

    Public ReadOnly Property Ref() As PNMLRefOrPlace
        Get
            Return _ref
        End Get
    End Property
#End Region


#Region "Copy node"
    Public Overrides Sub CopyToUsing( _
            ByVal net As PNMLNet, ByVal old2new As Collections.PNMLNetElementBijection _
           )
        ' avoid infinite regress
        If old2new.Of(Me) IsNot Nothing Then Return
        If old2new.Original(Me) IsNot Nothing Then Return

        ' copy referred node, provided that the RefersTo chain ends in current network
        Dim referred As PNMLRefOrPlace
        Try
            ' The node stays a reference only when both the target net and this node's container
            ' are subnets, and Ref lies in the net that holds this subnet's page. Otherwise it is
            ' copied as a separate place with the place's flags and marking.
            If Not (TypeOf net Is PNMLSubNet AndAlso _
                    TypeOf Container Is PNMLSubNet AndAlso _
                    Ref.Container Is DirectCast(Container, PNMLSubNet).Container.Container) _
              Then
                Dim copy As New PNMLPlace(MyPlace.IsStore, MyPlace.IsCaseSensitive, Center, Dimension, net)
                old2new.SetOf(Me, copy)

                copy.Name = Name
                copy.Description = Description
                copy.Document.GameState.PlaceMarking.Item(copy).AddBag(Me.MyPlace.Marking) ' copy clones anyway
                Return
            End If
        Catch e As Exception
            ' If any part of the check fails, no copy is made.
            Return
        End Try

        ' The target is the copy of Ref if one has been made. When copying into this same
        ' container, the original Ref is used.
        referred = CType(old2new.Of(Ref), PNMLRefOrPlace)
        If referred Is Nothing AndAlso net Is Container Then referred = Ref

        ' With no target to point at, the reference becomes a separate place.
        If referred Is Nothing Then
            Dim copy As New PNMLPlace(MyPlace.IsStore, MyPlace.IsCaseSensitive, Center, Dimension, net)
            old2new.SetOf(Me, copy)

            copy.Name = Name
            copy.Description = Description
            copy.Document.GameState.PlaceMarking.Item(copy).AddBag(Me.MyPlace.Marking) ' copy clones anyway
            Return
        End If

        ' record the copied part of the ref chain and the arc connected to the last element
        Dim copyR As New PNMLReferencePlace(Center, Dimension, referred, net)
        old2new.SetOf(Me, copyR)

        copyR.Name = Name
        copyR.Description = Description
        ' The virtual arc's content is carried over through the same bijection.
        _virtualArc.CopyContentTo(old2new)
    End Sub
#End Region

End Class
End Namespace
