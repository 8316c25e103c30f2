' Lets an edit state be snapshotted and rolled back through the IRestorable interface. Backup
' captures the edit state's current net together with the result of BackupTo on its document's
' game state, wrapped in an opaque object. Restore puts that net back and makes its game state
' deeply become the saved one.
Namespace PNML
    Public Class PNMLRestorableGameState
        Implements PNMLUtilities.IRestorable

        Private _editState As PNMLEditState

        Private Class PNMLPreservableGameState
            Private _editState As PNMLEditState
            Private _net As PNMLNet
            Private _gameState As PNMLGameState

            Public Sub New(ByVal es As PNMLEditState)
                _editState = es
                _net = es.Net
                _gameState = es.Net.document.GameState.BackupTo(es.Net.document)
            End Sub

            Public Sub Restore(ByVal es As PNMLEditState)
                ' The net is reinstated first so that es.Net.document on the next line refers to
                ' the saved net's document.
                es.Net = _net
                es.Net.document.GameState.DeeplyBecome(_gameState)
            End Sub

        End Class

        Public Function Backup() As Object Implements PNMLUtilities.IRestorable.Backup
            Return New PNMLPreservableGameState(_editState)
        End Function

        Public Sub Restore(ByVal backup As Object) Implements PNMLUtilities.IRestorable.Restore
            ' The argument must be an object returned by Backup, since any other type makes CType
            ' throw InvalidCastException.
            CType(backup, PNMLPreservableGameState).Restore(_editState)
        End Sub

        Public Sub New(ByVal es As PNMLEditState)
            MyBase.New()
            _editState = es
        End Sub

    End Class
End Namespace
