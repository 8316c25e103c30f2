Option Explicit On
Option Strict On
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNML


''' <summary>
''' Token and timing state of one document. Restore copies markings rather than sharing them.
''' </summary>
Public NotInheritable Class PNMLGameState
    Implements IRestorable
    ' In view to use the Reset command, there must be some way to clear the image
    ' Only including the marking is not sufficient, but all must go to the root...
    ' See MarkingCommand

    Private _doc As PNMLDocument

    Public Sub RecursivelyClear()
        _placeMarking.RecursivelyClear()
        TransitionMarking.RecursivelyClear()
    End Sub


    Public Sub New(ByVal doc As PNMLDocument)
        ' A document is required because markings are cloned into it on Restore.
        If doc Is Nothing Then Throw New NullReferenceException("The PNMLGameState initializer argument must not be null")
        _doc = doc
    End Sub

    Private _placeMarking As IPNMLPlaceMarking = New Collections.PNMLPlaceMarking
    Public ReadOnly Property PlaceMarking() As IPNMLPlaceMarking
        Get
            Return _placeMarking
        End Get
    End Property


    Private _transitionMarking As IPNMLTimedTransitionMarking = New Collections.PNMLTimedTransitionMarking
    Public ReadOnly Property TransitionMarking() As IPNMLTimedTransitionMarking
        Get
            Return _transitionMarking
        End Get
    End Property

    Private Function backup() As Object Implements IRestorable.Backup
        Return BackupTo(_doc)
    End Function

    ''' <summary>
    ''' A copy of this state with its markings cloned into doc.
    ''' </summary>
    Public Function BackupTo(ByVal doc As PNMLDocument) As PNMLGameState
        Dim bckp As New PNMLGameState(doc)
        ' The copy shares only the document with this state.
        bckp.restore(Me)
        Return bckp
    End Function

    ''' <summary>
    ''' Takes over the markings of gs, cloned into this state's document.
    ''' </summary>
    Public Sub DeeplyBecome(ByVal gs As PNMLGameState)
        restore(gs)
    End Sub

    Private Sub restore(ByVal backupValue As Object) Implements IRestorable.Restore
        If Not (TypeOf (backupValue) Is PNMLGameState) Then Throw New Exception("Typing error in using IREstorable.Backup")
        Dim s As PNMLGameState = CType(backupValue, PNMLGameState)
        ' CloneTo(_doc) binds the copies to this state's document, which may differ from the
        ' source's, as in PNMLDocument.Clone.
        _placeMarking = s._placeMarking.CloneTo(_doc)
        _transitionMarking = s._transitionMarking.CloneTo(_doc)

        Return
    End Sub

End Class
End Namespace
