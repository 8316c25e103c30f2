Option Strict On
Option Explicit On

Namespace PNML

    ''' <summary>
    ''' A parameterless delegate, so each call yields a net element without input from the caller.
    ''' </summary>
    Public Delegate Function PNMLNetElementProvider() As PNMLNetElement

    ''' <summary>
    ''' The predicate receives only the read-only selection interface.
    ''' </summary>
    Public Delegate Function PNMLSelectionPredicate( _
                                    ByVal sel As IPNMLSelectionRO _
                                ) As Boolean

    ''' <summary>
    ''' visit accepts any object. Each typed method handles one element kind.
    ''' </summary>
    Public Interface IVisitEPNML

        ''' <summary>
        ''' visitEPNML implements this as obj.Accept(Me), letting the object pick the typed method
        ''' below.
        ''' </summary>
        Sub visit(ByVal obj As PNMLObject)
        Sub visitNet(ByVal net As PNMLNet)
        Sub visitArc(ByVal arc As PNMLArc)
        Sub visitPlace(ByVal place As PNMLPlace)
        Sub visitReferencePlace(ByVal refplace As PNMLReferencePlace)
        Sub visitTransition(ByVal trans As PNMLTransition)
        Sub visitPage(ByVal page As PNMLPage)
        ''' <summary>
        ''' visitEPNML gives this, visitComment and visitFiringSequence empty bodies, so subclasses
        ''' may leave them unhandled.
        ''' </summary>
        Sub visitInPage(ByVal page As PNMLInPage)
        Sub visitComment(ByVal comment As PNMLComment)
        Sub visitRole(ByVal role As PNMLRole)
        Sub visitFiringSequence(ByVal fseq As PNML.Collections.PNMLFiringSequence)

    End Interface

End Namespace
