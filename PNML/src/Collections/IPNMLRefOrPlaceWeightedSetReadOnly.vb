Option Strict On
Option Explicit On

Imports PNMLUtilities
Namespace PNML.Collections

    ''' <summary>
    ''' To be implemented as read-only version of 
    ''' PNMLRefOrPlaceWeightedSet
    ''' </summary>
    ''' <remarks>
    ''' Implemented within colln hierarcy, already
    ''' <see cref="PNMLRefOrPlaceColln.ReadOnlyPNMLRefOrPlaceWeightedSet"></see>
    ''' </remarks>
    Public Interface IPNMLRefOrPlaceWeightedSetReadOnly
        Inherits IPNMLRefOrPlaceEnumerable

        Function IsEmpty() As Boolean
        ReadOnly Property TotalWeight() As Double
        ''' <summary>
        ''' Parameterised property: each read draws a random member, so repeated reads may differ
        ''' and depend on the generator passed in.
        ''' </summary>
        ReadOnly Property [Any](ByVal gen As IUniform01RandomGenerator) As PNMLRefOrPlace


    End Interface

End Namespace
