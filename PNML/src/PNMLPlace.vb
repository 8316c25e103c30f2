' Models an actual place, or a store when IsStore is set, which holds no tokens. The marking is
' not kept in the object; it is looked up per place in the document's game state, so reading
' Marking, deleting or copying needs a Document. Changing IsStore retypes every arc attached
' directly or through references, may clear case sensitivity, and empties a store's marking.
' Changing case sensitivity makes the adjacent transitions re-check their constraints. CapacityFor
' uses the dereferenced bags inherited from PNMLRefOrPlace to find a single-transition loop.
Option Explicit On
Option Strict On

Namespace PNML
Public NotInheritable Class PNMLPlace
    Inherits PNMLRefOrPlace


#Region "Semantic attributes"
    Private _isStore As Boolean ' store: no tokens, just a temporary set (or possibly nothing)
    Private _isCaseSensitive As Boolean
#End Region


#Region "Computed attributes, read-only"
    Public Overrides ReadOnly Property kind() As String
        Get
            ' The kind string follows IsStore, so it changes when a place is turned into a store
            ' and back again.
            If IsStore Then Return "store" Else Return "place"
        End Get
    End Property
#End Region


    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "pl"
        End Get
    End Property


#Region "Semantic properties"
    Public Property IsStore() As Boolean
        Get
            Return _isStore
        End Get
        Set(ByVal Value As Boolean)
            ' Returning early on an unchanged value means no arcs are retyped and the marking is
            ' left alone.
            If _isStore = Value Then Return
            ' The field is set before the arcs are updated, so ArcType below already gives the new
            ' type: "" for a store, "outflow" otherwise.
            _isStore = Value

            ' update arcs
            For Each arc As PNMLTransPlaceArc In ConnectingArcsInclRefs
                ' ConnectingArcsInclRefs also holds arcs attached to references that point here,
                ' so those arcs are retyped as well.
                arc.SetFullType(ArcType)
            Next arc

            If Not CanHaveCase Then IsCaseSensitive = False

            If Not CanHaveTokens Then
                ' A store cannot hold tokens, so its marking in the game state is emptied when it
                ' becomes one.
                Marking.Clear()
            End If
        End Set
    End Property

    Public ReadOnly Property CanHaveCase() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property IsCaseSensitive() As Boolean
        Get
            Return _isCaseSensitive
        End Get
        Set(ByVal Value As Boolean)
            ' store does not have case
            Dim b As Boolean
            ' b is the value that takes effect: true only when true is requested and CanHaveCase
            ' allows it.
            If Not Value OrElse Not CanHaveCase Then
                b = False
            Else
                b = True
            End If

            If b = IsCaseSensitive Then Return
            _isCaseSensitive = Value

            ' Virtual arcs are included, so transitions reached through reference nodes are also
            ' made to re-check their constraints.
            For Each arc As PNMLArc In ConnectingArcsWithVirtual
                For Each node As PNMLNode In New PNMLNode() {arc.sourceNode, arc.targetNode}
                    If TypeOf node Is PNMLTransition Then
                        ' Only transition ends are checked, because the case setting can affect
                        ' what the transition's constraints allow.
                        DirectCast(node, PNMLTransition).EnforceConstraints()
                    End If
                Next node
            Next arc
        End Set
    End Property

    Public ReadOnly Property CanHaveTokens() As Boolean
        Get
            Return Not IsStore
        End Get
    End Property
#End Region


#Region "Dynamic semantic properties"
    Public ReadOnly Property Marking() As IPNMLTokenBag
        Get
            ' The marking lives in the document's game state, keyed by this place. A place without
            ' a Document cannot give a marking.
            Return Me.Document.GameState.PlaceMarking.Item(Me)
        End Get
    End Property
#End Region


