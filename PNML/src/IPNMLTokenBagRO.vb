' Read-only view of a bag of token contents, with size checks, a case-restricted sub-view, a
' random or fixed pick, a lookup by case, and a mutable copy.
Option Strict On
Option Explicit On

Namespace PNML

    Public Interface IPNMLTokenBagRO
        Inherits IPNMLTokenEnumerable

        ReadOnly Property Count() As Integer
        ReadOnly Property IsEmpty() As Boolean
        ''' <summary>
        ''' Returns another read-only bag holding only the tokens of tokenCase.
        ''' </summary>
        Function Cased(ByVal tokenCase As PNMLCase) As IPNMLTokenBagRO
        Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent
        Function One() As PNMLTokenContent
        Function SomeTokenWithCase( _
                        ByVal tokenCase As PNMLCase _
                    ) As PNMLTokenContent

        Function Clone() As IPNMLTokenBag
    End Interface

End Namespace
