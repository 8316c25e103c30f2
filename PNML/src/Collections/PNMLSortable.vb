' Sorts cases or nodes with a comparison delegate supplied by the caller. Each sorter copies the
' input into a new sortable collection through AddRange and sorts that collection's backing list
' in place, so the input is left untouched. The sort runs through a private IComparer adapter that
' passes pairs to the delegate. The adapter reports 0, meaning equal, when no delegate is set or
' either item is not of the expected type. ArrayList.Sort is not stable, so items the delegate
' reports as equal can come out in any order.
Imports System.Collections

Namespace PNML.Collections

    ' Function comparator
    Public Class PNMLCaseSorter
        ' With further listing of the criteria used to sort

        Public Sub New(crit As PNMLCaseComparator)
            _crit = crit
        End Sub

        ''' <summary>
        ''' Builds a new sorted collection on each call; a later change to the input does not affect
        ''' it.
        ''' </summary>
        Public Function Sorted(cases As IPNMLCaseEnumerable) As IPNMLCasesCountableRO
            Dim mySortedCases As New PNMLSortableCases(_crit)
            mySortedCases.AddRange(cases)
            mySortedCases.Sort
            Return mySortedCases
        End Function

        Dim _crit As PNMLCaseComparator

    End Class

    Public Class PNMLSortableCases : Inherits PNMLCases

        Public Sub New(crit As PNMLCaseComparator)
            ' The adapter is created once per collection and reused by every Sort call.
            _comparer = New PNMLCaseComparer(crit)
        End Sub

        Public Sub Sort()
            list.Sort(_comparer)
        End Sub

        Dim _comparer As PNMLCaseComparer
        private class PNMLCaseComparer : Implements IComparer

            private _crit As PNMLCaseComparator
            Public sub New(crit As PNMLCaseComparator)
                _crit = crit
            End Sub

            ''' <summary>
            ''' Follows the IComparer sign rule: a negative result puts x before y.
            ''' </summary>
            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

                If _crit IsNot Nothing AndAlso TypeOf (x) Is PNMLCase AndAlso _
                        TypeOf (y) Is PNMLCase Then
                    Return _crit(DirectCast(x, PNMLCase), DirectCast(y, PNMLCase))
                End If
                Return 0
            End Function
        End Class

    End Class

    Public Class PNMLNodeSorter
        ' With further listing of the criteria used to sort

        Public Sub New(crit As PNMLNodeComparator)
            _crit = crit
        End Sub

        ''' <summary>
        ''' Copies the nodes into a new sortable collection and sorts it, leaving the source
        ''' enumerable unchanged.
        ''' </summary>
        Public Function Sorted(nodes As IPNMLNodeEnumerable) As IPNMLNodesCountableRO
            Dim mySortedNodes As New PNMLSortableNodes(_crit)
            mySortedNodes.AddRange(nodes)
            mySortedNodes.Sort
            Return mySortedNodes
        End Function

        Dim _crit As PNMLNodeComparator

    End Class

    Public Class PNMLSortableNodes : Inherits PNMLNodes

        Public Sub New(crit As PNMLNodeComparator)
            ' The delegate may be Nothing, in which case every comparison returns 0 and the sort
            ' leaves no ordering guarantee.
            _comparer = New PNMLNodeComparer(crit)
        End Sub

        Public Sub Sort()
            list.Sort(_comparer)
        End Sub

        Dim _comparer As PNMLNodeComparer
        private class PNMLNodeComparer : Implements IComparer

            private _crit As PNMLNodeComparator
            Public sub New(crit As PNMLNodeComparator)
                _crit = crit
            End Sub

            ''' <summary>
            ''' Forwards to the delegate only when both arguments are PNMLNode; otherwise it reports
            ''' them as equal.
            ''' </summary>
            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

                If _crit IsNot Nothing AndAlso TypeOf (x) Is PNMLNode AndAlso _
                        TypeOf (y) Is PNMLNode Then
                    Return _crit(DirectCast(x, PNMLNode), DirectCast(y, PNMLNode))
                End If
                Return 0
            End Function
        End Class

    End Class
End Namespace
