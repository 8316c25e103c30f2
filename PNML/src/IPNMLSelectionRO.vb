' Read-only view of a selection of elements within one net, treated as a net-element collection
' with geometry added. Queries that narrow, filter or grow the selection return a separate
' IPNMLSelection value. The shadowed typed properties hand out countable read-only views for each
' kind of element, so callers can count and iterate without casting.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports PNML.Collections

Namespace PNML

    ''' <summary>
    ''' Supplies the current selection on demand instead of passing a fixed one.
    ''' </summary>
    Public Delegate Function IPNMLSelectionProvider() As IPNMLSelection


    Public Interface IPNMLSelectionRO
        Inherits IPNMLNetElements

        ReadOnly Property Net() As PNML.PNMLNet

        ''' <summary>
        ''' CloneTo takes a target net, while Clone does not; both return a mutable IPNMLSelection.
        ''' </summary>
        Overloads Function CloneTo(ByVal net As PNMLNet) As IPNMLSelection
        Overloads Function Clone() As IPNMLSelection
        ''' <summary>
        ''' Filters with the given predicate and returns the result as a separate selection.
        ''' </summary>
        Function OnlyRW(ByVal crit As PNMLNetElementPredicate) As IPNMLSelection
        Function Except(ByVal sel As IPNMLSelectionRO) As IPNMLSelection
        ''' <summary>
        ''' Gives the selection as a PNMLDocument of its own.
        ''' </summary>
        ReadOnly Property AsDocument() As PNMLDocument


        Property Center() As Point

        ReadOnly Property HasPosition() As Boolean

        ''' <summary>
        ''' BoundingBoxMargined is a second rectangle next to BoundingBox, for callers that need the
        ''' box with a margin.
        ''' </summary>
        ReadOnly Property BoundingBox() As Rectangle
        ReadOnly Property BoundingBoxMargined() As Rectangle
        Function Above(ByVal d As Integer) As IPNMLSelection
        Function Below(ByVal d As Integer) As IPNMLSelection
        Function LeftOf(ByVal d As Integer) As IPNMLSelection
        Function RightOf(ByVal d As Integer) As IPNMLSelection

        ReadOnly Property WithEndPoints() As IPNMLSelection
        ReadOnly Property ConnectingArcsWithVirtual() As IPNMLSelection

        ReadOnly Property IsResizable() As Boolean


#Region "as collections"

        ' redeclarations to get more specialized return types


        Shadows ReadOnly Property Nodes() As IPNMLNodesCountableRO

        ''' <summary>
        ''' These properties narrow the inherited results to countable read-only interfaces, so a
        ''' Count call needs no cast.
        ''' </summary>
        Shadows ReadOnly Property ArcsWithVirtual() As IPNMLArcsCountableRO

        Shadows ReadOnly Property ArcsVirtual() As IPNMLPagePlaceArcsCountableRO

        Shadows ReadOnly Property NodesThenArcsWithVirtual() As IPNMLNetElementsCountableRO

        Shadows ReadOnly Property Transitions() As IPNMLTransitionsCountableRO

        Shadows ReadOnly Property RefOrPlaces() As IPNMLRefOrPlacesCountableRO

        Shadows ReadOnly Property Pins() As IPNMLReferencePlacesCountableRO

        Shadows ReadOnly Property Places() As IPNMLPlacesCountableRO

        Shadows ReadOnly Property Pages() As IPNMLPagesCountableRO

        Shadows ReadOnly Property Arcs() As IPNMLTransPlaceArcsCountableRO

        Overloads Function ToString() As String
#End Region

    End Interface

End Namespace
