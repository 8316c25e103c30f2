Option Strict On
Option Explicit On

Namespace PNML

    ''' <summary>
    ''' Declares only mutating members and no reads, so code holding just this interface can change
    ''' a bag but not inspect it.
    ''' </summary>
    Public Interface IPNMLTokenBagWO

        Sub Clear()
        Sub ClearCased()
        Sub Add(ByVal token As PNMLTokenContent)
        ''' <summary>
        ''' AddBag and RemoveBag are the bulk forms, taking a whole IPNMLTokenBag instead of one
        ''' token.
        ''' </summary>
        Sub AddBag(ByVal b As IPNMLTokenBag)
        ''' <summary>
        ''' RemoveAny and RemoveAnyWithCase choose through the generator. RemoveIfPresent reports
        ''' through its Boolean result.
        ''' </summary>
        Function RemoveAny( _
                        ByVal gen As PNMLUtilities.IUniform01RandomGenerator _
                    ) As PNMLTokenContent

        ''' <summary>
        ''' RemoveOne takes no generator argument, unlike RemoveAny.
        ''' </summary>
        Function RemoveOne() As PNMLTokenContent
        Function RemoveAnyWithCase( _
                        ByVal tokenCase As PNMLCase, _
                        ByVal gen As PNMLUtilities.IUniform01RandomGenerator _
                    ) As PNMLTokenContent
        Function RemoveIfPresent( _
                        ByVal token As PNMLTokenContent _
                    ) As Boolean
        Sub RemoveBag(ByVal b As IPNMLTokenBag)
    End Interface

End Namespace
