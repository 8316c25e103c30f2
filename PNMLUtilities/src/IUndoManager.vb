''' <summary>
''' Keeps a stack of executed commands and a stack of undone ones. Undo moves a command to the
''' second stack and Redo moves it back.
''' </summary>
Public Interface IUndoManager
    ''' <summary>
    ''' true if command stack is not empty.
    ''' </summary>
    ReadOnly Property CanUndo() As Boolean
    ''' <summary>
    ''' true if the stack of undone commands is not empty.
    ''' </summary>
    ReadOnly Property CanRedo() As Boolean
    ''' <summary>
    ''' Undo the most recent command in the stack
    ''' </summary>
    Sub Undo()
    ''' <summary>
    ''' Redo the most recently undone command.
    ''' </summary>
    Sub Redo()
    ''' <summary>
    ''' Undo all commands in the current stack.
    ''' </summary>
    Sub UndoAll()
    ''' <summary>
    ''' Redo all commands in the current stack.
    ''' </summary>
    Sub RedoAll()
    ''' <summary>
    '''  Declare that the last executed command must be undone before anything else.
    ''' </summary>
    Sub ToUndo()
    ''' <summary>
    ''' Declare that anything before the last executed command will not be undone.
    ''' </summary>
    Sub UntoUndo()
    ''' <summary>
    ''' reset both stacks. use it if you detect a non undoable state.
    ''' </summary>
    Sub Clear()
End Interface
