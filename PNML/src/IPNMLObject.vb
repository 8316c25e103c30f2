' Base contracts for model objects: deletion with an event raised during deletion, plus name,
' description, owning document, visitor dispatch and copying into a net.
Option Strict On
Option Explicit On

Namespace PNML

    ''' <summary>
    ''' Test over a single transition, used wherever a transition must be selected by some property.
    ''' </summary>
    Public Delegate Function PNMLTransitionProperty( _
                                    ByVal trans As PNMLTransition _
                                ) As Boolean

    Public Interface IDeletable

        Sub Delete()
        ''' <summary>
        ''' Raised with the object being deleted, so listeners can detach from it; Deleted reports
        ''' afterwards whether the deletion has happened.
        ''' </summary>
        Event Deleting(ByVal obj As IDeletable)
        Function Deleted() As Boolean

    End Interface


    Public Interface IPNMLObject
        Inherits IDeletable
        Property Name() As String
        Property Description() As String
        ReadOnly Property Document() As PNMLDocument
        ''' <summary>
        ''' Double-dispatch entry point: each object calls the visit method for its own kind, as
        ''' PNMLTransPlaceArc.Accept calls visitArc.
        ''' </summary>
        Sub Accept(ByVal visitor As PNML.IVisitEPNML)
        Sub CopyTo(ByVal net As PNMLNet)
    End Interface

End Namespace
