Option Explicit On
Option Strict On
Option Infer On

Namespace PNML.Observation
    ''' <summary>
    ''' This class observes the deletion of PNMLObjects of the underlying type
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLObjectDeletionObservatoryPerType
        Inherits PNMLObjectAdditionObservatoryPerType

        ''' <summary>
        ''' Creates a new observatory that monitors all adding and deleting operations on PNMLObjects of the underlying
        ''' type in the given document.
        ''' </summary>
        ''' <param name="doc"></param>
        ''' <param name="includeExistingObjects">If true, the deletion event also fires for the existing 
        ''' objects. This means that initially we get all objects of the given type.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal doc As PNMLDocument, ByVal includeExistingObjects As Boolean)
            MyBase.New(doc, includeExistingObjects)
        End Sub

        ''' <summary>
        ''' Replaces the base's handling of additions: new objects are only watched and get reported
        ''' when they are deleted.
        ''' </summary>
        Protected Overrides Sub onAdding(ByVal obj As PNMLObject)
            AddHandler obj.Deleting, AddressOf onDeleting
        End Sub

        Protected Overrides Sub onDeleting(ByVal obj As IDeletable)
            ' update runs before the handler is removed, so each object is reported once per
            ' deletion.
            update(CType(obj, PNMLObject))
            RemoveHandler obj.Deleting, AddressOf onDeleting
        End Sub

    End Class

End Namespace
