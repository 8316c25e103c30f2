' Typed enumeration over token contents, plus merging the whole enumerable into a single token
' content.
Option Strict On
Option Explicit On

Namespace PNML

    Public Interface IPNMLTokenEnumerator
        ReadOnly Property Current() As PNMLTokenContent
        Function MoveNext() As Boolean
        Sub Reset()
    End Interface

    Public Interface IPNMLTokenEnumerable
        Function GetEnumerator() As PNML.IPNMLTokenEnumerator
        ''' <summary>
        ''' Merging takes a random generator, so the merged result may depend on random choices
        ''' drawn from it.
        ''' </summary>
        Function Merged( _
                        ByVal gen As PNMLUtilities.IUniform01RandomGenerator _
                    ) As PNMLTokenContent

    End Interface

End Namespace
