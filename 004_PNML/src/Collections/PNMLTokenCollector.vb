Namespace PNML.Collections


    ''' <summary>
    ''' Same shape as IEnumerator, but typed to PNMLTokenCollector so callers need no cast.
    ''' </summary>
    Public Interface IPNMLTokenCollectorEnumerable

        Function GetEnumerator() As IPNMLTokenCollectorEnumerator

    End Interface

    Public Interface IPNMLTokenCollectorEnumerator

        ReadOnly Property Current() As PNMLTokenCollector
        Function MoveNext() As Boolean
        Sub Reset()

    End Interface

End Namespace
