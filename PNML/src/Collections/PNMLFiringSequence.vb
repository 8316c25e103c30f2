' Records transition firings as per-place token losses and gains, groups them by firing time, and
' replays them onto a place marking. Each PNMLFiring holds the tokens its transition removes and
' adds. PNMLFiringSequence keeps the firings in a SortedList keyed by time, where each time maps
' to a list that keeps firings in the order they were added. Apply and the nested enumerators both
' walk times in ascending order and, within one time, in insertion order, so replay and
' enumeration see the same sequence.
Imports PNML.Collections.PNMLFiringSequence

Namespace PNML.Collections
    Public NotInheritable Class PNMLFiring

        Public Sub New(ByVal trans As PNMLTransition, ByVal time As Double)
            _trans = trans
            _time = time 

        End Sub

        ''' <summary>
        ''' Tokens recorded here are added to the target marking by Apply, after every loss has been
        ''' removed.
        ''' </summary>
        Public Sub Add(ByVal place As PNMLPlace, ByVal token As PNMLTokenContent)
            _gain(place).Add(token) 

        End Sub

        ''' <summary>
        ''' Nothing is subtracted here; the token is only recorded in the loss marking, which Apply
        ''' later removes from the target.
        ''' </summary>
        Public Sub Subtract(ByVal place As PNMLPlace, ByVal token As PNMLTokenContent)
            _loss(place).Add(token) 

        End Sub

        Public ReadOnly Property transition() As PNMLTransition
            Get
                Return _trans 

            End Get
        End Property

        Public ReadOnly Property time() As Double
            Get
                Return _time 

            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' A firing that neither consumes nor produces tokens counts as empty, whatever its
                ' transition and time.
                Return loss.HasNoTokens AndAlso gain.HasNoTokens 

            End Get
        End Property

        Public ReadOnly Property loss() As PNMLPlaceMarking
            Get
                Return _loss 

            End Get
        End Property

        Public ReadOnly Property gain() As PNMLPlaceMarking
            Get
                Return _gain 

            End Get
        End Property

        ''' <summary>
        ''' Removes the lost bag of each place in the loss marking, then adds the gained bag of
        ''' each place in the gain marking.
        ''' </summary>
        Public Sub Apply(ByVal m As PNMLPlaceMarking)
            Dim place As PNMLPlace
            Dim iter As IPNMLPlaceEnumerator
            ' All losses are removed from m before any gain is added, so a place that both loses
            ' and gains tokens is debited from its marking as it stood before this firing.
            iter = _loss.GetEnumerator
            Do While iter.MoveNext
                place = iter.Current
                m(place).RemoveBag(_loss(place))
            Loop
            iter = _gain.GetEnumerator
            Do While iter.MoveNext
                place = iter.Current
                m(place).AddBag(_gain(place))
            Loop

        End Sub

        Private _loss As New PNMLPlaceMarking
        Private _gain As New PNMLPlaceMarking
        Private _trans As PNMLTransition
        Private _time As Double 

    End Class

    ''' <summary>
    ''' Firings are stored only in _firingsByTime, and a time key exists only once a firing with
    ''' that time has been added, so no time group is ever empty.
    ''' </summary>
    Public NotInheritable Class PNMLFiringSequence
        Inherits PNMLNetElement
        Implements IPNMLFiringEnumerable

        Public Overrides ReadOnly Property kind() As String
            Get
                Return "firing sequence" 

            End Get
        End Property

        Public Overrides ReadOnly Property IdPrefix() As String
            Get
                Return "fs" 

            End Get
        End Property

        Public Interface IPNMLFiringEnumerator

            ReadOnly Property Current() As PNMLFiring
            Function MoveNext() As Boolean
            Sub Reset()

        End Interface

        Public Interface IPNMLFiringEnumerable

            Function GetEnumerator() As IPNMLFiringEnumerator

        End Interface

        Public Function GetEnumerator() As IPNMLFiringEnumerator Implements IPNMLFiringEnumerable.GetEnumerator
            ' Wraps the sorted list's enumerator so the caller receives a flat stream of firings,
            ' with times ascending and, within one time, the order of Add; for example, adding a
            ' at 2.0, then b at 1.0, then c at 2.0 yields b, a, c.
            Return New PNMLFiringEnumerator(New PNMLUntimedFiringSequenceEnumerator(_firingsByTime.GetEnumerator))

        End Function

        ''' <summary>
        ''' Adapts the SortedList enumerator so that Current yields the group stored as each entry's
        ''' value rather than the DictionaryEntry.
        ''' </summary>
        Private Class PNMLUntimedFiringSequenceEnumerator
            Private _uEnumerator As IEnumerator

            Public ReadOnly Property Current() As PNMLUntimedFiringSequence
                Get
                    Dim aDictionaryEntry As DictionaryEntry
                    aDictionaryEntry = _uEnumerator.Current
                    Return aDictionaryEntry.Value

                End Get
            End Property

            Public Function MoveNext() As Boolean
                Return _uEnumerator.MoveNext

            End Function

            Public Sub Reset()
                _uEnumerator.Reset()

            End Sub

            Public Sub New(ByVal collEnumerator As IEnumerator)
                _uEnumerator = collEnumerator

            End Sub

        End Class

        ''' <summary>
        ''' Two-level enumerator: the outer one steps through time groups and the inner one through
        ''' the firings of the current group, which is created lazily and dropped when its group
        ''' runs out.
        ''' </summary>
        Private Class PNMLFiringEnumerator
            Implements IPNMLFiringEnumerator

            Private untimedCollectionEnumerator As PNMLUntimedFiringSequenceEnumerator
            Private untimedFiringEnumerator As IEnumerator
            Private aMoveNextHasOccurred As Boolean

            Public Overridable Function MoveNext() As Boolean Implements IPNMLFiringEnumerator.MoveNext
                ' The outer enumerator starts before its first group, so the first call must
                ' advance it once; with no groups the sequence is empty and False is returned.
                If Not aMoveNextHasOccurred Then
                    aMoveNextHasOccurred = True
                    If Not untimedCollectionEnumerator.MoveNext Then Return False
                End If
                If untimedFiringEnumerator Is Nothing Then
                    untimedFiringEnumerator = untimedCollectionEnumerator.Current.GetEnumerator
                End If
                If untimedFiringEnumerator.MoveNext Then Return True
                ' The current group is exhausted, so dropping the inner enumerator makes the
                ' recursive call below open one for the next group.
                untimedFiringEnumerator = Nothing
                ' The next group, if any, is entered and moved onto its first firing.
                Return untimedCollectionEnumerator.MoveNext AndAlso MoveNext()

            End Function

            Public ReadOnly Property Current() As PNMLFiring Implements IPNMLFiringEnumerator.Current
                Get
                    If Not aMoveNextHasOccurred Then
                        aMoveNextHasOccurred = True
                        untimedCollectionEnumerator.MoveNext()
                    End If
                    If untimedFiringEnumerator Is Nothing Then
                        untimedFiringEnumerator = untimedCollectionEnumerator.Current.GetEnumerator
                    End If
                    ' Returns whatever the current group's inner enumerator is positioned on; the
                    ' outer position changes only through MoveNext, Reset and the first-time
                    ' setup.
                    Return untimedFiringEnumerator.Current

                End Get
            End Property

            ''' <summary>
            ''' Returns to the before-first state, so the next MoveNext advances the outer
            ''' enumerator from the start again.
            ''' </summary>
            Public Sub Reset() Implements IPNMLFiringEnumerator.Reset
                untimedFiringEnumerator = Nothing
                aMoveNextHasOccurred = False
                untimedCollectionEnumerator.Reset()

            End Sub

            Public Sub New(ByVal uEnumerator As PNMLUntimedFiringSequenceEnumerator)
                untimedCollectionEnumerator = uEnumerator
                ' Reset leaves the new enumerator unstarted.
                Reset()

            End Sub

        End Class

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' Counting time groups is enough here, because Add never leaves a group without a
                ' firing.
                Return _firingsByTime.Count = 0

            End Get
        End Property

        ''' <summary>
        ''' Replays the whole sequence onto m, earliest time first, since SortedList enumerates its
        ''' keys in ascending order.
        ''' </summary>
        Public Sub Apply(ByVal m As PNMLPlaceMarking)
            Dim iter As IDictionaryEnumerator
            Dim elt As PNMLUntimedFiringSequence
            iter = _firingsByTime.GetEnumerator()
            Do While iter.MoveNext
                elt = iter.Value
                elt.Apply(m)
            Loop

        End Sub

        Public Sub Add(ByVal f As PNMLFiring)
            Dim list As PNMLUntimedFiringSequence
            ' The non-generic SortedList indexer returns Nothing for an absent key, which marks
            ' the first firing at this time; times are Doubles compared exactly, so 1.0 and
            ' 1.0000001 form separate groups.
            list = _firingsByTime(f.time)
            If list Is Nothing Then
                _firingsByTime.Add(f.time, New PNMLUntimedFiringSequence)
                list = _firingsByTime(f.time)
            End If
            list.Add(f)

        End Sub

        Public Sub New()
            ' Each sequence passes a fresh PNMLDocument of its own to the base element.
            MyBase.New(New PNMLDocument)

        End Sub

        Public Overrides Sub accept(ByVal visitor As IVisitEPNML)
            visitor.visitFiringSequence(Me)

        End Sub

        ''' <summary>
        ''' A firing sequence has no position: it does not move and has no centre.
        ''' </summary>
        Public Overrides ReadOnly Property HasPosition() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Property Center() As Point
            Get
                ' The getter always returns Point.Empty and the setter discards its value.
                Return Point.Empty
            End Get
            Set(ByVal value As Point)
            End Set
        End Property

        ''' <summary>
        ''' One time group: an ArrayList of firings kept in the order they were added and applied in
        ''' that order.
        ''' </summary>
        Private Class PNMLUntimedFiringSequence
            Implements IEnumerable

            Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
                Return _firings.GetEnumerator

            End Function

            Public Sub New()

            End Sub

            Public Sub Apply(ByVal m As PNMLPlaceMarking)
                Dim f As PNMLFiring
                For Each f In _firings
                    f.Apply(m)
                Next

            End Sub

            Public Sub Add(ByVal f As PNMLFiring)
                _firings.Add(f)

            End Sub

            Private _firings As New ArrayList

        End Class

        Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As PNMLNetElementBijection)

        End Sub

        Private _firingsByTime As New SortedList

    End Class

End Namespace
