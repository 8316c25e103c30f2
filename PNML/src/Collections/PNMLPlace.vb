' Keeps markings, which assign a token bag to each place, and keeps several ordered collections of
' places and reference places. PNMLPlaceMarking stores one bag per place in a Hashtable. It
' creates bags lazily and converts them between cased and uncased kinds to follow each place's
' case sensitivity. Its enumeration yields only places whose bag currently holds tokens, and its
' counting, comparison and cloning members all walk that enumeration. The Enumerable base classes
' build lazy pipelines by wrapping enumerators: Only filters, WithAll maps and AndThen
' concatenates. The Sequence, Stack and UpStack classes keep their members in an ArrayList that
' subclasses reach directly.
Namespace PNML.Collections
#Region " PNMLPlaceMarking "

    ''' <summary>
    ''' Holds one marking, a token bag per place. Bags are reached only through Item, which both
    ''' creates them and changes their kind, so the other members read counts through Item rather
    ''' than through the Hashtable.
    ''' </summary>
    Public Class PNMLPlaceMarking
        Implements IPNMLPlaceMarking, IPNMLPlaceBagRO, IPNMLPlaceBagWO

        ''' <summary>
        ''' Keys are PNMLPlace objects and values are IPNMLTokenBag instances. A key may stay in the
        ''' table with an empty bag, and enumeration then skips it.
        ''' </summary>
        Private _placeMarking As Hashtable

        Public Sub New()
            _placeMarking = New Hashtable
        End Sub

        ''' <summary>
        ''' Returns the place's bag. A missing or Nothing entry gets a new bag, cased when
        ''' place.IsCaseSensitive and uncased otherwise. That bag is stored before it is returned,
        ''' so even a read-only query leaves an entry behind.
        ''' </summary>
        Default Public Overridable ReadOnly Property Item( _
            ByVal place As PNMLPlace) As IPNMLTokenBag _
            Implements IPNMLPlaceMarking.Item
            Get
            Dim tokens As IPNMLTokenBag
            If _placeMarking.Contains(place) Then
                tokens = DirectCast(_placeMarking(place), IPNMLTokenBag)
            Else : tokens = Nothing
            End If
            If tokens Is Nothing Then
                If place.IsCaseSensitive Then
                    tokens = New PNMLCasedTokenBag
                Else : tokens = New PNMLUncasedTokenBag
                End If
                _placeMarking(place) = tokens
            Else
                ' When the place's case sensitivity no longer matches the stored bag's kind,
                ' AddBag copies the tokens into a bag of the matching kind, and the new bag
                ' replaces the old one. A caller still holding the old bag object will not see
                ' later changes made through Item.
                If TypeOf tokens Is PNMLUncasedTokenBag AndAlso place.IsCaseSensitive Then
                    Dim casedTokens As New PNMLCasedTokenBag
                    casedTokens.AddBag(tokens)
                    _placeMarking(place) = casedTokens
                    tokens = casedTokens
                ElseIf TypeOf tokens Is PNMLCasedTokenBag AndAlso Not place.IsCaseSensitive Then
                    Dim uncasedTokens As New PNMLUncasedTokenBag
                    uncasedTokens.AddBag(tokens)
                    _placeMarking(place) = uncasedTokens
                    tokens = uncasedTokens
                End If
            End If
            Return tokens
            End Get
        End Property

        ''' <summary>
        ''' Becomes True as soon as the enumeration yields a place, which requires some place to
        ''' hold at least one token. Places whose bags are empty do not count.
        ''' </summary>
        Public ReadOnly Property HasPlaces() As Boolean Implements IPNMLPlaceMarking.HasPlaces
            Get
                For Each place As PNMLPlace In Me
                    Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns False at the first place whose bag is not empty. A marking with no enumerated
        ''' places gives True.
        ''' </summary>
        Public ReadOnly Property HasNoTokens() As Boolean Implements IPNMLPlaceMarking.HasNoTokens
            Get
                For Each place As PNMLPlace In Me
                    If Not Me.Item(place).IsEmpty Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Stops once a second place with tokens is seen. Tokens only in p1 leave n at 1 and give
        ''' False; tokens in p1 and p2 return True at the second place.
        ''' </summary>
        Public ReadOnly Property HasTokensInMultiplePlaces() As Boolean Implements IPNMLPlaceMarking.HasTokensInMultiplePlaces
            Get
                Dim n As Integer = 0
                For Each place As PNMLPlace In Me
                    If Not Me.Item(place).IsEmpty Then
                        n += 1
                        If n > 1 Then
                            Return True
                        End If
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Asks each place's bag for a token with the given case and returns the first one found,
        ''' or Nothing. When several places match, the enumeration order, which comes from the
        ''' Hashtable's key order, decides which one wins.
        ''' </summary>
        Public Function SomeTokenFor(ByVal tokenCase As PNMLCase) As PNMLTokenContent Implements IPNMLPlaceMarking.SomeTokenFor
            For Each place As PNMLPlace In Me
                Dim token As PNMLTokenContent = Me.Item(place).SomeTokenWithCase(tokenCase)
                If Not token Is Nothing Then
                    Return token
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Takes any token (One) but only from case-sensitive places. Uncased places are passed
        ''' over even when they hold tokens.
        ''' </summary>
        Public ReadOnly Property SomeCasedToken() As PNMLTokenContent Implements IPNMLPlaceMarking.SomeCasedToken
            Get
                For Each place As PNMLPlace In Me
                    If place.IsCaseSensitive Then
                        Dim token As PNMLTokenContent = Me.Item(place).One
                        If Not token Is Nothing Then
                            Return token
                        End If
                    End If
                Next
                Return Nothing
            End Get
        End Property

#Region " Combination of write and read only bag methods "

        ''' <summary>
        ''' Drops every entry without emptying the bags, so bags handed out earlier by Item keep
        ''' their tokens.
        ''' </summary>
        Private Sub Clear() Implements IPNMLPlaceBagWO.Clear
            _placeMarking.Clear()
        End Sub
        ''' <summary>
        ''' Walks every stored key, including places with empty bags, and calls ClearCased on each
        ''' bag through Item. Item may first replace the bag with one of the matching kind.
        ''' </summary>
        Public Sub ClearCased() Implements IPNMLPlaceMarking.ClearCased
            For Each place As PNMLPlace In _placeMarking.Keys
                Me.Item(place).ClearCased()
            Next
        End Sub
        ''' <summary>
        ''' Empties each bag before dropping the entries, so a bag reference handed out earlier by
        ''' Item ends up empty too. Clear, by contrast, leaves the bags untouched.
        ''' </summary>
        Public Sub RecursivelyClear() Implements IPNMLPlaceMarking.RecursivelyClear
            For Each item As IPNMLTokenBag In _placeMarking.Values
                item.Clear()
            Next
            _placeMarking.Clear()
        End Sub

        ''' <summary>
        ''' Adds the other bag's counts place by place through SetCount. For example, 2 in p here
        ''' and 3 in p there give SetCount(p, 5). SetCount raises counts only on case-insensitive
        ''' places, so a case-sensitive place keeps its current count.
        ''' </summary>
        Private Sub IPNMLPlaceBagWO_AddBag(ByVal bag As IPNMLPlaceBagRO) Implements IPNMLPlaceBagWO.AddBag
            For Each place As PNMLPlace In bag
                Me.SetCount(place, Me.Count(place) + bag.Count(place))
            Next
        End Sub

        ''' <summary>
        ''' Sums Count over the places that hold tokens. For example, p1 with 2 and p2 with 3 give
        ''' 5.
        ''' </summary>
        Public ReadOnly Property TotalCount() As Integer Implements IPNMLPlaceMarking.TotalCount
            Get
                Dim n As Integer = 0
                For Each place As PNMLPlace In Me
                    n += Me.Count(place)
                Next
                Return n
            End Get
        End Property

        ''' <summary>
        ''' Goes through Item, so asking about a place not yet stored adds an empty bag for it and
        ''' returns that bag's count.
        ''' </summary>
        Public Function Count(ByVal place As PNMLPlace) As Integer Implements IPNMLPlaceMarking.Count
            Return Me.Item(place).Count
        End Function

        ''' <summary>
        ''' Moves the place's count to n one token at a time. Raising happens only for
        ''' case-insensitive places, by adding blank PNMLTokenContent objects. Lowering calls
        ''' RemoveOne until the count reaches n, for either kind. For example, a count of 5 with n =
        ''' 2 makes three RemoveOne calls.
        ''' </summary>
        Public Sub SetCount(ByVal place As PNMLPlace, ByVal n As Integer) Implements IPNMLPlaceMarking.SetCount
            If n > Me.Count(place) Then
                If Not place.IsCaseSensitive Then
                    While n > Me.Count(place)
                        Item(place).Add(New PNMLTokenContent) 'this is dirty: uncased tokens should be able to reduce by subtraction of numbers
                    End While
                End If
            ElseIf n < Me.Count(place) Then
                While n < Me.Count(place)
                    Item(place).RemoveOne()
                End While
            End If
        End Sub

        ''' <summary>
        ''' Empty means that no place holds tokens, the same test HasPlaces makes.
        ''' </summary>
        Private Function IsEmpty() As Boolean Implements IPNMLPlaceBagRO.IsEmpty
            Return Not Me.HasPlaces
        End Function

#End Region

        ''' <summary>
        ''' Builds a marking for another document by looking up each place's Id with
        ''' doc.NetElementByID. A place is dropped when its Id finds nothing there or finds an
        ''' element that is not a PNMLPlace. The target bag comes from Item, so its kind follows the
        ''' target place, and AddBag copies the tokens into it.
        ''' </summary>
        Public Function CloneTo(ByVal doc As PNMLDocument) As IPNMLPlaceMarking Implements IPNMLPlaceMarking.CloneTo
            Dim m As IPNMLPlaceMarking = New PNMLPlaceMarking
            For Each place As PNMLPlace In Me
                Dim element As PNMLNetElement = doc.NetElementByID(place.Id)
                If Not element Is Nothing AndAlso TypeOf element Is PNMLPlace Then
                    m.Item(DirectCast(element, PNMLPlace)).AddBag(Me.Item(place))
                End If
            Next
            Return m
        End Function

        ''' <summary>
        ''' Prefers a token that carries a case and returns the first such token it meets. Failing
        ''' that, it returns the caseless token from the last place that yielded one, or Nothing
        ''' when no place yields a token. For example, p1 with caseless t1 and p2 with caseless t2
        ''' give t2; p1 caseless and p2 with cased t3 give t3.
        ''' </summary>
        Public ReadOnly Property Merged() As PNMLTokenContent Implements IPNMLPlaceMarking.Merged
            Get
                Dim t As PNMLTokenContent = Nothing
                For Each place As PNMLPlace In Me
                    Dim token As PNMLTokenContent = Me.Item(place).One
                    If Not token Is Nothing Then
                        If Not token.tokenCase Is Nothing Then
                            Return token
                        End If
                        t = token
                    End If
                Next
                Return t
            End Get
        End Property

#Region " Enumerate places that have been assigned bags "

        ''' <summary>
        ''' Builds a new PNMLPlaces list of the places whose bag is non-Nothing and non-empty, and
        ''' returns that list's enumerator. Because loops over Me walk this separate list, they can
        ''' call Item, which may store a new bag, without touching the Hashtable. PNMLPlaces skips
        ''' duplicates and places marked Deleted, so a deleted place is not enumerated even when it
        ''' holds tokens.
        ''' </summary>
        Public Function GetEnumerator() As IPNMLPlaceEnumerator Implements IPNMLPlaceMarking.GetEnumerator
            Dim places As New PNMLPlaces
            For Each place As PNMLPlace In _placeMarking.Keys
                If Not _placeMarking(place) Is Nothing AndAlso
                    Not DirectCast(_placeMarking(place), IPNMLTokenBag).IsEmpty Then
                    places.Add(place)
                End If
            Next
            Return places.GetEnumerator
        End Function

