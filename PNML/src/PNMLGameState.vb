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

    Private _now As Double = 0
    ''' <summary>
    ''' The simulated time, which starts at 0.
    ''' </summary>
    Public ReadOnly Property Now() As Double
        Get
            Return _now
        End Get
    End Property

    ''' <summary>
    ''' Moves Now to the next production time when there is one later than Now; False otherwise.
    ''' </summary>
    Public Function AdvanceToNextProductionTime() As Boolean
        Dim t As Double = _transitionMarking.NextProductionTime
        If Double.IsInfinity(t) OrElse t <= _now Then Return False
        _now = t
        Return True
    End Function

    Public ReadOnly Property AllTransitions() As IPNMLTransitionsRO
        Get
            Return _doc.AllTransitions()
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
        _now = s._now

        Return
    End Sub

End Class
End Namespace
