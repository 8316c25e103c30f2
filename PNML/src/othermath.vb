' Interfaces for maps from arbitrary keys to doubles, with a default value and element-wise
' combination, and for maps from arcs to drawing points, together with the delegate that combines
' two doubles.
Option Strict On
Option Explicit On


Namespace PNML
    Public Interface IMap2Double
        ReadOnly Property DefaultValue() As Double
        ReadOnly Property Clone() As IMap2Double
        ''' <summary>
        ''' Applies op to the values of this map and map for each key, producing a new map; for
        ''' example, a subtraction delegate gives the difference of two maps.
        ''' </summary>
        Function ElementWise( _
                        ByVal op As DoubleOperationDelegate, _
                        ByVal map As IMap2Double _
                    ) As IMap2Double
        ReadOnly Property Domain() As System.Collections.IEnumerable
        Default Property Item(ByVal orig As Object) As Double
    End Interface

    Public Interface IPNMLArc2Point
        ReadOnly Property Clone() As IPNMLArc2Point
        ReadOnly Property Domain() As System.Collections.IEnumerable
        Default Property Item(ByVal orig As PNMLArc) As System.Drawing.Point
    End Interface

    Public Delegate Function DoubleOperationDelegate( _
                            ByVal x As Double, ByVal y As Double _
                        ) As Double
End Namespace