#End Region

        ''' <summary>
        ''' Routes the interface's Equals to the public Equals below.
        ''' </summary>
        Private Function IPNMLPlaceBagRO_Equals(ByVal bag As IPNMLPlaceBagRO) As Boolean Implements IPNMLPlaceBagRO.Equals
            Return Equals(bag)
        End Function
        ''' <summary>
        ''' Any object that is not an IPNMLPlaceBagRO is unequal. Otherwise every place holding
        ''' tokens here must have the same count in bag, and bag may not have more non-empty places
        ''' than this marking. For example, {p:2} against {p:2, q:1}: the first loop leaves
        ''' nNonEmpty at 1, and the second loop takes it to 0 at p and -1 at q, giving False.
        ''' </summary>
        Public Overloads Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is IPNMLPlaceBagRO Then
                Return False
            End If
            Dim bag As IPNMLPlaceBagRO = DirectCast(obj, IPNMLPlaceBagRO)
            Dim nNonEmpty As Integer = 0
            For Each presetPlace As PNMLPlace In Me
                Dim placeCount As Integer = Me.Count(presetPlace)
                If Not placeCount = bag.Count(presetPlace) Then
                    Return False
                End If
                If placeCount > 0 Then
                    nNonEmpty += 1
                End If
            Next
            For Each postsetPlace As PNMLPlace In bag
                If bag.Count(postsetPlace) > 0 Then
                    nNonEmpty -= 1
                End If
                If nNonEmpty < 0 Then
                    Return False
                End If
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Base for lazy pipelines of markings. Subclasses supply GetEnumerator, and Only, WithAll and
    ''' AndThen wrap it without copying any elements.
    ''' </summary>
    Public MustInherit Class PNMLPlaceMarkingEnumerable
        Implements IPNMLPlaceMarkingEnumerable

        Public MustOverride Function GetEnumerator() As IPNMLPlaceMarkingEnumerator _
            Implements IPNMLPlaceMarkingEnumerable.GetEnumerator

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Turns one enumerator into an enumerable. GetEnumerator returns the same instance on
        ''' every call, so a second walk continues from where the first stopped unless Reset is
        ''' called.
        ''' </summary>
        Private Class PNMLPlaceMarkingEnumerableFromEnumerator
            Inherits PNMLPlaceMarkingEnumerable
            Private _enumerator As IPNMLPlaceMarkingEnumerator
            Public Sub New(ByVal enumerator As IPNMLPlaceMarkingEnumerator)
                _enumerator = enumerator
            End Sub
            Public Overrides Function GetEnumerator() As IPNMLPlaceMarkingEnumerator
                Return _enumerator
            End Function
        End Class

        ''' <summary>
        ''' Filters the source. MoveNext advances the inner enumerator until the predicate accepts
        ''' the current marking, and returns False when the source runs out.
        ''' </summary>
        Private Class PNMLPlaceMarkingSelector
            Implements IPNMLPlaceMarkingEnumerator
            Private _enumerator As IPNMLPlaceMarkingEnumerator
            Private _crit As PNMLPlaceMarkingPredicate
            Public Sub New(ByVal enumerator As IPNMLPlaceMarkingEnumerator, _
                ByVal crit As PNMLPlaceMarkingPredicate)
                _enumerator = enumerator
                _crit = crit
            End Sub
            Public ReadOnly Property Current() As PNMLPlaceMarking Implements IPNMLPlaceMarkingEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLPlaceMarkingEnumerator.MoveNext
                While _enumerator.MoveNext
                    ' Me.Current reads the inner enumerator's Current, which is the marking just
                    ' reached.
                    If _crit.Invoke(Me.Current) Then
                        Return True
                    End If
                End While
                Return False
            End Function
            Public Sub Reset() Implements IPNMLPlaceMarkingEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        ''' <summary>
        ''' Maps the source lazily. The transformer runs on every read of Current, not once per
        ''' element, so reading Current twice calls it twice.
        ''' </summary>
        Private Class PNMLPlaceMarkingMapper
            Implements IPNMLPlaceMarkingEnumerator
            Private _enumerator As IPNMLPlaceMarkingEnumerator
            Private _modified As PNMLPlaceMarkingTransformer
            Public Sub New(ByVal enumerator As IPNMLPlaceMarkingEnumerator, _
                ByVal modified As PNMLPlaceMarkingTransformer)
                _enumerator = enumerator
                _modified = modified
            End Sub
            Public ReadOnly Property Current() As PNMLPlaceMarking Implements IPNMLPlaceMarkingEnumerator.Current
                Get
                    Return _modified.Invoke(_enumerator.Current)
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLPlaceMarkingEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLPlaceMarkingEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        ''' <summary>
        ''' Concatenates two enumerators. MoveNext drains _first, switches _current to _second, and
        ''' returns False once _second is exhausted as well.
        ''' </summary>
        Private Class PNMLPlaceMarkingTwoEnumerators
            Implements IPNMLPlaceMarkingEnumerator
            Private _first, _second, _current As IPNMLPlaceMarkingEnumerator
            Public Sub New(ByVal first As IPNMLPlaceMarkingEnumerator, _
                ByVal second As IPNMLPlaceMarkingEnumerator)
                _first = first
                _second = second
                _current = _first
            End Sub
            Public ReadOnly Property Current() As PNMLPlaceMarking Implements IPNMLPlaceMarkingEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLPlaceMarkingEnumerator.MoveNext
                If _current.MoveNext Then
                    Return True
                ElseIf _current Is _first Then
                    ' The switch happens only while _current is still _first. After it, an
                    ' exhausted _second falls through to the final branch.
                    _current = _second
                    Return _current.MoveNext
                Else
                    Return False
                End If
            End Function
            ''' <summary>
            ''' Rewinds both sources and points back at the first one, so the concatenation can
            ''' start again.
            ''' </summary>
            Public Sub Reset() Implements IPNMLPlaceMarkingEnumerator.Reset
                _first.Reset()
                _second.Reset()
                _current = _first
            End Sub
        End Class

