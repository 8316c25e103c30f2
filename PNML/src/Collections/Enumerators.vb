' Declares strongly typed enumeration contracts, with one Enumerable/Enumerator pair per element
' type (points, ref-or-places, places, reference places, transitions, arcs, tasks, roles, markings
' and times) in place of generic IEnumerable(Of T). Each Enumerable hands out only its matching
' Enumerator. That Enumerator mirrors IEnumerator's MoveNext, Current and Reset, where MoveNext
' advances before Current is read. Visual Basic's For Each accepts a type whose GetEnumerator
' returns something with MoveNext and Current, so these types can be looped over directly. IPoints
' builds an ordered, editable point list on the point enumerator.
Imports System.Drawing
Namespace PNML.Collections
Public Interface IPointEnumerable
    Function GetEnumerator() As IPointEnumerator
End Interface
Public Interface IPointEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As Point
    Sub Reset()
End Interface
''' <summary>
''' Point is the System.Drawing structure with Integer coordinates, which is why Offset takes
''' Integer deltas. Insert and RemoveAt address elements by position, so the list keeps an order.
''' </summary>
Public Interface IPoints
    Inherits IPointEnumerable
    Sub Clear()
    Sub Add(ByVal value As Point)
    Sub Remove(ByVal value As Point)
    Function Contains(ByVal value As Point) As Boolean
    Sub AddRange(ByVal items As IPoints)
    ''' <summary>
    ''' Clone and Reversed return the concrete Points class rather than IPoints, so every
    ''' implementer is tied to that class.
    ''' </summary>
    Function Clone() As Points
    Function Reversed() As Points
    Sub Offset(ByVal x As Integer, ByVal y As Integer)
    Function Count() As Integer
    Sub Insert(ByVal index As Integer, ByVal p As Point)
    Sub RemoveAt(ByVal index As Integer)
End Interface

Public Interface IPNMLRefOrPlaceEnumerable
    Function GetEnumerator() As IPNMLRefOrPlaceEnumerator
End Interface
Public Interface IPNMLRefOrPlaceEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLRefOrPlace
    Sub Reset()
End Interface

Public Interface IPNMLPlaceEnumerable
    Function GetEnumerator() As IPNMLPlaceEnumerator
End Interface
Public Interface IPNMLPlaceEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLPlace
    Sub Reset()
End Interface

Public Interface IPNMLReferencePlaceEnumerable
    Function GetEnumerator() As IPNMLReferencePlaceEnumerator
End Interface
Public Interface IPNMLReferencePlaceEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLReferencePlace
    Sub Reset()
End Interface

Public Interface IPNMLTransitionEnumerable
    Function GetEnumerator() As IPNMLTransitionEnumerator
End Interface
Public Interface IPNMLTransitionEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLTransition
    Sub Reset()
End Interface

Public Interface IPNMLTransPlaceArcEnumerable
    Function GetEnumerator() As IPNMLTransPlaceArcEnumerator
End Interface
Public Interface IPNMLTransPlaceArcEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLTransPlaceArc
    Sub Reset()
End Interface

Public Interface IPNMLTaskEnumerable
    Function GetEnumerator() As IPNMLTaskEnumerator
End Interface
Public Interface IPNMLTaskEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLTask
    Sub Reset()
End Interface

Public Interface IPNMLRoleEnumerable
    Function GetEnumerator() As IPNMLRoleEnumerator
End Interface
Public Interface IPNMLRoleEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLRole
    Sub Reset()
End Interface

Public Interface IPNMLPlaceMarkingEnumerable
    Function GetEnumerator() As IPNMLPlaceMarkingEnumerator
End Interface
Public Interface IPNMLPlaceMarkingEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As PNMLPlaceMarking
    Sub Reset()
End Interface

''' <summary>
''' Current is a Double here, so times are enumerated as plain numbers rather than PNML objects.
''' </summary>
Public Interface IPNMLTimeEnumerator
    Function MoveNext() As Boolean
    ReadOnly Property Current() As Double
    Sub Reset()
End Interface
Public Interface IPNMLTimeEnumerable
    Function GetEnumerator() As IPNMLTimeEnumerator
End Interface

End Namespace
