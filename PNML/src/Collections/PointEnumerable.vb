Namespace PNML.Collections
''' <summary>
''' Enumérable dont l'énumérateur est déjà construit.
''' N'est pas censé le rester... c'est une solution par contournement
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PointEnumerable
    Implements IPointEnumerable

    Private _enumerator As IPointEnumerator

    ''' <summary>
    ''' Wraps an existing enumerator. GetEnumerator returns the same one on every call, so a second
    ''' walk needs Reset first.
    ''' </summary>
    Public Sub New(ByVal enumerator As IPointEnumerator)
        _enumerator = enumerator
    End Sub

    Public Function GetEnumerator() As IPointEnumerator Implements IPointEnumerable.GetEnumerator
        Return _enumerator

    End Function
End Class
End Namespace