#Region " Generation of specific enumerables "

        ''' <summary>
        ''' Returns a lazy view of only the markings for which crit returns True. crit runs during
        ''' enumeration, not when Only is called.
        ''' </summary>
        Public Function Only(ByVal crit As PNMLPlaceMarkingPredicate) As PNMLPlaceMarkingEnumerable
            Return New PNMLPlaceMarkingEnumerableFromEnumerator( _
                New PNMLPlaceMarkingSelector(Me.GetEnumerator, crit))
        End Function

        ''' <summary>
        ''' Returns a lazy view in which each marking is passed through modified at read time.
        ''' </summary>
        Public Function WithAll(ByVal modified As PNMLPlaceMarkingTransformer) As PNMLPlaceMarkingEnumerable
            Return New PNMLPlaceMarkingEnumerableFromEnumerator( _
                New PNMLPlaceMarkingMapper(Me.GetEnumerator, modified))
        End Function

        ''' <summary>
        ''' Yields this enumerable's markings, then another's. Both enumerators are obtained now, so
        ''' the view consumes them.
        ''' </summary>
        Public Function AndThen(ByVal another As PNMLPlaceMarkingEnumerable) As PNMLPlaceMarkingEnumerable
            Return New PNMLPlaceMarkingEnumerableFromEnumerator( _
                New PNMLPlaceMarkingTwoEnumerators(Me.GetEnumerator, another.GetEnumerator))
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Ordered collection of markings with no duplicates, stored in an ArrayList in insertion
    ''' order.
    ''' </summary>
    Public Class PNMLPlaceMarkings
        Inherits PNMLPlaceMarkingEnumerable
        Implements IPNMLPlaceMarkingsCountable

        Private list As New ArrayList

        ''' <summary>
        ''' Silently ignores Nothing and any value that Contains already finds.
        ''' </summary>
        Public Sub Add(ByVal value As PNMLPlaceMarking) Implements IPNMLPlaceMarkingSetWO.Add
            If Not value Is Nothing AndAlso
                Not Me.Contains(value) Then
                list.Add(value)
            End If
        End Sub

        ''' <summary>
        ''' Removes the first matching entry. Absent values are ignored.
        ''' </summary>
        Public Sub Remove(ByVal value As PNMLPlaceMarking) Implements IPNMLPlaceMarkingSetWO.Remove
            If list.Contains(value) Then
                list.Remove(value)
            End If
        End Sub

        ''' <summary>
        ''' Picks a random element by scaling gen.NextDouble by Count and flooring the result. For
        ''' example, 4 markings and a value of 0.6 give Floor(2.4) = 2. With 0 or 1 element the
        ''' generator is not called.
        ''' </summary>
        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLPlaceMarking Implements IPNMLPlaceMarkingSetRO.Any
            Select Case list.Count
                Case 0
                    Return Nothing
                Case 1
                    Return DirectCast(list(0), PNMLPlaceMarking)
                Case Else
                    Dim val As Double = gen.NextDouble
                    Dim ind As Integer = Convert.ToInt32(Math.Floor(val * list.Count))
                    Return DirectCast(list(ind), PNMLPlaceMarking)
            End Select
        End Function

        Public Function Contains(ByVal value As PNMLPlaceMarking) As Boolean Implements IPNMLPlaceMarkingSetRO.Contains
            Return list.Contains(value)
        End Function

        Public Function IsEmpty() As Boolean Implements IPNMLPlaceMarkingSetRO.IsEmpty
            Return list.Count = 0
        End Function
        Public Function IsSingleton() As Boolean Implements IPNMLPlaceMarkingSetRO.IsSingleton
            Return list.Count = 1
        End Function
        Public Function Count() As Integer Implements IPNMLPlaceMarkingSetRO.Count
            Return list.Count
        End Function

        ''' <summary>
        ''' Goes through Add, so Nothing and duplicates in items are skipped.
        ''' </summary>
        Public Sub AddRange(ByVal items As IPNMLPlaceMarkingEnumerable) Implements IPNMLPlaceMarkingsCountable.AddRange
            For Each item As PNMLPlaceMarking In items
                Me.Add(item)
            Next
        End Sub
        ''' <summary>
        ''' Returns a new collection holding the same PNMLPlaceMarking objects. The markings
        ''' themselves are not copied, so a change to one shows in both collections.
        ''' </summary>
        Public Function Clone() As PNMLPlaceMarkings Implements IPNMLPlaceMarkingsCountable.Clone
            Dim [set] As New PNMLPlaceMarkings
            [set].AddRange(Me)
            Return [set]
        End Function
        Public Sub Clear() Implements IPNMLPlaceMarkingsCountable.Clear
            list.Clear()
        End Sub

#Region " Accessing element collection via enumerator "

        ''' <summary>
        ''' Every call returns a new enumerator over list. Changing list during a walk makes the
        ''' ArrayList enumerator throw on the next MoveNext.
        ''' </summary>
        Public Overrides Function GetEnumerator() As IPNMLPlaceMarkingEnumerator
            Return New PNMLPlaceMarkingEnumeratorFromElements(Me)
        End Function
        ''' <summary>
        ''' Typed wrapper over the ArrayList enumerator that casts each element to PNMLPlaceMarking.
        ''' </summary>
        Private Class PNMLPlaceMarkingEnumeratorFromElements
            Implements IPNMLPlaceMarkingEnumerator
            Protected uEnumerator As IEnumerator
            Public Sub New(ByVal nodes As PNMLPlaceMarkings)
                uEnumerator = nodes.list.GetEnumerator
            End Sub
            Public Overridable Function MoveNext() As Boolean Implements IPNMLPlaceMarkingEnumerator.MoveNext
                Return uEnumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLPlaceMarkingEnumerator.Reset
                uEnumerator.Reset()
            End Sub
            Public ReadOnly Property Current() As PNMLPlaceMarking Implements IPNMLPlaceMarkingEnumerator.Current
                Get
                    Return DirectCast(uEnumerator.Current, PNMLPlaceMarking)
                End Get
            End Property
        End Class

