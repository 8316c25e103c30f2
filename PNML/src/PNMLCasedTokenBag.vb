' Holds tokens grouped by case: a SortedList maps each case to a PNMLUniformlyCasedTokenBag, and
' Add routes each token by its tokenCase, creating the sub-bag on demand. Every removal path drops
' a case's entry once its sub-bag is empty, which lets IsEmpty look only at the key count. Any
' chooses a case weighted by its token count and delegates to that sub-bag. Enumeration walks the
' sub-bags in key order and each one's tokens in turn. SortedList orders keys through their
' comparison, so cases used as keys must be comparable.
Imports PNMLUtilities


Namespace PNML
    Public Class PNMLCasedTokenBag
        Implements IPNMLTokenBag

        ' This class provides an implementation with the softset elements sorted according to their case

        Private _case2bag As New SortedList

        Private Function item(ByVal tokenCase As PNMLCase) As PNMLUniformlyCasedTokenBag
            ' A Nothing case cannot be a SortedList key, so it yields Nothing; an absent case also
            ' yields Nothing through the SortedList indexer.
            If tokenCase Is Nothing Then Return Nothing
            Return CType(_case2bag(tokenCase), PNMLUniformlyCasedTokenBag)
        End Function

        Private Function itemToAddTo(ByVal tokenCase As PNMLCase) As PNMLUniformlyCasedTokenBag
            ' The sub-bag for a case is created when its first token arrives.
            If Not _case2bag.ContainsKey(tokenCase) Then _case2bag.Add(tokenCase, New PNMLUniformlyCasedTokenBag)
            Return item(tokenCase)
        End Function

        Private Sub removeEntryIfEmpty(ByVal c As PNMLCase)
            Dim theBag As PNMLUniformlyCasedTokenBag = item(c)
            If theBag Is Nothing Then Exit Sub
            ' Dropping empty entries keeps IsEmpty, One and Any from landing on a case that has no
            ' tokens.
            If theBag.IsEmpty Then _case2bag.Remove(c)
        End Sub

        Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLTokenContent Implements IPNMLTokenIndiscernibleReadable.Any
            Dim tokenIndex As Double
            If IsEmpty Then Return Nothing
            ' Picks a case in proportion to its token count. Example: cases with 2 and 3 tokens
            ' give Count 5, and a draw of 0.5 makes tokenIndex 2.5. The running total reaches 2
            ' and then 5, so the second case's sub-bag is asked, drawing again from gen.
            tokenIndex = (gen.NextDouble) * Count
            Dim c As PNMLCase
            Dim cptr As Double = 0
            For Each c In _case2bag.Keys
                cptr += item(c).Count
                If cptr >= tokenIndex Then Return item(c).Any(gen)
            Next
            Return Nothing ' this happens when the bag is empty
        End Function

        Public Function Clone() As PNML.IPNMLTokenBag Implements PNML.IPNMLTokenBagRO.Clone
            Clone = New PNMLCasedTokenBag
            Clone.AddBag(Me)
        End Function

        Public ReadOnly Property Count() As Integer Implements IPNMLTokenCommon.Count
            Get
                ' Summed over all cases on every read.
                Count = 0
                For Each c As PNMLCase In _case2bag.Keys
                    Count += item(c).Count
                Next
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean Implements IPNMLTokenCommon.IsEmpty
            Get
                Return _case2bag.Keys.Count = 0
            End Get
        End Property

        Public Function One() As PNMLTokenContent Implements IPNMLTokenIndiscernibleReadable.One
            For Each c As PNMLCase In _case2bag.Keys
                Return item(c).One 'give any token => give the first in the order of cases
            Next
            Return Nothing ' this happens when the bag is empty
        End Function

        ' implementation of token directory
        Public Function Cased(ByVal tokenCase As PNMLCase) As IPNMLTokenBagRO Implements PNML.IPNMLTokenBagRO.Cased
            Dim result As IPNMLTokenBagRO
            result = item(tokenCase)
            ' An absent or Nothing case gets a new empty bag that is not stored, so callers always
            ' receive a bag.
            If result Is Nothing Then result = New PNMLUniformlyCasedTokenBag
            Return result
        End Function


        Public Function SomeTokenWithCase(ByVal tokenCase As PNMLCase) As PNMLTokenContent Implements PNML.IPNMLTokenCasedReadable.SomeTokenWithCase
            SomeTokenWithCase = Nothing
            If tokenCase Is Nothing Then Exit Function
            Dim uniformBag As PNMLUniformlyCasedTokenBag = item(tokenCase)
            If uniformBag Is Nothing Then Exit Function
            Return uniformBag.One
        End Function

        Public Sub Add(ByVal token As PNMLTokenContent) Implements PNML.IPNMLTokenIndiscernibleWritable.Add
            ' A token with no case has no entry to go into and is ignored.
            If token Is Nothing OrElse token.tokenCase Is Nothing Then Exit Sub
            itemToAddTo(token.tokenCase).Add(token)
        End Sub

        Public Sub AddBag(ByVal b As PNML.IPNMLTokenBag) Implements PNML.IPNMLTokenIndiscernibleWritable.AddBag
            Dim token As PNMLTokenContent
            Dim tokenEnumerator As IPNMLTokenEnumerator = b.GetEnumerator

            While tokenEnumerator.MoveNext
                token = tokenEnumerator.Current
                Me.Add(token)
            End While
        End Sub

        Public Sub Clear() Implements PNML.IPNMLTokenWritable.Clear
            _case2bag.Clear()
        End Sub

        Public Sub ClearCased() Implements PNML.IPNMLTokenCasedWritable.ClearCased
            Me.Clear()
        End Sub

        Public Function RemoveAny(ByVal gen As IUniform01RandomGenerator) As PNMLTokenContent Implements PNML.IPNMLTokenIndiscernibleWritable.RemoveAny
            RemoveAny = Any(gen)
            If RemoveAny Is Nothing Then Exit Function
            ' RemoveIfPresent also drops the case's entry if the draw emptied its sub-bag.
            RemoveIfPresent(RemoveAny)
        End Function


        ' utilities for cased tokens
        Public Function RemoveAnyWithCase(ByVal tokenCase As PNMLCase, ByVal gen As IUniform01RandomGenerator) As PNMLTokenContent Implements IPNMLTokenBagWO.RemoveAnyWithCase
            Dim uniformBag As PNMLUniformlyCasedTokenBag
            uniformBag = item(tokenCase)
            If uniformBag Is Nothing Then Return Nothing
            RemoveAnyWithCase = uniformBag.RemoveAny(gen)
            ' Keeps the entry rule after removing from the case's sub-bag.
            removeEntryIfEmpty(tokenCase)
        End Function

        Public Sub RemoveBag(ByVal b As IPNMLTokenBag) Implements PNML.IPNMLTokenIndiscernibleWritable.RemoveBag
            Dim token As PNMLTokenContent
            Dim tokenEnumerator As IPNMLTokenEnumerator = b.GetEnumerator
            While tokenEnumerator.MoveNext
                token = tokenEnumerator.Current
                ' Tokens that are not in this bag are skipped without error.
                RemoveIfPresent(token)
            End While
        End Sub

        Public Function RemoveIfPresent(ByVal token As PNMLTokenContent) As Boolean Implements PNML.IPNMLTokenWritable.RemoveIfPresent
            ' token is dereferenced here, so it must not be Nothing; a token whose case has no
            ' entry returns False.
            Dim theBag As PNMLUniformlyCasedTokenBag = item(token.tokenCase)
            If theBag Is Nothing Then Return False
            ' to avoid memory leak, remove entry for this case if it becomes empty after token removal
            If Not theBag.RemoveIfPresent(token) Then Return False
            removeEntryIfEmpty(token.tokenCase)
            Return True
        End Function

        Public Function RemoveOne() As PNMLTokenContent Implements PNML.IPNMLTokenIndiscernibleWritable.RemoveOne
            RemoveOne = One()
            ' Removes a token from the first case in key order.
            If RemoveOne IsNot Nothing Then RemoveIfPresent(One)
        End Function

        Public Function GetEnumerator() As IPNMLTokenEnumerator Implements IPNMLTokenEnumerable.GetEnumerator
            ' return value is an enumerator that will enumerate every token of each category (=each key in _case2bag)
            Return New PNMLTokenEnumeratorFromCasedBag(Me)
        End Function

        Public Function Merged(ByVal gen As IUniform01RandomGenerator) As PNMLTokenContent Implements IPNMLTokenCasedReadable.Merged
            ' Merged draws across all cases, just as Any does.
            Return Any(gen)
        End Function

        Private Class PNMLTokenEnumeratorFromCasedBag
            Implements IPNMLTokenEnumerator
            'provides an enumerator for all the tokens in all the entries of a PNMLCasedTokenBag
            'from a code provided by microsoft in a   SortedList of Key/Value Pairs VB Sample
            '@ http://msdn2.microsoft.com/en-us/library/system.collections.sortedlist(vs.71).aspx

            Private _bagEnumerator As IEnumerator
            ''' <summary>
            ''' Stays Nothing until the first MoveNext opens a sub-bag.
            ''' </summary>
            Private _tokenEnumerator As IPNMLTokenEnumerator

            Public Sub New(ByVal tb As PNMLCasedTokenBag)
                ' SortedList values come in key order, so tokens appear grouped by case in that
                ' order; changing the bag during enumeration makes this enumerator fail.
                _bagEnumerator = tb._case2bag.Values.GetEnumerator
            End Sub

            Public ReadOnly Property Current() As PNMLTokenContent Implements IPNMLTokenEnumerator.Current
                Get
                    Return _tokenEnumerator.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IPNMLTokenEnumerator.MoveNext
                Do While _tokenEnumerator Is Nothing OrElse Not _tokenEnumerator.MoveNext  ' OR, XOR, ... are not shortcircuited but AndAlso and OrElse are !
                    ' When a sub-bag is exhausted the next one is opened. Example: cases with 1
                    ' and 2 tokens give three True results, then False once the values run out.
                    If Not _bagEnumerator.MoveNext Then Return False
                    _tokenEnumerator = CType(_bagEnumerator.Current, IPNMLTokenBag).GetEnumerator
                Loop
                ' an entry was successfully enumerated
                Return True
            End Function

            Public Sub Reset() Implements IPNMLTokenEnumerator.Reset
                _bagEnumerator.Reset()
                ' Clearing the token enumerator makes the next MoveNext reopen the first sub-bag.
                _tokenEnumerator = Nothing
            End Sub
        End Class

    End Class

End Namespace
