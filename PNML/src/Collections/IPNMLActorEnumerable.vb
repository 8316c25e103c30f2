Namespace PNML.Collections

    Public NotInheritable Class IPNMLActorEnumerable
        Implements IIPNMLActorEnumerable

        Private _enumerator As IIPNMLActorEnumerator

        ''' <summary>
        ''' Each call hands back the same stored enumerator rather than a new one, so all callers
        ''' share one position.
        ''' </summary>
        Public Function GetEnumerator() As IIPNMLActorEnumerator Implements IIPNMLActorEnumerable.GetEnumerator
            Return _enumerator

        End Function

        ''' <summary>
        ''' The given enumerator is kept as passed, including Nothing, and no check is made on it.
        ''' </summary>
        Public Sub New(ByVal enumerator As IIPNMLActorEnumerator)
            _enumerator = enumerator

        End Sub

    End Class

End Namespace