#End Region

    End Class

#End Region

#Region " PNMLPlace variations "

    ''' <summary>
    ''' Place version of the lazy pipeline base: Only filters, WithAll maps and AndThen
    ''' concatenates, all over GetEnumerator.
    ''' </summary>
    Public MustInherit Class PNMLPlaceEnumerable
        Implements IPNMLPlaceEnumerable
        Public MustOverride Function GetEnumerator() As IPNMLPlaceEnumerator Implements IPNMLPlaceEnumerable.GetEnumerator
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Turns one enumerator into an enumerable. Repeated GetEnumerator calls share one
        ''' position, so a view built from it is walked once unless Reset is called.
        ''' </summary>
        Private Class PNMLPlaceEnumerableFromEnumerator
            Inherits PNMLPlaceEnumerable
            Private _enumerator As IPNMLPlaceEnumerator
            Public Sub New(ByVal enumerator As IPNMLPlaceEnumerator)
                _enumerator = enumerator
            End Sub
            Public Overrides Function GetEnumerator() As IPNMLPlaceEnumerator
                Return _enumerator
            End Function
        End Class

        ''' <summary>
        ''' Skips the places the predicate rejects. A True result from MoveNext leaves Current on an
        ''' accepted place.
        ''' </summary>
        Private Class PNMLPlaceSelector
            Implements IPNMLPlaceEnumerator
            Private _enumerator As IPNMLPlaceEnumerator
            Private _crit As PNMLPlacePredicate
            Public Sub New(ByVal enumerator As IPNMLPlaceEnumerator, _
                ByVal crit As PNMLPlacePredicate)
                _enumerator = enumerator
                _crit = crit
            End Sub
            Public ReadOnly Property Current() As PNMLPlace Implements IPNMLPlaceEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLPlaceEnumerator.MoveNext
                While _enumerator.MoveNext
                    If _crit.Invoke(Me.Current) Then
                        Return True
                    End If
                End While
                Return False
            End Function
            Public Sub Reset() Implements IPNMLPlaceEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        ''' <summary>
        ''' The transformer runs on every read of Current, so each read may return a different place
        ''' object.
        ''' </summary>
        Private Class PNMLPlaceMapper
            Implements IPNMLPlaceEnumerator
            Private _enumerator As IPNMLPlaceEnumerator
            Private _modified As PNMLPlaceTransformer
            Public Sub New(ByVal enumerator As IPNMLPlaceEnumerator, _
                ByVal modified As PNMLPlaceTransformer)
                _enumerator = enumerator
                _modified = modified
            End Sub
            Public ReadOnly Property Current() As PNMLPlace Implements IPNMLPlaceEnumerator.Current
                Get
                    Return _modified.Invoke(_enumerator.Current)
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLPlaceEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLPlaceEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        ''' <summary>
        ''' Walks _first to its end, then _second. Reset rewinds both and starts again from _first.
        ''' </summary>
        Private Class PNMLPlaceTwoEnumerators
            Implements IPNMLPlaceEnumerator
            Private _first, _second, _current As IPNMLPlaceEnumerator
            Public Sub New(ByVal first As IPNMLPlaceEnumerator, _
                ByVal second As IPNMLPlaceEnumerator)
                _first = first
                _second = second
                _current = _first
            End Sub
            Public ReadOnly Property Current() As PNMLPlace Implements IPNMLPlaceEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLPlaceEnumerator.MoveNext
                If _current.MoveNext Then
                    Return True
                ElseIf _current Is _first Then
                    _current = _second
                    Return _current.MoveNext
                Else
                    Return False
                End If
            End Function
            Public Sub Reset() Implements IPNMLPlaceEnumerator.Reset
                _first.Reset()
                _second.Reset()
                _current = _first
            End Sub
        End Class

#Region " Generation of specific enumerables "

        ''' <summary>
        ''' Lazy view of only the places for which crit returns True.
        ''' </summary>
        Public Function Only(ByVal crit As PNMLPlacePredicate) As PNMLPlaceEnumerable
            Return New PNMLPlaceEnumerableFromEnumerator( _
                New PNMLPlaceSelector(Me.GetEnumerator, crit))
        End Function

        ''' <summary>
        ''' Lazy view that passes each place through modified when it is read.
        ''' </summary>
        Public Function WithAll(ByVal modified As PNMLPlaceTransformer) As PNMLPlaceEnumerable
            Return New PNMLPlaceEnumerableFromEnumerator( _
                New PNMLPlaceMapper(Me.GetEnumerator, modified))
        End Function

        ''' <summary>
        ''' Accepts any IPNMLPlaceEnumerable as the second part. Both enumerators are taken at call
        ''' time.
        ''' </summary>
        Public Function AndThen(ByVal another As IPNMLPlaceEnumerable) As PNMLPlaceEnumerable
            Return New PNMLPlaceEnumerableFromEnumerator( _
                New PNMLPlaceTwoEnumerators(Me.GetEnumerator, another.GetEnumerator))
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Sequence that behaves like a set. Add skips places already present, and the base Add also
    ''' rejects Nothing and deleted places.
    ''' </summary>
    Public Class PNMLPlaces
        Inherits PNMLPlaceSequence

        Public Sub New()
        End Sub

        Public Overrides Sub Add(ByVal value As PNMLPlace)
            If Not Me.Contains(value) Then _
            MyBase.Add(value)
        End Sub

    End Class

    ''' <summary>
    ''' Last-in, first-out stack. The inherited Add pushes onto the end of list, and Pop takes from
    ''' the end.
    ''' </summary>
    Public Class PNMLPlaceStack
        Inherits PNMLPlaceSequence
        Implements IPNMLPlaceStack

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing on an empty stack instead of throwing. Otherwise it removes and returns
        ''' the last entry.
        ''' </summary>
        Public Function Pop() As PNMLPlace Implements IPNMLPlaceStack.Pop
            If IsEmpty() Then
                Return Nothing
            Else
                Dim i As Integer = list.Count - 1
                Dim n As PNMLPlace = DirectCast(list(i), PNMLPlace)
                Me.RemoveAt(i)
                Return n
            End If
        End Function

    End Class

    ''' <summary>
    ''' History with a cursor. Entries below current can be popped, and entries at or above it can
    ''' be brought back with Unpop until the next Add discards them.
    ''' </summary>
    Public Class PNMLPlaceUpStack
        Inherits PNMLPlaceSequence
        Implements IPNMLPlaceUpStack

        ''' <summary>
        ''' Number of entries below the cursor, from 0 up to list.Count.
        ''' </summary>
        Private current As Integer

        Public Sub New()
            current = 0
        End Sub

        ''' <summary>
        ''' Discards every entry at or above the cursor, appends value and moves the cursor to the
        ''' end. For example, with A,B,C and current 1 after two Pops, indexes 2 and 1 are removed
        ''' and D is appended, giving A,D with current 2. If the base Add rejects value, the discard
        ''' still happens.
        ''' </summary>
        Public Overrides Sub Add(ByVal value As PNMLPlace)
            ' Counting down keeps the remaining indexes valid while entries shift.
            For i As Integer = list.Count - 1 To current Step -1
                RemoveAt(i)
            Next
            MyBase.Add(value)
            current = list.Count
        End Sub

        ''' <summary>
        ''' Moves the cursor back one and returns the entry there without removing it. Returns
        ''' Nothing when the cursor is already at the bottom.
        ''' </summary>
        Public Function Pop() As PNMLPlace Implements IPNMLPlaceUpStack.Pop
            If IsEmpty() OrElse current <= 0 Then
                Return Nothing
            Else
                current -= 1
                Return DirectCast(list(current), PNMLPlace)
            End If
        End Function

        ''' <summary>
        ''' Returns the entry at the cursor and moves the cursor forward, undoing a Pop. For
        ''' example, after a Pop from 3 to 2, Unpop returns list(2) and sets current back to 3.
        ''' Returns Nothing when nothing lies above the cursor.
        ''' </summary>
        Public Function Unpop() As PNMLPlace Implements IPNMLPlaceUpStack.Unpop
            If IsEmpty() OrElse current >= list.Count Then
                Return Nothing
            Else
                current += 1
                Return DirectCast(list(current - 1), PNMLPlace)
            End If
        End Function

        ' Removing an entry below the cursor moves the cursor down.
        Public Overrides Sub Remove(ByVal value As PNMLPlace)
            ' IndexOf and the base Remove both act on the first occurrence, so the cursor
            ' adjustment matches the entry actually removed.
            Dim i As Integer = list.IndexOf(value)
            If i >= 0 AndAlso i < current Then current -= 1
            MyBase.Remove(value)
        End Sub

    End Class

    ''' <summary>
    ''' Ordered list of places that allows duplicates. Subclasses change the Add and Remove rules
    ''' and reach the storage through list.
    ''' </summary>
    Public Class PNMLPlaceSequence
        Inherits PNMLPlaceEnumerable
        Implements IPNMLPlacesCountable

        Private m_list As New ArrayList
        ''' <summary>
        ''' Exposed to subclasses and to the assembly so that the stacks can index into and truncate
        ''' the storage directly.
        ''' </summary>
        Protected Friend ReadOnly Property list() As ArrayList
            Get
                Return m_list
            End Get
        End Property

        ''' <summary>
        ''' Rejects Nothing and places flagged Deleted. Duplicates are accepted here.
        ''' </summary>
        Public Overridable Overloads Sub Add(ByVal value As PNMLPlace) Implements IPNMLPlaceSetWO.Add
            If value Is Nothing OrElse value.Deleted Then
                Exit Sub
            End If
            list.Add(value)
        End Sub
        ''' <summary>
        ''' Removes only the first occurrence. Nothing happens when the place is absent.
        ''' </summary>
        Public Overridable Overloads Sub Remove(ByVal value As PNMLPlace) Implements IPNMLPlaceSetWO.Remove
            list.Remove(value)
        End Sub
        Protected Friend Sub RemoveAt(ByVal i As Integer)
            list.RemoveAt(i)
        End Sub

        ''' <summary>
        ''' First member in list order, or Nothing when the list is empty.
        ''' </summary>
        Public ReadOnly Property One() As PNMLPlace Implements IPNMLPlaceSetRO.One
            Get
                For Each member As PNMLPlace In Me
                    Return member
                Next
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Picks a random index by flooring gen.NextDouble times Count. The generator is not called
        ''' for 0 or 1 members.
        ''' </summary>
        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLPlace Implements IPNMLPlaceSetRO.Any
            Select Case list.Count
                Case 0
                    Return Nothing
                Case 1
                    Return DirectCast(list(0), PNMLPlace)
                Case Else
                    Dim val As Double = gen.NextDouble
                    Dim ind As Integer = Convert.ToInt32(Math.Floor(val * list.Count))
                    Return DirectCast(list(ind), PNMLPlace)
            End Select
        End Function
        Public Overloads Function Contains(ByVal value As PNMLPlace) As Boolean Implements IPNMLPlaceSetRO.Contains
            Return list.Contains(value)
        End Function
        Public Function IsEmpty() As Boolean Implements IPNMLPlaceSetRO.IsEmpty
            Return list.Count = 0
        End Function
        Public Function IsSingleton() As Boolean Implements IPNMLPlaceSetRO.IsSingleton
            Return list.Count = 1
        End Function
        Public Function Count() As Integer Implements IPNMLPlaceSetRO.Count
            Return list.Count
        End Function

        ''' <summary>
        ''' Goes through the overridable Add, so each subclass's rule applies to every item, such as
        ''' duplicate skipping in PNMLPlaces or discarding above the cursor in PNMLPlaceUpStack.
        ''' </summary>
        Public Sub AddRange(ByVal items As IPNMLPlaceEnumerable) Implements IPNMLPlacesCountable.AddRange
            For Each item As PNMLPlace In items
                Me.Add(item)
            Next
        End Sub
        ''' <summary>
        ''' Goes through the overridable Remove, so PNMLPlaceUpStack adjusts its cursor. Each item
        ''' removes one occurrence.
        ''' </summary>
        Public Sub RemoveRange(ByVal items As IPNMLPlaceEnumerable) Implements IPNMLPlacesCountable.RemoveRange
            For Each item As PNMLPlace In items
                Me.Remove(item)
            Next
        End Sub
        ''' <summary>
        ''' Always returns a PNMLPlaces, whatever the source type, so duplicates collapse and places
        ''' now marked Deleted drop out. For example, A,B,A clones to A,B. The place objects are
        ''' shared, not copied.
        ''' </summary>
        Public Function Clone() As PNMLPlaces Implements IPNMLPlacesCountable.Clone
            Dim [set] As New PNMLPlaces
            [set].AddRange(Me)
            Return [set]
        End Function
        Public Overridable Sub Clear() Implements IPNMLPlacesCountable.Clear
            list.Clear()
        End Sub

#Region " Accessing element collection via enumerator "

        ''' <summary>
        ''' Every call returns a new enumerator positioned before the first place.
        ''' </summary>
        Public Overrides Function GetEnumerator() As IPNMLPlaceEnumerator
            Return New PNMLPlaceEnumeratorFromElements(Me)
        End Function
        ''' <summary>
        ''' Typed wrapper over the ArrayList enumerator that casts each element to PNMLPlace.
        ''' </summary>
        Private Class PNMLPlaceEnumeratorFromElements
            Implements IPNMLPlaceEnumerator
            Private uEnumerator As IEnumerator
            Public Sub New(ByVal nodes As PNMLPlaceSequence)
                Me.uEnumerator = nodes.list.GetEnumerator
            End Sub
            Public Overridable Function MoveNext() As Boolean Implements IPNMLPlaceEnumerator.MoveNext
                Return uEnumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLPlaceEnumerator.Reset
                Me.uEnumerator.Reset()
            End Sub
            Public ReadOnly Property Current() As PNMLPlace Implements IPNMLPlaceEnumerator.Current
                Get
                    Return DirectCast(Me.uEnumerator.Current, PNMLPlace)
                End Get
            End Property
        End Class

#End Region

    End Class

#End Region

#Region " PNMLReferencePlace variations "

    ''' <summary>
    ''' Reference-place version of the lazy pipeline base, offering Only, WithAll and AndThen over
    ''' IPNMLReferencePlaceEnumerator.
    ''' </summary>
    Public MustInherit Class PNMLReferencePlaceEnumerable
        Implements IPNMLReferencePlaceEnumerable
        Public MustOverride Function GetEnumerator() As IPNMLReferencePlaceEnumerator Implements IPNMLReferencePlaceEnumerable.GetEnumerator
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Turns one enumerator into an enumerable, so every GetEnumerator call returns the same
        ''' shared position.
        ''' </summary>
        Private Class PNMLReferencePlaceEnumerableFromEnumerator
            Inherits PNMLReferencePlaceEnumerable
            Private _enumerator As IPNMLReferencePlaceEnumerator
            Public Sub New(ByVal enumerator As IPNMLReferencePlaceEnumerator)
                _enumerator = enumerator
            End Sub
            Public Overrides Function GetEnumerator() As IPNMLReferencePlaceEnumerator
                Return _enumerator
            End Function
        End Class

        ''' <summary>
        ''' MoveNext advances until crit accepts the current reference place, and returns False when
        ''' the source ends.
        ''' </summary>
        Private Class PNMLReferencePlaceSelector
            Implements IPNMLReferencePlaceEnumerator
            Private _enumerator As IPNMLReferencePlaceEnumerator
            Private _crit As PNMLReferencePlacePredicate
            Public Sub New(ByVal enumerator As IPNMLReferencePlaceEnumerator, _
                ByVal crit As PNMLReferencePlacePredicate)
                _enumerator = enumerator
                _crit = crit
            End Sub
            Public ReadOnly Property Current() As PNMLReferencePlace Implements IPNMLReferencePlaceEnumerator.Current
                Get
                    Return _enumerator.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLReferencePlaceEnumerator.MoveNext
                While _enumerator.MoveNext
                    If _crit.Invoke(Me.Current) Then
                        Return True
                    End If
                End While
                Return False
            End Function
            Public Sub Reset() Implements IPNMLReferencePlaceEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        ''' <summary>
        ''' Applies the transformer on every read of Current rather than once per element.
        ''' </summary>
        Private Class PNMLReferencePlaceMapper
            Implements IPNMLReferencePlaceEnumerator
            Private _enumerator As IPNMLReferencePlaceEnumerator
            Private _modified As PNMLReferencePlaceTransformer
            Public Sub New(ByVal enumerator As IPNMLReferencePlaceEnumerator, _
                ByVal modified As PNMLReferencePlaceTransformer)
                _enumerator = enumerator
                _modified = modified
            End Sub
            Public ReadOnly Property Current() As PNMLReferencePlace Implements IPNMLReferencePlaceEnumerator.Current
                Get
                    Return _modified.Invoke(_enumerator.Current)
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLReferencePlaceEnumerator.MoveNext
                Return _enumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLReferencePlaceEnumerator.Reset
                _enumerator.Reset()
            End Sub
        End Class

        ''' <summary>
        ''' Drains _first, then switches to _second once. Reset rewinds both sources.
        ''' </summary>
        Private Class PNMLReferencePlaceTwoEnumerators
            Implements IPNMLReferencePlaceEnumerator
            Private _first, _second, _current As IPNMLReferencePlaceEnumerator
            Public Sub New(ByVal first As IPNMLReferencePlaceEnumerator, _
                ByVal second As IPNMLReferencePlaceEnumerator)
                _first = first
                _second = second
                _current = _first
            End Sub
            Public ReadOnly Property Current() As PNMLReferencePlace Implements IPNMLReferencePlaceEnumerator.Current
                Get
                    Return _current.Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IPNMLReferencePlaceEnumerator.MoveNext
                If _current.MoveNext Then
                    Return True
                ElseIf _current Is _first Then
                    _current = _second
                    Return _current.MoveNext
                Else
                    Return False
                End If
            End Function
            Public Sub Reset() Implements IPNMLReferencePlaceEnumerator.Reset
                _first.Reset()
                _second.Reset()
                _current = _first
            End Sub
        End Class

#Region " Generation of specific enumerables "

        ''' <summary>
        ''' Lazy view of only the reference places for which crit returns True.
        ''' </summary>
        Public Function Only(ByVal crit As PNMLReferencePlacePredicate) As PNMLReferencePlaceEnumerable
            Return New PNMLReferencePlaceEnumerableFromEnumerator( _
                New PNMLReferencePlaceSelector(Me.GetEnumerator, crit))
        End Function

        ''' <summary>
        ''' Lazy view that passes each reference place through modified when it is read.
        ''' </summary>
        Public Function WithAll(ByVal modified As PNMLReferencePlaceTransformer) As PNMLReferencePlaceEnumerable
            Return New PNMLReferencePlaceEnumerableFromEnumerator( _
                New PNMLReferencePlaceMapper(Me.GetEnumerator, modified))
        End Function

        ''' <summary>
        ''' Both enumerators are taken at call time, and the view consumes them in order.
        ''' </summary>
        Public Function AndThen(ByVal another As IPNMLReferencePlaceEnumerable) As PNMLReferencePlaceEnumerable
            Return New PNMLReferencePlaceEnumerableFromEnumerator( _
                New PNMLReferencePlaceTwoEnumerators(Me.GetEnumerator, another.GetEnumerator))
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Set-like sequence of reference places. Add skips ones already present, and the base Add
    ''' rejects Nothing and deleted ones.
    ''' </summary>
    Public Class PNMLReferencePlaces
        Inherits PNMLReferencePlaceSequence

        Public Sub New()
        End Sub

        Public Overrides Sub Add(ByVal value As PNMLReferencePlace)
            If Not Me.Contains(value) Then _
            MyBase.Add(value)
        End Sub

    End Class

    ''' <summary>
    ''' Last-in, first-out stack of reference places. Add pushes onto the end of list, and Pop
    ''' removes from the end.
    ''' </summary>
    Public Class PNMLReferencePlaceStack
        Inherits PNMLReferencePlaceSequence
        Implements IPNMLReferencePlaceStack

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing on an empty stack. Otherwise it removes and returns the last entry.
        ''' </summary>
        Public Function Pop() As PNMLReferencePlace Implements IPNMLReferencePlaceStack.Pop
            If IsEmpty() Then
                Return Nothing
            Else
                Dim i As Integer = list.Count - 1
                Dim n As PNMLReferencePlace = DirectCast(list(i), PNMLReferencePlace)
                Me.RemoveAt(i)
                Return n
            End If
        End Function

    End Class

    ''' <summary>
    ''' History with a cursor. current counts the entries that can still be popped, and entries
    ''' above it wait for Unpop until the next Add discards them.
    ''' </summary>
    Public Class PNMLReferencePlaceUpStack
        Inherits PNMLReferencePlaceSequence
        Implements IPNMLReferencePlaceUpStack

        Private current As Integer

        Public Sub New()
            current = 0
        End Sub

        ''' <summary>
        ''' Removes every entry from the end down to the cursor, appends value and sets the cursor
        ''' to the new end. For example, with R1,R2 and current 1, R2 is removed and R3 is appended,
        ''' giving R1,R3 with current 2.
        ''' </summary>
        Public Overrides Sub Add(ByVal value As PNMLReferencePlace)
            For i As Integer = list.Count - 1 To current Step -1
                RemoveAt(i)
            Next
            MyBase.Add(value)
            current = list.Count
        End Sub

        ''' <summary>
        ''' Moves the cursor back one and returns the entry there without removing it, or returns
        ''' Nothing at the bottom.
        ''' </summary>
        Public Function Pop() As PNMLReferencePlace Implements IPNMLReferencePlaceUpStack.Pop
            If IsEmpty() OrElse current <= 0 Then
                Return Nothing
            Else
                current -= 1
                Return DirectCast(list(current), PNMLReferencePlace)
            End If
        End Function

        ''' <summary>
        ''' Returns the entry at the cursor and moves the cursor forward, or returns Nothing when
        ''' the cursor is already at the end.
        ''' </summary>
        Public Function Unpop() As PNMLReferencePlace Implements IPNMLReferencePlaceUpStack.Unpop
            If IsEmpty() OrElse current >= list.Count Then
                Return Nothing
            Else
                current += 1
                Return DirectCast(list(current - 1), PNMLReferencePlace)
            End If
        End Function

        ' Removing an entry below the cursor moves the cursor down.
        Public Overrides Sub Remove(ByVal value As PNMLReferencePlace)
            ' IndexOf and the base Remove both target the first occurrence, so the cursor shift
            ' matches the entry actually removed.
            Dim i As Integer = list.IndexOf(value)
            If i >= 0 AndAlso i < current Then current -= 1
            MyBase.Remove(value)
        End Sub

    End Class

    ''' <summary>
    ''' Ordered list of reference places that allows duplicates. Subclasses change Add and Remove
    ''' and reach the storage through list.
    ''' </summary>
    Public Class PNMLReferencePlaceSequence
        Inherits PNMLReferencePlaceEnumerable
        Implements IPNMLReferencePlacesCountable

        Private m_list As New ArrayList
        Protected Friend ReadOnly Property list() As ArrayList
            Get
                Return m_list
            End Get
        End Property

        ''' <summary>
        ''' Rejects Nothing and reference places flagged Deleted, and accepts duplicates.
        ''' </summary>
        Public Overridable Overloads Sub Add(ByVal value As PNMLReferencePlace) Implements IPNMLReferencePlaceSetWO.Add
            If value Is Nothing OrElse value.Deleted Then
                Exit Sub
            End If
            list.Add(value)
        End Sub
        Public Overridable Overloads Sub Remove(ByVal value As PNMLReferencePlace) Implements IPNMLReferencePlaceSetWO.Remove
            list.Remove(value)
        End Sub
        Protected Friend Sub RemoveAt(ByVal i As Integer)
            list.RemoveAt(i)
        End Sub

        ''' <summary>
        ''' First member in list order, or Nothing when the list is empty.
        ''' </summary>
        Public ReadOnly Property One() As PNMLReferencePlace Implements IPNMLReferencePlaceSetRO.One
            Get
                For Each member As PNMLReferencePlace In Me
                    Return member
                Next
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Picks a random index by flooring gen.NextDouble times Count. For example, 3 members and
        ''' a value of 0.5 give index 1.
        ''' </summary>
        Public Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLReferencePlace Implements IPNMLReferencePlaceSetRO.Any
            Select Case list.Count
                Case 0
                    Return Nothing
                Case 1
                    Return DirectCast(list(0), PNMLReferencePlace)
                Case Else
                    Dim val As Double = gen.NextDouble
                    Dim ind As Integer = Convert.ToInt32(Math.Floor(val * list.Count))
                    Return DirectCast(list(ind), PNMLReferencePlace)
            End Select
        End Function
        Public Overloads Function Contains(ByVal value As PNMLReferencePlace) As Boolean Implements IPNMLReferencePlaceSetRO.Contains
            Return list.Contains(value)
        End Function
        Public Function IsEmpty() As Boolean Implements IPNMLReferencePlaceSetRO.IsEmpty
            Return list.Count = 0
        End Function
        Public Function IsSingleton() As Boolean Implements IPNMLReferencePlaceSetRO.IsSingleton
            Return list.Count = 1
        End Function
        Public Function Count() As Integer Implements IPNMLReferencePlaceSetRO.Count
            Return list.Count
        End Function

        ''' <summary>
        ''' Each item goes through the overridable Add, so the subclass rules apply.
        ''' </summary>
        Public Sub AddRange(ByVal items As IPNMLReferencePlaceEnumerable) Implements IPNMLReferencePlacesCountable.AddRange
            For Each item As PNMLReferencePlace In items
                Me.Add(item)
            Next
        End Sub
        ''' <summary>
        ''' Each item goes through the overridable Remove and removes one occurrence.
        ''' </summary>
        Public Sub RemoveRange(ByVal items As IPNMLReferencePlaceEnumerable) Implements IPNMLReferencePlacesCountable.RemoveRange
            For Each item As PNMLReferencePlace In items
                Me.Remove(item)
            Next
        End Sub
        ''' <summary>
        ''' Always returns a PNMLReferencePlaces, so duplicates and reference places now marked
        ''' Deleted are left out of the clone.
        ''' </summary>
        Public Function Clone() As PNMLReferencePlaces Implements IPNMLReferencePlacesCountable.Clone
            Dim [set] As New PNMLReferencePlaces
            [set].AddRange(Me)
            Return [set]
        End Function
        Public Overridable Sub Clear() Implements IPNMLReferencePlacesCountable.Clear
            list.Clear()
        End Sub

