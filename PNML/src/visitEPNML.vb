' Base for visitors over the model: visit hands the object to its own Accept, which calls back the
' matching visit method, so dispatch follows the object's runtime kind without type tests.
' Subclasses must implement the per-kind methods that are MustOverride; inpages, comments and
' firing sequences default to empty bodies.
Option Strict On
Option Explicit On

Namespace PNML

    ''' <summary>
    ''' Base visitor. Subclasses must handle the seven element kinds; inpages, comments and firing
    ''' sequences are passed over unless a subclass handles them.
    ''' </summary>
    Public MustInherit Class visitEPNML
        Implements IVisitEPNML

        Public Sub visit( _
                                        ByVal obj As PNML.PNMLObject _
                                    ) Implements PNML.IVisitEPNML.visit
            ' Double dispatch: the object picks the method, for example a PNMLTransPlaceArc calls
            ' visitArc.
            obj.Accept(Me)
        End Sub
        Public MustOverride Sub visitNet(ByVal net As PNML.PNMLNet) Implements PNML.IVisitEPNML.visitNet
        Public MustOverride Sub visitArc(ByVal arc As PNML.PNMLArc) Implements PNML.IVisitEPNML.visitArc
        Public MustOverride Sub visitPlace(ByVal place As PNML.PNMLPlace) Implements PNML.IVisitEPNML.visitPlace
        Public MustOverride Sub visitReferencePlace(ByVal refplace As PNML.PNMLReferencePlace) Implements PNML.IVisitEPNML.visitReferencePlace
        Public MustOverride Sub visitTransition(ByVal trans As PNML.PNMLTransition) Implements PNML.IVisitEPNML.visitTransition
        Public MustOverride Sub visitPage(ByVal page As PNML.PNMLPage) Implements PNML.IVisitEPNML.visitPage
        ''' <summary>
        ''' Empty by default, so a subclass that does not override it skips inpages silently.
        ''' </summary>
        Public Overridable Sub visitInPage(ByVal inpage As PNML.PNMLInPage) Implements PNML.IVisitEPNML.visitInPage
        End Sub
        Public Overridable Sub visitComment(ByVal page As PNML.PNMLComment) Implements PNML.IVisitEPNML.visitComment
        End Sub
        Public MustOverride Sub visitRole(ByVal role As PNML.PNMLRole) Implements PNML.IVisitEPNML.visitRole
        Public Overridable Sub visitFiringSequence(ByVal fseq As PNML.Collections.PNMLFiringSequence) Implements PNML.IVisitEPNML.visitFiringSequence
        End Sub

    End Class

End Namespace
