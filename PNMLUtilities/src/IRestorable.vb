''' <summary>
''' Parameterless test, unlike System.Predicate(Of T), which takes one argument.
''' </summary>
Public Delegate Function Predicate() As Boolean

''' <summary>
''' Delegate that yields the IRestorable to back up or restore.
''' </summary>
Public Delegate Function IRestorableProvider() As IRestorable

''' <summary>
''' Allows to save and restore any type of objects
''' </summary>
Public Interface IRestorable
    ''' <summary>
    ''' Make a backup. It may be any object containing information about current state.
    ''' This function must not have effect on the object.
    ''' </summary>
    ''' <returns>any object containing information about current state.</returns>
    Function Backup() As Object
    ''' <summary>
    ''' Restore the object according to the information contained in backup.
    ''' If backup is not valid for a restore operation, the function may do nothing.
    ''' </summary>
    Sub Restore(ByVal backup As Object)
End Interface