#Region " Accessing element collection via enumerator "

        ''' <summary>
        ''' Every call returns a new enumerator over list. Changing list during a walk makes the
        ''' ArrayList enumerator throw on the next MoveNext.
        ''' </summary>
        Public Overrides Function GetEnumerator() As IPNMLReferencePlaceEnumerator
            Return New PNMLReferencePlaceEnumeratorFromElements(Me)
        End Function
        ''' <summary>
        ''' Typed wrapper over the ArrayList enumerator that casts each element to
        ''' PNMLReferencePlace.
        ''' </summary>
        Private Class PNMLReferencePlaceEnumeratorFromElements
            Implements IPNMLReferencePlaceEnumerator
            Private uEnumerator As IEnumerator
            Public Sub New(ByVal nodes As PNMLReferencePlaceSequence)
                Me.uEnumerator = nodes.list.GetEnumerator
            End Sub
            Public Overridable Function MoveNext() As Boolean Implements IPNMLReferencePlaceEnumerator.MoveNext
                Return uEnumerator.MoveNext
            End Function
            Public Sub Reset() Implements IPNMLReferencePlaceEnumerator.Reset
                Me.uEnumerator.Reset()
            End Sub
            Public ReadOnly Property Current() As PNMLReferencePlace Implements IPNMLReferencePlaceEnumerator.Current
                Get
                    Return DirectCast(Me.uEnumerator.Current, PNMLReferencePlace)
                End Get
            End Property
        End Class

#End Region

    End Class

#End Region

End Namespace
