' Keeps PNMLJob objects in an ArrayList as a true bag: unlike the actor and case sets, Add stores
' every value, including Nothing and repeats, so one job can be held several times. Any draws a
' random entry, Clone copies through AddRange, and enumeration wraps the list's enumerator. The
' nested PNMLJobEnumerable hands back the single enumerator it was built with.
Imports PNMLUtilities

Namespace PNML.Collections
    Public NotInheritable Class PNMLJobBag
        Implements IPNMLJobBagCountable

        ' implementation of a bag class
        Private list As New ArrayList

        Public Sub Add(ByVal value As PNMLJob) Implements IPNMLJobBagWritable.Add
            ' No check for Nothing or duplicates, so Count includes every stored copy.
            list.Add(value)
        End Sub

        Public Sub Remove(ByVal value As PNMLJob) Implements IPNMLJobBagWritable.Remove
            ' Only one copy of a repeated job is removed per call.
            If list.Contains(value) Then
                list.Remove(value)
            End If
        End Sub


        Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLJob Implements IPNMLJobBagIndiscernibleReadable.Any
            ' With zero or one entry the generator is not consulted, so no random number is used
            ' up.
            Select Case list.Count
                Case 0
                    Return Nothing
                Case 1
                    Return CType(list(0), PNMLJob)
                Case Else
                    ' With 5 entries, a draw of 0.99 gives Floor(4.95) = 4, the last entry; a job
                    ' held twice is twice as likely to be drawn.
                    Dim i As Integer = Math.Floor(gen.NextDouble * list.Count)
                    Return CType(list(i), PNMLJob)
            End Select

        End Function

        Public Function Contains(ByVal value As PNMLJob) As Boolean Implements IPNMLJobBagRO.Contains
            Return list.Contains(value)
        End Function

        Public Function IsEmpty() As Boolean Implements IPNMLJobBagCountable.IsEmpty
            Return list.Count = 0
        End Function

        Public Function IsSingleton() As Boolean Implements IPNMLJobBagRO.IsSingleton
            Return list.Count = 1
        End Function

        Public Function Count() As Integer Implements IPNMLJobBagCountable.Count
            Return list.Count
        End Function

        Public Overloads Sub AddRange(ByVal items As IPNMLJobEnumerable) Implements IPNMLJobBagIndiscernibleWritable.AddRange
            Dim i As PNMLJob
            For Each i In items
                Add(i)
            Next
        End Sub

        Public Function Clone() As PNMLJobBag Implements IPNMLJobBagRO.Clone
            Clone = New PNMLJobBag
            ' Repeats carry over to the copy, since AddRange goes through Add.
            Clone.AddRange(Me)
        End Function

        Public Sub Clear() Implements IPNMLJobBagWritable.Clear
            list.Clear()
        End Sub

        Public Sub RecursivelyClear() Implements IPNMLJobBagWritable.RecursivelyClear
            ' Has the same effect as Clear; the jobs themselves are left untouched.
            Me.Clear()
        End Sub


        Public Function GetEnumerator() As IPNMLJobEnumerator Implements IPNMLJobEnumerable.GetEnumerator
            ' Wraps an enumerator over the live list, and it fails if the bag is changed during
            ' the walk.
            Return New PNMLJobEnumerator(list.GetEnumerator)
        End Function


        Private Class PNMLJobEnumerator
            Implements IPNMLJobEnumerator
            ' Implements the system enumerators
            Protected uEnumerator As IEnumerator

            Sub New(ByVal uEnumerator As IEnumerator)
                Me.uEnumerator = uEnumerator
            End Sub

            Public Overridable Function MoveNext() As Boolean Implements IPNMLJobEnumerator.MoveNext
                Return uEnumerator.MoveNext
            End Function

            Public Sub Reset() Implements IPNMLJobEnumerator.Reset
                uEnumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As PNMLJob Implements IPNMLJobEnumerator.Current
                Get
                    Return CType(uEnumerator.Current, PNMLJob)
                End Get
            End Property

        End Class

        Private NotInheritable Class PNMLJobEnumerable
            Implements IPNMLJobEnumerable
            Private _enumerator As IPNMLJobEnumerator
            Public Sub New(ByVal enumerator As IPNMLJobEnumerator)
                _enumerator = enumerator
            End Sub
            Private Function IPNMLJobEnumerable_GetEnumerator() As IPNMLJobEnumerator Implements IPNMLJobEnumerable.GetEnumerator
                ' Every call returns the same enumerator.
                Return _enumerator
            End Function
        End Class
    End Class
End Namespace
