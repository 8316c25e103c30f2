''' <summary>
''' Keeps a list of state backups from the provider delegate, plus the index of the backup the next
''' undo restores, where -1 means nothing to undo. ToUndo drops redo entries, appends a backup and
''' advances the index. The first Undo after that also appends the present state so Redo can return
''' to it. Example: ToUndo twice gives [A,B] with index 1; Undo appends C, moves to 0 and restores
''' B; Redo moves to 1 and restores C. UntoUndo works only with nothing to redo and retracts the
''' latest ToUndo, so [A,B] becomes [A].
''' </summary>
Public Class UndoManager

	Implements IUndoManager

	Private _previousStates As New ArrayList
	Private _toNextUndoResult As Integer = -1

	Private _currentState As IRestorableProvider


	Public Sub New(ByVal cs As IRestorableProvider)

		_currentState = cs

	End Sub


	Private ReadOnly Property currentState() As IRestorable
		Get
			If _currentState Is Nothing Then Throw New ApplicationException( _
				"UndoManager created without a state provider")
			Return _currentState()
		End Get
	End Property


	Public Sub Clear() Implements IUndoManager.Clear

		_previousStates.Clear()
		_toNextUndoResult = -1

	End Sub


	Public ReadOnly Property CanUndo() As Boolean Implements IUndoManager.CanUndo
		Get
			Return _toNextUndoResult > -1
		End Get
	End Property


	Public ReadOnly Property CanRedo() As Boolean Implements IUndoManager.CanRedo
		Get
			Return _toNextUndoResult < _previousStates.Count - 2
		End Get
	End Property


	Private Sub reallyUndo()

		If _toNextUndoResult = _previousStates.Count - 1 Then _previousStates.Add(currentState.Backup)
		_toNextUndoResult -= 1

	End Sub


	Public Sub Undo() Implements IUndoManager.Undo

		If Not CanUndo Then Exit Sub
		reallyUndo()
		currentState.Restore(_previousStates(_toNextUndoResult + 1))

	End Sub


	Private Sub reallyRedo()

		_toNextUndoResult += 1

	End Sub


	Public Sub Redo() Implements IUndoManager.Redo

		If Not CanRedo Then Exit Sub
		reallyRedo()
		currentState.Restore(_previousStates(_toNextUndoResult + 1))

	End Sub


	Public Sub UndoAll() Implements IUndoManager.UndoAll

		If Not CanUndo Then Exit Sub
		While CanUndo
			reallyUndo()
		End While
		currentState.Restore(_previousStates(_toNextUndoResult + 1))

	End Sub


	Public Sub RedoAll() Implements IUndoManager.RedoAll

		If Not CanRedo Then Exit Sub
		While CanRedo
			reallyRedo()
		End While
		currentState.Restore(_previousStates(_toNextUndoResult + 1))

	End Sub


	Private Sub clearRedos()

		For i As Integer = _previousStates.Count - 1 To _toNextUndoResult + 1 Step -1
			_previousStates.RemoveAt(i)
		Next

	End Sub


	Public Sub ToUndo() Implements IUndoManager.ToUndo

		clearRedos()
		_previousStates.Add(currentState.Backup)
		_toNextUndoResult += 1

	End Sub


	Public Sub UntoUndo() Implements IUndoManager.UntoUndo

		If CanRedo Then Exit Sub
		If Not CanUndo Then Exit Sub
		reallyUndo()
		clearRedos()

	End Sub


End Class