#Region "Construction"
    Public Sub New( _
            ByVal isStore As Boolean, _
            ByVal isCaseSensitive As Boolean, _
            ByVal center As System.Drawing.Point, _
            ByVal size As System.Drawing.Size, _
            ByVal parent As PNMLNet _
           )
        MyBase.New(center, size, parent)
        ' The base constructor runs first, so the node belongs to its net before IsStore runs.
        ' Setting IsStore to true retypes arcs and clears the marking in the document.
        Me.IsStore = isStore
        Me.IsCaseSensitive = isCaseSensitive
    End Sub

    Public Sub New( _
            ByVal isStore As Boolean, _
            ByVal isCaseSensitive As Boolean, _
            ByVal center As System.Drawing.Point, _
            ByVal size As System.Drawing.Size, _
            ByVal parent As PNMLNet, _
            ByVal id As String _
           )
        MyBase.New(center, size, parent, id)
        Me.IsStore = isStore
        Me.IsCaseSensitive = isCaseSensitive
    End Sub

    Public Overrides Sub Delete()
        ' delete the marking, making sure the transactions are logged
        If Document IsNot Nothing Then
            ' The marking is emptied while the place is still in the document, before the base
            ' deletion removes it.
            Document.GameState.PlaceMarking.Item(Me).Clear()
        End If

        MyBase.Delete()
    End Sub
#End Region


    Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
        visitor.visitPlace(Me)
    End Sub

    Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As Collections.PNMLNetElementBijection)
        ' The bijection keeps copying idempotent: nothing is done when this place has already been
        ' copied, or when it is itself a copy made in this pass.
        If old2new.Of(Me) IsNot Nothing Then
            Return
        ElseIf old2new.Original(Me) IsNot Nothing Then
            Return
        End If

        Dim copy As New PNMLPlace(IsStore, IsCaseSensitive, Center, Dimension, net)
        ' The mapping is recorded right after the copy is built, so later lookups during the same
        ' copy pass find it.
        old2new.SetOf(Me, copy)
        copy.Dimension = Dimension
        copy.Name = Name
        copy.Description = Description
        ' AddBag puts this place's tokens into the copy's marking in the copy's document.
        copy.Document.GameState.PlaceMarking.Item(copy).AddBag(Document.GameState.PlaceMarking.Item(Me)) ' copy clones anyway
    End Sub


    Public ReadOnly Property CapacityFor() As PNMLTransition
        Get
            ' Only a plain place qualifies: any inhibitor or reset arc, or any reference pointing
            ' here, rules it out.
            If Not ConnectingArcsFor("inhibitor").IsEmpty OrElse Not ConnectingArcsFor("reset").IsEmpty OrElse Not ReferringRefs.isEmpty Then
                Return Nothing
            End If

            Dim result As PNMLTransition = Nothing
            Dim preBag As Collections.IPNMLTransitionBagRO = PreDerefBag
            For Each transition As PNMLTransition In preBag
                ' Each transition in the pre bag must have weight exactly 1.
                If preBag.Count(transition) <> 1 Then
                    Return Nothing
                End If

                ' A second transition in the pre bag makes the result Nothing.
                If result IsNot Nothing Then Return Nothing

                Dim postBag As Collections.IPNMLTransitionBagRO = PostDerefBag
                For Each transition2 As PNMLTransition In postBag
                    ' The post bag must contain only the same transition, with weight 1. For
                    ' example, one outflow and one inflow arc of weight 1 to transition t give t.
                    ' An empty pre or post bag gives Nothing.
                    If transition2 IsNot transition Then Return Nothing
                    If postBag.Count(transition2) <> 1 Then Return Nothing

                    If result IsNot Nothing Then Return Nothing

                    result = transition2
                Next transition2
            Next transition

            Return result
        End Get
    End Property


    Public Overrides ReadOnly Property MyPlace() As PNMLPlace
        Get
            Return Me
        End Get
    End Property

    Public Overrides Function CanChangeAdjacentArcTypeTo(ByVal arcType As String) As Boolean
        ' A change is allowed only when the arc type's store-ness matches this place's IsStore.
        Return IsStore = PNMLTransPlaceArc.IsStoreType(arcType)
    End Function

    Public Overrides ReadOnly Property ArcType() As String
        Get
            ' This is the type the IsStore setter gives to every attached arc.
            If IsStore Then Return "" Else Return "outflow"
        End Get
    End Property
End Class
End Namespace
