Option Strict On
Option Explicit On

Namespace PNML

    ''' <summary>
    ''' Base visitor. Subclasses must handle all nine element kinds.
    ''' </summary>
    Public MustInherit Class visitEPNML
        Implements IVisitEPNML

        ''' <summary>
        ''' Double dispatch: Accept on the object calls back the matching visit method; an arc, for
        ''' example, calls visitArc. A Nothing obj throws here.
        ''' </summary>
        Public Sub visit( _
                                        ByVal obj As PNML.PNMLObject _
                                    ) Implements PNML.IVisitEPNML.visit
            obj.Accept(Me)
        End Sub
        Public MustOverride Sub visitNet(ByVal net As PNML.PNMLNet) Implements PNML.IVisitEPNML.visitNet
        Public MustOverride Sub visitArc(ByVal arc As PNML.PNMLArc) Implements PNML.IVisitEPNML.visitArc
        Public MustOverride Sub visitPlace(ByVal place As PNML.PNMLPlace) Implements PNML.IVisitEPNML.visitPlace
        Public MustOverride Sub visitReferencePlace(ByVal refplace As PNML.PNMLReferencePlace) Implements PNML.IVisitEPNML.visitReferencePlace
        Public MustOverride Sub visitTransition(ByVal trans As PNML.PNMLTransition) Implements PNML.IVisitEPNML.visitTransition
        Public MustOverride Sub visitPage(ByVal page As PNML.PNMLPage) Implements PNML.IVisitEPNML.visitPage
        Public MustOverride Sub visitInPage(ByVal inpage As PNML.PNMLInPage) Implements PNML.IVisitEPNML.visitInPage
        Public MustOverride Sub visitComment(ByVal page As PNML.PNMLComment) Implements PNML.IVisitEPNML.visitComment
        Public MustOverride Sub visitRole(ByVal role As PNML.PNMLRole) Implements PNML.IVisitEPNML.visitRole

    End Class

End Namespace
