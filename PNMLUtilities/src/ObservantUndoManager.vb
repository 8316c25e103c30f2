''' <summary>
''' Wraps another IUndoManager, forwarding each member to it and reporting through two callbacks.
''' After an undo or redo variant, the restored callback fires if the matching flag cached before
''' the call was set. signalCanUndoOrRedoIfChanged then compares the live CanUndo and CanRedo with
''' the cached flags, calls the other callback only when they differ, and refreshes the cache. The
''' cache starts from the wrapped manager at construction and is refreshed only after calls made
''' through this wrapper. Any Nothing argument to the constructor throws NullReferenceException.
''' </summary>
Public Class ObservantUndoManager

	Implements IUndoManager


	Private _observedUndoManager As IUndoManager
	Private _reflectCanUndoOrRedoChanged As ObserverDelegate
	Private _reflectRestored As ObserverDelegate
	Private _couldUndo As Boolean
	Private _couldRedo As Boolean


	Public Sub New(ByVal um As IUndoManager, ByVal reflectCanUndoOrRedoChanged As ObserverDelegate, _
		ByVal reflectRestored As ObserverDelegate)

		If um Is Nothing OrElse reflectCanUndoOrRedoChanged Is Nothing OrElse reflectRestored Is Nothing Then
			Throw New NullReferenceException("BUG: " + Me.GetType.ToString + " constructors don't accept empty arguments")
		End If
		_observedUndoManager = um
		_couldUndo = um.CanUndo
		_couldRedo = um.CanRedo
		_reflectCanUndoOrRedoChanged = reflectCanUndoOrRedoChanged
		_reflectRestored = reflectRestored

	End Sub


	Private Sub signalCanUndoOrRedoIfChanged()

		If _couldUndo = CanUndo AndAlso _couldRedo = CanRedo Then Exit Sub
		_couldUndo = CanUndo
		_couldRedo = CanRedo
		_reflectCanUndoOrRedoChanged()

	End Sub


	Public ReadOnly Property CanUndo() As Boolean _
		Implements IUndoManager.CanUndo
		Get
			Return _observedUndoManager.CanUndo

		End Get
	End Property


	Public ReadOnly Property CanRedo() As Boolean _
		Implements IUndoManager.CanRedo
		Get
			Return _observedUndoManager.CanRedo

		End Get
	End Property

	Public Sub Clear() Implements IUndoManager.Clear

		_observedUndoManager.Clear()
		signalCanUndoOrRedoIfChanged()

	End Sub


	Public Sub Undo() Implements IUndoManager.Undo

		_observedUndoManager.Undo()
		If _couldUndo Then _reflectRestored()
		signalCanUndoOrRedoIfChanged()

	End Sub


	Public Sub UndoAll() Implements IUndoManager.UndoAll

		_observedUndoManager.UndoAll()
		If _couldUndo Then _reflectRestored()
		signalCanUndoOrRedoIfChanged()

	End Sub


	Public Sub Redo() Implements IUndoManager.Redo

		_observedUndoManager.Redo()
		If _couldRedo Then _reflectRestored()
		signalCanUndoOrRedoIfChanged()

	End Sub


	Public Sub RedoAll() Implements IUndoManager.RedoAll

		_observedUndoManager.RedoAll()
		If _couldRedo Then _reflectRestored()
		signalCanUndoOrRedoIfChanged()

	End Sub


	Public Sub ToUndo() Implements IUndoManager.ToUndo

		_observedUndoManager.ToUndo()
		signalCanUndoOrRedoIfChanged()

	End Sub


	Public Sub UntoUndo() Implements IUndoManager.UntoUndo

		_observedUndoManager.UntoUndo()
		signalCanUndoOrRedoIfChanged()

	End Sub


End Class
