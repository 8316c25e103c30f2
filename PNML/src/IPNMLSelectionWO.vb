' Write-side geometry operations on a selection: shifting by an offset, and scaling about a center
' with separate factors for x and y.
Imports System.Drawing


Namespace PNML

    Public Interface IPNMLSelectionWO

        Sub Offset(ByVal dxy As Point)
        Sub Scale(ByVal center As Point, ByVal factor As PointF)

    End Interface

End Namespace
